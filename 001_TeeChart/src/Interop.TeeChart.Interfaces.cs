/*
 * Declares the managed views of the TeeChart COM controls that the coclasses implement. Each
 * control gets a dual interface that carries its methods and DispIds, plus a coclass interface
 * with the same Guid whose CoClass attribute makes `new TChart()` and the like create the matching
 * class. Controls that raise events also get an IDispatch source interface, one delegate per
 * source method and a hidden _Event interface whose ComEventInterface attribute names the provider
 * that connects handlers. The coclass interfaces inherit those _Event interfaces, so handlers can
 * be added directly on a control reference.
 */
namespace TeeChart {
    using System;
    using System.Runtime.InteropServices;
    
    // The interfaces the coclasses implement and the event glue names, with the members the
    // coclasses declare. The event interface IDs are those the providers pass to
    // FindConnectionPoint; the files give no IDs for the other interfaces, so theirs are new.
    
    [ComImport()]
    [Guid("5EDAF4D0-6AFC-474D-95C0-4F881CDA66BE")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ISeries {
    }
    
    /// <summary>
    /// A ComImport interface with no InterfaceType attribute is dual, so besides the DispIds the
    /// declaration order here fixes each method's vtable slot. Members must not be reordered, or
    /// added or removed in the middle, even where the DispIds run out of sequence.
    /// </summary>
    [ComImport()]
    [Guid("DE7DA89B-2F08-4D24-A6B5-A806ADE72870")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ITChart {
        /// <summary>
        /// -552 is the standard OLE stock DispId for AboutBox, and every control interface here
        /// that declares AboutBox uses it.
        /// </summary>
        [DispId(-552)]
        void AboutBox();
        [DispId(28)]
        int AddSeries([In()] ESeriesClass SeriesClass);
        [DispId(29)]
        void ChangeSeriesType([In()] int SeriesIndex, [In()] ESeriesClass NewSeriesType);
        [DispId(30)]
        int CloneSeries([In()] int SourceSeriesIndex);
        [DispId(31)]
        void Draw([In()] int DC, [In()] int Left, [In()] int Top, [In()] int Right, [In()] int Bottom);
        [DispId(32)]
        void ExchangeSeries([In()] int Series1, [In()] int Series2);
        [DispId(33)]
        double GetDateTimeStep([In()] EDateTimeStep DateTimeStep);
        /// <summary>
        /// ComAliasName only records the OLE_COLOR alias from the type library; the color crosses
        /// as a plain 32-bit unsigned value with no conversion to a .NET color type.
        /// </summary>
        [DispId(34)]
        [return: ComAliasName("stdole.OLE_COLOR")]
        uint GetFreeSeriesColor([In()] bool CheckBackgroundColor);
        /// <summary>
        /// ISeries declares no members here, so the returned wrapper can be stored or passed on,
        /// but it offers no typed calls.
        /// </summary>
        [DispId(35)]
        [return: MarshalAs(UnmanagedType.Interface)]
        ISeries GetLabelsSeries([In()] EAxisType DestAxis);
        [DispId(36)]
        bool IsFreeSeriesColor([In(), ComAliasName("stdole.OLE_COLOR")] uint AColor, [In()] bool CheckBackgroundColor);
        [DispId(37)]
        void RemoveAllSeries();
        [DispId(38)]
        void RemoveSeries([In()] int SeriesIndex);
        [DispId(39)]
        void Repaint();
        [DispId(40)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string SeriesTitleLegend([In()] int ASeriesIndex);
        /// <summary>
        /// The -1 default is compiled into each call site that omits the argument. It comes from
        /// whichever declaration the caller's reference type names, this one or
        /// TChartClass.ShowEditor.
        /// </summary>
        [DispId(41)]
        void ShowEditor(int SeriesIndex = -1);
        [DispId(42)]
        void StopMouse();
        [DispId(46)]
        void EditOneSeries([In()] int SeriesIndex);
        [DispId(50)]
        void ChartRect([In()] int Left, [In()] int Top, [In()] int Right, [In()] int Bottom);
        [DispId(55)]
        void ClearChart();
        /// <summary>
        /// Its vtable slot follows ClearChart's even though its DispId of 54 is lower; moving it up
        /// would swap the two slots and send vtable calls to the wrong method.
        /// </summary>
        [DispId(54)]
        void RefreshData();
        [DispId(56)]
        [return: MarshalAs(UnmanagedType.Interface)]
        ISeries Series([In()] int SeriesIndex);
    }
    
    /// <summary>
    /// The files hold no glue for the chart's own events, so this names no provider.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface ITChartEvents_Event {
    }
    
    /// <summary>
    /// Shares ITChart's Guid and adds no members. CoClass lets `new TChart()` compile to creating
    /// TChartClass, and the inherited ITChartEvents_Event contributes no events because it is
    /// empty.
    /// </summary>
    [ComImport()]
    [Guid("DE7DA89B-2F08-4D24-A6B5-A806ADE72870")]
    [CoClass(typeof(TChartClass))]
    public interface TChart : ITChart, ITChartEvents_Event {
    }
    
    [ComImport()]
    [Guid("1EC54420-2C57-4AEC-83CF-903594330A00")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ITeeCommander {
        [DispId(-552)]
        void AboutBox();
    }
    
    [ComImport()]
    [Guid("A8647958-937A-40EB-8A9B-10A0A539C484")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface ITeeCommanderEvents {
        void OnEditedChart();
    }
    
    /// <summary>
    /// ComVisible(false) keeps this delegate out of COM; its empty parameter list matches
    /// OnEditedChart, so a handler of this type fits that source method.
    /// </summary>
    [ComVisible(false)]
    public delegate void ITeeCommanderEvents_OnEditedChartEventHandler();
    
    /// <summary>
    /// When a handler is added through this interface on a COM object, the runtime creates
    /// ITeeCommanderEvents_EventProvider for that object and routes the add through the provider's
    /// explicit event. FHidden keeps the interface out of type browsers.
    /// </summary>
    [ComEventInterface(typeof(ITeeCommanderEvents), typeof(ITeeCommanderEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface ITeeCommanderEvents_Event {
        event ITeeCommanderEvents_OnEditedChartEventHandler OnEditedChart;
    }
    
    [ComImport()]
    [Guid("1EC54420-2C57-4AEC-83CF-903594330A00")]
    [CoClass(typeof(TeeCommanderClass))]
    public interface TeeCommander : ITeeCommander, ITeeCommanderEvents_Event {
    }
    
    [ComImport()]
    [Guid("53DEF68C-4A9B-40CE-8F1E-D93D7B550C1E")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ITeeEditor {
        [DispId(-552)]
        void AboutBox();
        [DispId(4)]
        void ShowEditor();
    }
    
    [ComImport()]
    [Guid("53DEF68C-4A9B-40CE-8F1E-D93D7B550C1E")]
    [CoClass(typeof(TeeEditorClass))]
    public interface TeeEditor : ITeeEditor {
    }
    
    [ComImport()]
    [Guid("138B63C4-5CF1-4B99-A232-2FFB769AB02A")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ITeeListBox {
        [DispId(-552)]
        void AboutBox();
        [DispId(2)]
        void UpdateSeries();
    }
    
    [ComImport()]
    [Guid("56232456-169B-4B70-8EB1-DC1730D666CE")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface ITeeListBoxEvents {
        /// <summary>
        /// The single int the control sends arrives as a.
        /// ITeeListBoxEvents_OnDblClickSeriesEventHandler has the same signature, so a change to
        /// one must be made to the other.
        /// </summary>
        void OnDblClickSeries(int a);
        void OnClick();
    }
    
    [ComVisible(false)]
    public delegate void ITeeListBoxEvents_OnDblClickSeriesEventHandler(int a);
    
    [ComVisible(false)]
    public delegate void ITeeListBoxEvents_OnClickEventHandler();
    
    [ComEventInterface(typeof(ITeeListBoxEvents), typeof(ITeeListBoxEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface ITeeListBoxEvents_Event {
        event ITeeListBoxEvents_OnDblClickSeriesEventHandler OnDblClickSeries;
        event ITeeListBoxEvents_OnClickEventHandler OnClick;
    }
    
    [ComImport()]
    [Guid("138B63C4-5CF1-4B99-A232-2FFB769AB02A")]
    [CoClass(typeof(TeeListBoxClass))]
    public interface TeeListBox : ITeeListBox, ITeeListBoxEvents_Event {
    }
    
    [ComImport()]
    [Guid("8D1317D9-BA89-480C-B78B-8E5DA10C5A24")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ITeePreviewPanel {
        [DispId(-552)]
        void AboutBox();
        [DispId(12)]
        void Repaint();
        [DispId(14)]
        void AddChart([In(), MarshalAs(UnmanagedType.Interface)] TChart Value);
        [DispId(18)]
        void PrintPage();
        /// <summary>
        /// DispId 16 is declared after PrintPage's 18; as in ITChart, the vtable follows
        /// declaration order, so these two must stay in this order.
        /// </summary>
        [DispId(16)]
        void AddChartLink([In()] int Value);
    }
    
    [ComImport()]
    [Guid("F0587AB3-988B-45F1-BD3D-5E698EBC28E0")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface ITeePreviewPanelEvents {
        /// <summary>
        /// Five arguments in a fixed order, one bool followed by four ints.
        /// ITeePreviewPanelEvents_OnChangeMarginsEventHandler repeats them exactly, so any change
        /// must be made to both.
        /// </summary>
        void OnChangeMargins(bool a, int b, int c, int d, int e);
        void OnAfterDraw();
    }
    
    [ComVisible(false)]
    public delegate void ITeePreviewPanelEvents_OnChangeMarginsEventHandler(bool a, int b, int c, int d, int e);
    
    [ComVisible(false)]
    public delegate void ITeePreviewPanelEvents_OnAfterDrawEventHandler();
    
    [ComEventInterface(typeof(ITeePreviewPanelEvents), typeof(ITeePreviewPanelEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface ITeePreviewPanelEvents_Event {
        event ITeePreviewPanelEvents_OnChangeMarginsEventHandler OnChangeMargins;
        event ITeePreviewPanelEvents_OnAfterDrawEventHandler OnAfterDraw;
    }
    
    [ComImport()]
    [Guid("8D1317D9-BA89-480C-B78B-8E5DA10C5A24")]
    [CoClass(typeof(TeePreviewPanelClass))]
    public interface TeePreviewPanel : ITeePreviewPanel, ITeePreviewPanelEvents_Event {
    }
    
    [ComImport()]
    [Guid("413B7992-2AFA-4F79-A9A8-1BDFE5E3A459")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ITeePreviewer {
        [DispId(-552)]
        void AboutBox();
        [DispId(3)]
        void ShowPreview();
    }
    
    [ComImport()]
    [Guid("413B7992-2AFA-4F79-A9A8-1BDFE5E3A459")]
    [CoClass(typeof(TeePreviewerClass))]
    public interface TeePreviewer : ITeePreviewer {
    }
    
    [ComImport()]
    [Guid("02D11711-A168-4C54-AEF9-4528A6F224CD")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IChartEditorPanel {
        [DispId(-552)]
        void AboutBox();
        [DispId(3)]
        void SelectUnderMouse();
    }
    
    [ComImport()]
    [Guid("02D11711-A168-4C54-AEF9-4528A6F224CD")]
    [CoClass(typeof(ChartEditorPanelClass))]
    public interface ChartEditorPanel : IChartEditorPanel {
    }
    
    [ComImport()]
    [Guid("F357B551-9C4A-43F0-B087-32CED070FEB9")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IChartGridCols {
    }
    
    [ComImport()]
    [Guid("05B27E86-C42F-424E-8DAC-ED51D1E43E8B")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IChartGridRows {
    }
    
    /// <summary>
    /// Cols and Rows return interfaces that declare no members here, so their results can be held
    /// but not called through with typed members.
    /// </summary>
    [ComImport()]
    [Guid("EB33DDBF-72CA-4E67-A720-825E5485894A")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IChartGrid {
        [DispId(-552)]
        void AboutBox();
        [DispId(10)]
        void RecalcDimensions();
        [DispId(19)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IChartGridCols Cols();
        [DispId(20)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IChartGridRows Rows();
    }
    
    [ComImport()]
    [Guid("1BBED564-C6CF-40A9-86EA-CD996FE85E01")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface IChartGridEvents {
        void OnClick();
    }
    
    [ComVisible(false)]
    public delegate void IChartGridEvents_OnClickEventHandler();
    
    /// <summary>
    /// Names IChartGridEvents_EventProvider, whose explicit OnClick forwards to its add and remove
    /// methods. ChartGrid inherits this interface, so `grid.OnClick += ...` takes that path.
    /// </summary>
    [ComEventInterface(typeof(IChartGridEvents), typeof(IChartGridEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface IChartGridEvents_Event {
        event IChartGridEvents_OnClickEventHandler OnClick;
    }
    
    [ComImport()]
    [Guid("EB33DDBF-72CA-4E67-A720-825E5485894A")]
    [CoClass(typeof(ChartGridClass))]
    public interface ChartGrid : IChartGrid, IChartGridEvents_Event {
    }
    
    /// <summary>
    /// Unlike the other control interfaces it declares no AboutBox, so EnableButtons takes the
    /// first vtable slot after IDispatch. Its DispId of 3 differs from IChartPageNavigator's 2
    /// because DispIds are scoped to each interface.
    /// </summary>
    [ComImport()]
    [Guid("1EC15A0C-A947-4E08-8490-D4E282C597BC")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IChartGridNavigator {
        [DispId(3)]
        void EnableButtons();
    }
    
    [ComImport()]
    [Guid("1EC15A0C-A947-4E08-8490-D4E282C597BC")]
    [CoClass(typeof(ChartGridNavigatorClass))]
    public interface ChartGridNavigator : IChartGridNavigator {
    }
    
    [ComImport()]
    [Guid("61F6013A-7BFF-4378-8825-3FCFC7FAF221")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IChartPageNavigator {
        [DispId(-552)]
        void AboutBox();
        [DispId(2)]
        void EnableButtons();
    }
    
    [ComImport()]
    [Guid("61F6013A-7BFF-4378-8825-3FCFC7FAF221")]
    [CoClass(typeof(ChartPageNavigatorClass))]
    public interface ChartPageNavigator : IChartPageNavigator {
    }
    
    /// <summary>
    /// The DispIds jump from 302 to 401, but the vtable order is simply Open, Close, Load, as
    /// declared.
    /// </summary>
    [ComImport()]
    [Guid("C7A12386-F46A-4D2D-B82B-155660EDC314")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ICrossTabSource {
        [DispId(-552)]
        void AboutBox();
        [DispId(301)]
        void Open();
        [DispId(302)]
        void Close();
        [DispId(401)]
        void Load();
    }
    
    [ComImport()]
    [Guid("C7A12386-F46A-4D2D-B82B-155660EDC314")]
    [CoClass(typeof(CrossTabSourceClass))]
    public interface CrossTabSource : ICrossTabSource {
    }
}
