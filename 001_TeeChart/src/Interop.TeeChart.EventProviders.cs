namespace TeeChart
{
    // The rest of the event providers: each joins its event interface's events to its add and
    // remove methods, and holds the Finalize that its Dispose runs.
    internal sealed partial class ITeePreviewPanelEvents_EventProvider
    {
        event TeeChart.ITeePreviewPanelEvents_OnChangeMarginsEventHandler TeeChart.ITeePreviewPanelEvents_Event.OnChangeMargins { add { add_OnChangeMargins(value); } remove { remove_OnChangeMargins(value); } }
        
        event TeeChart.ITeePreviewPanelEvents_OnAfterDrawEventHandler TeeChart.ITeePreviewPanelEvents_Event.OnAfterDraw { add { add_OnAfterDraw(value); } remove { remove_OnAfterDraw(value); } }
        
        /// <summary>
        /// Unadvises every sink helper still advised and releases the connection point.
        /// </summary>
        public void Finalize()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    foreach (TeeChart.ITeePreviewPanelEvents_SinkHelper _SinkHelper in m_aEventSinkHelpers)
                        m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
    }
    
    internal sealed partial class IChartGridEvents_EventProvider
    {
        event TeeChart.IChartGridEvents_OnClickEventHandler TeeChart.IChartGridEvents_Event.OnClick { add { add_OnClick(value); } remove { remove_OnClick(value); } }
        
        /// <summary>
        /// Unadvises every sink helper still advised and releases the connection point.
        /// </summary>
        public void Finalize()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    foreach (TeeChart.IChartGridEvents_SinkHelper _SinkHelper in m_aEventSinkHelpers)
                        m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
    }
    
    internal sealed partial class ITeeListBoxEvents_EventProvider
    {
        event TeeChart.ITeeListBoxEvents_OnDblClickSeriesEventHandler TeeChart.ITeeListBoxEvents_Event.OnDblClickSeries { add { add_OnDblClickSeries(value); } remove { remove_OnDblClickSeries(value); } }
        
        event TeeChart.ITeeListBoxEvents_OnClickEventHandler TeeChart.ITeeListBoxEvents_Event.OnClick { add { add_OnClick(value); } remove { remove_OnClick(value); } }
        
        /// <summary>
        /// Unadvises every sink helper still advised and releases the connection point.
        /// </summary>
        public void Finalize()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    foreach (TeeChart.ITeeListBoxEvents_SinkHelper _SinkHelper in m_aEventSinkHelpers)
                        m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
    }
    
    internal sealed partial class ITeeCommanderEvents_EventProvider
    {
        event TeeChart.ITeeCommanderEvents_OnEditedChartEventHandler TeeChart.ITeeCommanderEvents_Event.OnEditedChart { add { add_OnEditedChart(value); } remove { remove_OnEditedChart(value); } }
        
        /// <summary>
        /// Unadvises every sink helper still advised and releases the connection point.
        /// </summary>
        public void Finalize()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    foreach (TeeChart.ITeeCommanderEvents_SinkHelper _SinkHelper in m_aEventSinkHelpers)
                        m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
    }
}
