using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using TeeChart;
using TeeChartActiveX;
using Xunit;

namespace TeeChart.Tests
{
    public class EventProviderTests
    {
        // As the runtime does for a COM object: the provider named by the event interface's
        // ComEventInterface attribute, made on the control (stand-in component) as event source.
        private static T Events<T>(ActiveXControl control)
        {
            // The provider type comes from the event interface's ComEventInterface attribute and
            // is built with the control as its only constructor argument; an interface without
            // that attribute would fail here with a null reference.
            return (T)Activator.CreateInstance(typeof(T).GetCustomAttribute<ComEventInterfaceAttribute>().EventProvider, control);
        }

        [Fact]
        public void ListBoxDoubleClickReachesHandlerThroughProvider()
        {
            var listBox = new ActiveXControl(typeof(TeeListBoxClass));
            var events = Events<ITeeListBoxEvents_Event>(listBox);
            var seen = new List<int>();
            events.OnDblClickSeries += seen.Add;

            // The boxed 2 is passed to OnDblClickSeries on every advised sink, which forwards it
            // to seen.Add.
            listBox.Fire("OnDblClickSeries", 2);

            Assert.Equal(new[] { 2 }, seen);
        }

        [Fact]
        public void SeveralHandlersEachHaveASinkAndHearOnlyTheirEvent()
        {
            var listBox = new ActiveXControl(typeof(TeeListBoxClass));
            var events = Events<ITeeListBoxEvents_Event>(listBox);
            var log = new List<string>();
            ITeeListBoxEvents_OnClickEventHandler click1 = () => log.Add("click1");
            ITeeListBoxEvents_OnClickEventHandler click2 = () => log.Add("click2");
            events.OnClick += click1;
            events.OnClick += click2;
            events.OnDblClickSeries += i => log.Add("dbl" + i);

            listBox.Fire("OnClick");
            listBox.Fire("OnDblClickSeries", 5);

            Assert.Equal(new[] { "click1", "click2", "dbl5" }, log);
            // Three handlers give three sinks on the one ITeeListBoxEvents point, even though two
            // share an event.
            Assert.Equal(3, listBox[typeof(ITeeListBoxEvents).GUID].Count);
            // Only the first add looks the point up; the later adds reuse it while it still has
            // sinks.
            Assert.Equal(1, listBox.Lookups);
        }

        [Fact]
        public void RemovingOneHandlerUnadvisesOnlyItsFirstSink()
        {
            var commander = new ActiveXControl(typeof(TeeCommanderClass));
            var events = Events<ITeeCommanderEvents_Event>(commander);
            var log = new List<string>();
            ITeeCommanderEvents_OnEditedChartEventHandler a = () => log.Add("a");
            ITeeCommanderEvents_OnEditedChartEventHandler b = () => log.Add("b");
            events.OnEditedChart += a;
            events.OnEditedChart += b;
            events.OnEditedChart += a;

            events.OnEditedChart -= a;
            commander.Fire("OnEditedChart");

            // Cookies go 1 to a, 2 to b and 3 to a; the removal drops cookie 1, and Fire visits
            // cookies in ascending order, so b runs before the second a.
            Assert.Equal(new[] { "b", "a" }, log);
            Assert.Equal(2, commander[typeof(ITeeCommanderEvents).GUID].Count);
        }

        [Fact]
        public void RemovingTheLastHandlerReleasesTheConnectionPoint()
        {
            var panel = new ActiveXControl(typeof(TeePreviewPanelClass));
            var events = Events<ITeePreviewPanelEvents_Event>(panel);
            var point = panel[typeof(ITeePreviewPanelEvents).GUID];
            var margins = new List<int>();
            int draws = 0;
            ITeePreviewPanelEvents_OnAfterDrawEventHandler draw = () => draws++;
            ITeePreviewPanelEvents_OnChangeMarginsEventHandler change = (a, left, top, right, bottom) => margins.Add(left + top + right + bottom);
            events.OnAfterDraw += draw;
            events.OnChangeMargins += change;

            // The margins handler still holds the connection point.
            events.OnAfterDraw -= draw;
            // The first argument is ignored by the handler, so the margins sum to 1+2+3+4 = 10.
            panel.Fire("OnChangeMargins", true, 1, 2, 3, 4);
            Assert.Equal(new[] { 10 }, margins);
            Assert.Equal(1, point.Count);

            events.OnChangeMargins -= change;
            // With no handlers left, the provider is expected to have unadvised every sink.
            Assert.Equal(0, point.Count);

            // A later add looks the connection point up afresh.
            events.OnAfterDraw += draw;
            panel.Fire("OnAfterDraw");
            // The second lookup comes from re-adding after the point was emptied.
            Assert.Equal(2, panel.Lookups);
            Assert.Equal(1, draws);
        }

        [Fact]
        public void RemovingAnUnknownHandlerChangesNothing()
        {
            var grid = new ActiveXControl(typeof(ChartGridClass));
            var events = Events<IChartGridEvents_Event>(grid);
            int clicks = 0;
            IChartGridEvents_OnClickEventHandler known = () => clicks++;
            IChartGridEvents_OnClickEventHandler unknown = () => clicks += 100;

            // Removing a handler that was never added must not fail, whether or not the point has
            // been looked up yet.
            events.OnClick -= unknown;
            events.OnClick += known;
            events.OnClick -= unknown;
            grid.Fire("OnClick");

            Assert.Equal(1, clicks);
            Assert.Equal(1, grid[typeof(IChartGridEvents).GUID].Count);
            // The removal before any add did not look the point up, so the single add accounts for
            // the one lookup.
            Assert.Equal(1, grid.Lookups);
        }
    }
}
