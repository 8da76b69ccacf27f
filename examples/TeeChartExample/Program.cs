// Example of the 001_TeeChart event glue: a handler subscribes to a TeeListBox event, the control
// fires it, the handler unsubscribes. The control is the stand-in component (stubs/TeeChartActiveX);
// as the runtime does for a COM object, the event source is handed to the provider that the
// event interface names in its ComEventInterface attribute.
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using TeeChart;
using TeeChartActiveX;

static class Program
{
    static void Main()
    {
        var listBox = new ActiveXControl(typeof(TeeListBoxClass));
        var events = (ITeeListBoxEvents_Event)Activator.CreateInstance(
            typeof(ITeeListBoxEvents_Event).GetCustomAttribute<ComEventInterfaceAttribute>().EventProvider, listBox);

        ITeeListBoxEvents_OnDblClickSeriesEventHandler handler = series => Console.WriteLine("double-clicked series " + series);
        events.OnDblClickSeries += handler;
        listBox.Fire("OnDblClickSeries", 2);
        events.OnDblClickSeries -= handler;
        listBox.Fire("OnDblClickSeries", 3);
        Console.WriteLine("unsubscribed: series 3 reached no handler");
    }
}
