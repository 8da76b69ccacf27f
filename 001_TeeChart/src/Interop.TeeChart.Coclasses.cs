namespace TeeChart {
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// COM coclass import: ComImport with ClassInterface None means the runtime creates the control
    /// by this Guid and routes every extern member through the DispId dispatch table, so the GUID
    /// and DispIds must match the registered type library exactly or calls fail at run time.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("536600D3-70FE-4C50-92FB-640F6BFC49AD")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    [ComImport()]
    [ComSourceInterfaces("TeeChart.ITChartEvents\0\0")]
    public class TChartClass : ITChart, TChart, ITChartEvents_Event {
        
        /// <summary>
        ///            Display a Dialog about The TeeChart OleControl.
        /// </summary>
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void AboutBox();
        
        /// <summary>
        ///            Create a new series of a specified class.
        /// </summary>
        /// <param name="SeriesClass" type="ESeriesClass">
        ///            The series class.
        /// </param>
        [DispId(28)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual int AddSeries([In()] ESeriesClass SeriesClass);
        
        /// <summary>
        ///            Change one Series type to another type conserving most properties.
        /// </summary>
        /// <param name="SeriesIndex" type="int">
        ///            The index of the series to change.
        /// </param>
        /// <param name="NewSeriesType" type="ESeriesClass">
        ///            The new series class.
        /// </param>
        [DispId(29)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void ChangeSeriesType([In()] int SeriesIndex, [In()] ESeriesClass NewSeriesType);
        
        /// <summary>
        ///            Creates a new series by duplicating an existing one.
        /// </summary>
        /// <param name="SourceSeriesIndex" type="int">
        ///            The source series index to clone into a new one.
        /// </param>
        /// <returns>
        ///            The new series index
        /// </returns>
        [DispId(30)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual int CloneSeries([In()] int SourceSeriesIndex);
        
        /// <summary>
        ///            Draws the chart onto a specified device context.
        /// </summary>
        /// <param name="DC" type="int">
        ///            The Device Context to draw to.
        /// </param>
        /// <param name="Left" type="int">
        ///            The left position to draw.
        /// </param>
        /// <param name="Top" type="int">
        ///            The top position to draw.
        /// </param>
        /// <param name="Right" type="int">
        ///            The right position to draw.
        /// </param>
        /// <param name="Bottom" type="int">
        ///            The bottom position to draw.
        /// </param>
        [DispId(31)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void Draw([In()] int DC, [In()] int Left, [In()] int Top, [In()] int Right, [In()] int Bottom);
        
        /// <summary>
        ///            Exchange the two passed series.
        /// </summary>
        /// <param name="Series1" type="int">
        ///            The first series index to be exchanged.
        /// </param>
        /// <param name="Series2" type="int">
        ///            The second series index to be exchanged.
        /// </param>
        [DispId(32)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void ExchangeSeries([In()] int Series1, [In()] int Series2);
        
        /// <summary>
        ///             Returns a constant value as a Double that can be used to represent a specific legal value for incrementing a DateTime value by the corresponding unit.
        /// </summary>
        /// <param name="DateTimeStep" type="EDateTimeStep">
        ///             the date and time step to query for a value.
        /// </param>
        /// <returns>
        ///            The value requested for the datetimestep.
        /// </returns>
        [DispId(33)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual double GetDateTimeStep([In()] EDateTimeStep DateTimeStep);
        
        /// <summary>
        ///            Returns a Color not already used by any Series in the chart. 
        ///
        ///            See also: IsFreeSeriesColor.
        /// </summary>
        /// <param name="CheckBackgroundColor" type="bool">
        ///            Parameter to indicate whether the check will include the color of the chart background.
        /// </param>
        /// <returns>
        ///            Returns the unused color.
        /// </returns>
        [DispId(34)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: ComAliasName("stdole.OLE_COLOR")]
        public extern virtual uint GetFreeSeriesColor([In()] bool CheckBackgroundColor);
        
        /// <summary>
        /// Returns the series whose labels are shown on the given axis, as an ISeries COM
        /// interface. The result is a runtime callable wrapper, so the caller holds a COM reference
        /// to it.
        /// </summary>
        [DispId(35)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public extern virtual ISeries GetLabelsSeries([In()] EAxisType DestAxis);
        
        /// <summary>
        ///            Checks if a Color is not already used by any Series in the chart. 
        ///
        ///            See also: GetFreeSeriesColor.
        /// </summary>
        /// <param name="CheckBackgroundColor" type="bool">
        ///            Parameter to indicate whether the check will include the color of the chart background.
        /// </param>
        [DispId(36)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual bool IsFreeSeriesColor([In(), ComAliasName("stdole.OLE_COLOR")] uint AColor, [In()] bool CheckBackgroundColor);
        
        /// <summary>
        ///            Removes all series from the chart.
        /// </summary>
        [DispId(37)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void RemoveAllSeries();
        
        /// <summary>
        ///            Removes the specified series from the chart.
        /// </summary>
        /// <param name="SeriesIndex" type="int">
        ///            The series index to be removed.
        /// </param>
        [DispId(38)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void RemoveSeries([In()] int SeriesIndex);
        
        /// <summary>
        ///            Invalidates the chart, causing it to be redrawn.
        /// </summary>
        [DispId(39)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void Repaint();
        
        /// <summary>
        /// Returns the legend title of the series at ASeriesIndex as a BSTR, which the marshaller
        /// converts to a managed string.
        /// </summary>
        [DispId(40)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public extern virtual string SeriesTitleLegend([In()] int ASeriesIndex);
        
        /// <summary>
        ///            Shows the TeeChart editor.
        /// </summary>
        /// <param name="SeriesIndex" type="int">
        ///            The index of the series to show.
        /// </param>
        [DispId(41)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void ShowEditor(int SeriesIndex = -1);
        
        /// <summary>
        ///            Stops the mouse capture set by any published chart series.
        /// </summary>
        [DispId(42)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void StopMouse();
        
        /// <param name="SeriesIndex" type="int">
        ///            The series index to edit.
        /// </param>
        [DispId(46)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void EditOneSeries([In()] int SeriesIndex);
        
        /// <summary>
        ///            Sets the position and size of the chart.
        /// </summary>
        /// <param name="Left" type="int">
        ///            The left position of the chart.
        /// </param>
        /// <param name="Top" type="int">
        ///            The top position of the chart.
        /// </param>
        /// <param name="Right" type="int">
        ///            The right position of the chart.
        /// </param>
        /// <param name="Bottom" type="int">
        ///            The bottom position of the chart.
        /// </param>
        [DispId(50)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void ChartRect([In()] int Left, [In()] int Top, [In()] int Right, [In()] int Bottom);
        
        /// <summary>
        ///            Deletes all chart series and other elements.
        /// </summary>
        [DispId(55)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void ClearChart();
        
        /// <summary>
        /// Reloads the chart's series data. It sits at DispId 54, before ClearChart at 55 in
        /// numbering though declared after it; calls dispatch by DispId, not by declaration order.
        /// </summary>
        [DispId(54)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void RefreshData();
        
        /// <summary>
        /// Returns the series at SeriesIndex as an ISeries COM interface. Indexes are the same ones
        /// that AddSeries and CloneSeries return and that ExchangeSeries and RemoveSeries take, so
        /// removing or exchanging series shifts which object a stored index refers to.
        /// </summary>
        [DispId(56)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public extern virtual ISeries Series([In()] int SeriesIndex);
    }
    
    /// <summary>
    /// Coclass for the TeeCommander toolbar control. Only AboutBox is declared here, so all other
    /// members come through the ITeeCommander interface it implements, and events through
    /// ITeeCommanderEvents_Event.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("E48DB8E9-63F6-4927-9665-D7C2C4502BE1")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    [ComImport()]
    [ComSourceInterfaces("TeeChart.ITeeCommanderEvents\0\0")]
    public class TeeCommanderClass : ITeeCommander, TeeCommander, ITeeCommanderEvents_Event {
        
        public extern virtual event ITeeCommanderEvents_OnEditedChartEventHandler OnEditedChart;
        
        /// <summary>
        ///            Display a Dialog about The TeeCommander OleControl.
        /// </summary>
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void AboutBox();
    }
    
    /// <summary>
    /// Coclass for the TeeEditor control. It declares no ComSourceInterfaces, so unlike the chart,
    /// toolbar, list box and preview panel it exposes no event interface to .NET.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("626AA9A1-3E7B-49F0-9182-364239146679")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    [ComImport()]
    public class TeeEditorClass : ITeeEditor, TeeEditor {
        
        /// <summary>
        ///            Display a Dialog about the TeeEditor OleControl.
        /// </summary>
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void AboutBox();
        
        /// <summary>
        ///            Shows the Editor as a Dialog.
        /// </summary>
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void ShowEditor();
    }
    
    /// <summary>
    /// Coclass for the TeeListBox control that lists series titles. Its events arrive through
    /// ITeeListBoxEvents_Event, as named in ComSourceInterfaces.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("CEE14395-1196-4B60-8251-E8EB840658C2")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    [ComImport()]
    [ComSourceInterfaces("TeeChart.ITeeListBoxEvents\0\0")]
    public class TeeListBoxClass : ITeeListBox, TeeListBox, ITeeListBoxEvents_Event {
        
        public extern virtual event ITeeListBoxEvents_OnDblClickSeriesEventHandler OnDblClickSeries;
        
        public extern virtual event ITeeListBoxEvents_OnClickEventHandler OnClick;
        
        /// <summary>
        ///            Display a Dialog about the TeeListBox OleControl.
        /// </summary>
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void AboutBox();
        
        /// <summary>
        ///            Causes TeeChart to refresh the list box with the serie titles.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void UpdateSeries();
    }
    
    /// <summary>
    ///            Defines a 2D Point
    /// </summary>
    [Guid("AFB55D8E-2ED0-4412-BE67-3DB62E31DDA9")]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct TeePoint2D {
        
        /// <summary>
        /// Sequential layout with Pack = 4 places X at offset 0 and Y at offset 4, an 8-byte
        /// struct; the field order must stay as it is to match the native point.
        /// </summary>
        public int X;
        
        public int Y;
    }
    
    /// <summary>
    /// Coclass for the print preview panel. Charts to be previewed are handed to it through
    /// AddChart or AddChartLink, and its events arrive through ITeePreviewPanelEvents_Event.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("25875EBD-AF3C-4D37-977A-723CD8984974")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    [ComImport()]
    [ComSourceInterfaces("TeeChart.ITeePreviewPanelEvents\0\0")]
    public class TeePreviewPanelClass : ITeePreviewPanel, TeePreviewPanel, ITeePreviewPanelEvents_Event {
        
        public extern virtual event ITeePreviewPanelEvents_OnChangeMarginsEventHandler OnChangeMargins;
        
        public extern virtual event ITeePreviewPanelEvents_OnAfterDrawEventHandler OnAfterDraw;
        
        /// <summary>
        ///            Display a Dialog about The TeePreviewPanel OleControl.
        /// </summary>
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void AboutBox();
        
        /// <summary>
        ///            Causes the TeePreviewPanel control to be redrawn.
        /// </summary>
        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void Repaint();
        
        /// <summary>
        ///            Adds a TChart to the list of charts being previewed.
        /// </summary>
        /// <param name="Value" type="TChart">
        ///            The chart to be added into the preview list.
        /// </param>
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void AddChart([In(), MarshalAs(UnmanagedType.Interface)] TChart Value);
        
        /// <summary>
        /// Prints the page currently shown in the preview panel. This runs through the control's
        /// own print path, not through any .NET printing API.
        /// </summary>
        [DispId(18)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void PrintPage();
        
        /// <summary>
        /// Adds a chart to the preview by an integer link instead of a TChart interface reference
        /// as AddChart takes. The int parameter is passed unchanged to the control.
        /// </summary>
        [DispId(16)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void AddChartLink([In()] int Value);
    }
    
    /// <summary>
    /// Coclass for the preview dialog control. Like TeeEditorClass it declares no event source
    /// interface.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("5478EAD7-7E73-43FA-88B6-2E05B380201C")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    [ComImport()]
    public class TeePreviewerClass : ITeePreviewer, TeePreviewer {
        
        /// <summary>
        ///            Display a Dialog about The TeePreviewer OleControl.
        /// </summary>
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void AboutBox();
        
        /// <summary>
        /// Opens the preview as a dialog.
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public extern virtual void ShowPreview();
    }
    
    /// <summary>
    /// Rectangle passed by value to unmanaged code. Sequential layout with Pack = 4 fixes the four
    /// int fields in declaration order at offsets 0, 4, 8 and 12, 16 bytes in all, so reordering or
    /// adding fields breaks the native layout.
    /// </summary>
    [Guid("9E8A030E-C37E-456F-963D-09E293AA32E0")]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct TeeRect {
        
        /// <summary>
        /// Left and Top are the first corner and Right and Bottom the opposite one, the same edge
        /// order used by Draw and ChartRect.
        /// </summary>
        public int Left;
        
        public int Top;
        
        public int Right;
        
        public int Bottom;
    }
}
