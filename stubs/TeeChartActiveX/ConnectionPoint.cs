// Stand-in for the TeeChart ActiveX component: one connection point of a control. Each Advise
// takes a sink that implements the source interface and answers with a new cookie; Unadvise
// drops the sink of that cookie.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace TeeChartActiveX
{
    public class ConnectionPoint : IConnectionPoint
    {
        internal const int CONNECT_E_NOCONNECTION = unchecked((int)0x80040200);
        internal const int CONNECT_E_CANNOTCONNECT = unchecked((int)0x80040202);

        private readonly IConnectionPointContainer m_container;
        private readonly Type m_source;
        private readonly SortedDictionary<int, object> m_sinks = new SortedDictionary<int, object>();
        private int m_lastCookie;

        internal ConnectionPoint(IConnectionPointContainer container, Type source)
        {
            m_container = container;
            m_source = source;
        }

        /// <summary>How many sinks are advised.</summary>
        public int Count
        {
            get { return m_sinks.Count; }
        }

        public void GetConnectionInterface(out Guid pIID)
        {
            pIID = m_source.GUID;
        }

        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
        {
            ppCPC = m_container;
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            if (pUnkSink == null || !m_source.IsInstanceOfType(pUnkSink))
                throw new COMException("The sink does not implement " + m_source.Name, CONNECT_E_CANNOTCONNECT);
            pdwCookie = ++m_lastCookie;
            m_sinks.Add(pdwCookie, pUnkSink);
        }

        public void Unadvise(int dwCookie)
        {
            if (!m_sinks.Remove(dwCookie))
                throw new COMException("No sink is advised with cookie " + dwCookie, CONNECT_E_NOCONNECTION);
        }

        public void EnumConnections(out IEnumConnections ppEnum)
        {
            throw new NotSupportedException();
        }

        internal void Fire(string eventName, object[] args)
        {
            MethodInfo method = m_source.GetMethod(eventName);
            if (method == null)
                return;
            foreach (object sink in m_sinks.Values.ToList())
                method.Invoke(sink, args);
        }
    }
}
