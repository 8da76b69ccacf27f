/*
 * Makes the events declared by each _Event interface usable on its provider. A += or -= made
 * through an interface-typed reference runs the explicit accessor here, which hands the delegate
 * unchanged to the provider's add_ or remove_ method. Because the implementations are explicit,
 * these events can be reached only through the interface, not on the provider type itself.
 */
namespace TeeChart
{
    // The rest of the event providers: each joins its event interface's events to its add and
    // remove methods.
    internal sealed partial class ITeePreviewPanelEvents_EventProvider
    {
        event TeeChart.ITeePreviewPanelEvents_OnChangeMarginsEventHandler TeeChart.ITeePreviewPanelEvents_Event.OnChangeMargins { add { add_OnChangeMargins(value); } remove { remove_OnChangeMargins(value); } }
        
        event TeeChart.ITeePreviewPanelEvents_OnAfterDrawEventHandler TeeChart.ITeePreviewPanelEvents_Event.OnAfterDraw { add { add_OnAfterDraw(value); } remove { remove_OnAfterDraw(value); } }
    }
    
    internal sealed partial class IChartGridEvents_EventProvider
    {
        /// <summary>
        /// IChartGridEvents_Event names this class in its ComEventInterface attribute, so an
        /// OnClick handler added on a ChartGrid reference arrives here.
        /// </summary>
        event TeeChart.IChartGridEvents_OnClickEventHandler TeeChart.IChartGridEvents_Event.OnClick { add { add_OnClick(value); } remove { remove_OnClick(value); } }
    }
    
    internal sealed partial class ITeeListBoxEvents_EventProvider
    {
        event TeeChart.ITeeListBoxEvents_OnDblClickSeriesEventHandler TeeChart.ITeeListBoxEvents_Event.OnDblClickSeries { add { add_OnDblClickSeries(value); } remove { remove_OnDblClickSeries(value); } }
        
        event TeeChart.ITeeListBoxEvents_OnClickEventHandler TeeChart.ITeeListBoxEvents_Event.OnClick { add { add_OnClick(value); } remove { remove_OnClick(value); } }
    }
    
    internal sealed partial class ITeeCommanderEvents_EventProvider
    {
        event TeeChart.ITeeCommanderEvents_OnEditedChartEventHandler TeeChart.ITeeCommanderEvents_Event.OnEditedChart { add { add_OnEditedChart(value); } remove { remove_OnEditedChart(value); } }
    }
}
