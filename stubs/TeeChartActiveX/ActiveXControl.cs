// Stand-in for the TeeChart ActiveX component (the COM control behind the 001_TeeChart interop
// library), which can't be had here and has no COM to run in. One control made from an interop
// coclass offers a connection point for each source interface the coclass names, and fires its
// events to the sinks advised there.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace TeeChartActiveX
{
    public class ActiveXControl : IConnectionPointContainer
    {
        private readonly Dictionary<Guid, ConnectionPoint> m_points = new Dictionary<Guid, ConnectionPoint>();

        /// <summary>The control the coclass creates, with the source interfaces its ComSourceInterfaces names.</summary>
        public ActiveXControl(Type coclass)
        {
            foreach (ComSourceInterfacesAttribute a in coclass.GetCustomAttributes(typeof(ComSourceInterfacesAttribute), false))
                foreach (string name in a.Value.Split(new[] { '\0' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    Type source = coclass.Assembly.GetType(name, true);
                    m_points[source.GUID] = new ConnectionPoint(this, source);
                }
        }

        /// <summary>How many times a connection point was looked up.</summary>
        public int Lookups { get; private set; }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            ConnectionPoint point;
            if (!m_points.TryGetValue(riid, out point))
                throw new COMException("The control has no connection point for " + riid, ConnectionPoint.CONNECT_E_NOCONNECTION);
            Lookups++;
            ppCP = point;
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            throw new NotSupportedException();
        }

        /// <summary>The connection point of the source interface with this ID.</summary>
        public ConnectionPoint this[Guid iid]
        {
            get { return m_points[iid]; }
        }

        /// <summary>Fires an event: calls the method of that name on every sink advised on a source interface that has it.</summary>
        public void Fire(string eventName, params object[] args)
        {
            foreach (ConnectionPoint point in m_points.Values)
                point.Fire(eventName, args);
        }
    }
}
