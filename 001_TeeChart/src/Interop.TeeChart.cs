/*
 * Connects events raised by COM chart components to .NET delegates, and declares the COM classes
 * and enumerations those components expose. Each event provider holds an object cast to
 * IConnectionPointContainer and looks up one connection point only when the first handler is
 * added. Every added delegate gets its own sink helper, which the provider advises on that point
 * and keeps in a list together with the cookie that Advise returned. Removing a delegate unadvises
 * the first sink whose stored delegate equals it and releases the point once no sink is left;
 * Dispose detaches all remaining sinks at once. Adds, removes and releases run under a lock on the
 * provider object.
 */
namespace TeeChart
{
    /// <summary>
    /// Sink object handed to the connection point. The component calls OnChangeMargins or
    /// OnAfterDraw on it, and each call goes to the one delegate stored for that method. A helper
    /// serves a single subscription, so only one of its two delegate fields is set and the other
    /// method does nothing. ClassInterfaceType.None means COM sees only the implemented event
    /// interface, not a generated class interface.
    /// </summary>
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public sealed class ITeePreviewPanelEvents_SinkHelper : TeeChart.ITeePreviewPanelEvents
    {
        #region ITeePreviewPanelEvents Members
        /// <summary>
        /// Cookie returned by Advise for this helper. The provider passes it back to Unadvise so
        /// that exactly this sink is detached. It stays zero until the provider stores the result
        /// of Advise.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// Delegate that OnChangeMargins forwards to. The provider sets it right after Advise
        /// succeeds, and remove_OnChangeMargins finds the helper by comparing this field with
        /// Equals.
        /// </summary>
        public TeeChart.ITeePreviewPanelEvents_OnChangeMarginsEventHandler m_OnChangeMarginsDelegate;
        
        /// <summary>
        /// Called by the component, with the five arguments passed on unchanged. In a helper
        /// created by add_OnAfterDraw this field is null, so the call is ignored.
        /// </summary>
        public void OnChangeMargins(bool a, int b, int c, int d, int e)
        {
            if (m_OnChangeMarginsDelegate != null)
            {
                m_OnChangeMarginsDelegate(a, b, c, d, e);
                return ;
            } // end of if (m_OnChangeMarginsDelegate != null)
            
        } // end of OnChangeMargins
        
        /// <summary>
        /// Set only by add_OnAfterDraw. A helper created for the margins event leaves it null.
        /// </summary>
        public TeeChart.ITeePreviewPanelEvents_OnAfterDrawEventHandler m_OnAfterDrawDelegate;
        
        /// <summary>
        /// Notification with no arguments. It does nothing in a helper that was created for the
        /// margins event.
        /// </summary>
        public void OnAfterDraw()
        {
            if (m_OnAfterDrawDelegate != null)
            {
                m_OnAfterDrawDelegate();
                return ;
            } // end of if (m_OnAfterDrawDelegate != null)
            
        } // end of OnAfterDraw
        
        #endregion
        
        /// <summary>
        /// Internal, so the helpers are created here by the provider. A new helper has no cookie
        /// and no delegates; the provider fills both after Advise.
        /// </summary>
        internal ITeePreviewPanelEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_OnChangeMarginsDelegate = null;
            m_OnAfterDrawDelegate = null;
            return ;
        } // end of ITeePreviewPanelEvents_SinkHelper
    } // end of class ITeePreviewPanelEvents_SinkHelper
    internal sealed partial class ITeePreviewPanelEvents_EventProvider : TeeChart.ITeePreviewPanelEvents_Event, System.IDisposable
    {
        /// <summary>
        /// Set once by the constructor. The cast there fails with InvalidCastException when the
        /// object does not support the container interface, so a wrong object fails at
        /// construction, not at the first subscription.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Sink helpers for every live subscription of both events, in the order they were added.
        /// Null before the first add and again after the last remove or ReleaseSinks; Init creates
        /// a new one.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// Looks up the connection point for the event interface whose id is built from the bytes
        /// below, then starts an empty helper list. It is called only under the lock, and only
        /// while m_ConnectionPoint is null.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pConnectionPoint;
            System.Guid _uuid;
            byte[] _b;
            pConnectionPoint = null;
            // Guid(byte[]) reads the first three groups of the id in little-endian order, so the
            // bytes are stored in that layout and not in the printed order of the id.
            _b = new byte[16];
            _b[0] = ((System.Byte)(179));
            _b[1] = ((System.Byte)(122));
            _b[2] = ((System.Byte)(88));
            _b[3] = ((System.Byte)(240));
            _b[4] = ((System.Byte)(139));
            _b[5] = ((System.Byte)(152));
            _b[6] = ((System.Byte)(241));
            _b[7] = ((System.Byte)(69));
            _b[8] = ((System.Byte)(189));
            _b[9] = ((System.Byte)(61));
            _b[10] = ((System.Byte)(94));
            _b[11] = ((System.Byte)(105));
            _b[12] = ((System.Byte)(142));
            _b[13] = ((System.Byte)(188));
            _b[14] = ((System.Byte)(40));
            _b[15] = ((System.Byte)(224));
            _uuid = new System.Guid(_b);
            // This call throws a COMException when the container has no point for the id. In that
            // case neither field is assigned, m_ConnectionPoint stays null, the add fails before
            // any sink exists, and the next add tries again.
            m_ConnectionPointContainer.FindConnectionPoint(ref _uuid, out pConnectionPoint);
            m_ConnectionPoint = pConnectionPoint;
            // Assigned right after the connection point, so once Init returns both fields are
            // non-null.
            m_aEventSinkHelpers = new System.Collections.ArrayList ();
            return ;
        } // end of Init
        
        /// <summary>
        /// Subscribes one delegate. Each call creates its own sink and makes its own Advise, so
        /// adding the same delegate twice gives two sinks, two callbacks per event, and needs two
        /// removes.
        /// </summary>
        public void add_OnChangeMargins(TeeChart.ITeePreviewPanelEvents_OnChangeMarginsEventHandler value)
        {
            // Locking on the provider orders adds, removes and ReleaseSinks for both events,
            // because they all read and replace the same connection point and list.
            System.Threading.Monitor.Enter(this);
            try
            {
                // Lazy setup. The first add, or the first add after the last remove or after
                // Dispose, looks up the connection point again.
                if (m_ConnectionPoint == null)
                {
                    Init();
                } // end of if (m_ConnectionPoint == null)
                TeeChart.ITeePreviewPanelEvents_SinkHelper _SinkHelper;
                _SinkHelper = new TeeChart.ITeePreviewPanelEvents_SinkHelper ();
                int _dwCookie;
                // Advise runs before the delegate is stored and the helper is listed, so if it
                // throws nothing is recorded. An event raised between Advise and the next
                // assignment reaches a helper with no delegate and is ignored.
                m_ConnectionPoint.Advise(_SinkHelper, out _dwCookie);
                _SinkHelper.m_dwCookie = _dwCookie;
                _SinkHelper.m_OnChangeMarginsDelegate = value;
                // Listing the helper lets remove and ReleaseSinks find its cookie later.
                m_aEventSinkHelpers.Add(_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of add_OnChangeMargins
        
        /// <summary>
        /// Detaches the first listed sink whose margins delegate equals value; any later duplicates
        /// stay subscribed. A value that was never added, or a call made while the list is null,
        /// changes nothing. Sinks created for OnAfterDraw hold a null margins delegate and are
        /// skipped.
        /// </summary>
        public void remove_OnChangeMargins(TeeChart.ITeePreviewPanelEvents_OnChangeMarginsEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    int _nIndex;
                    int _aEventSinkHelpersCnt;
                    TeeChart.ITeePreviewPanelEvents_SinkHelper _SinkHelper;
                    // The count is read once, before the loop. The loop breaks right after its
                    // only RemoveAt, so the shortened list is never indexed with the old count.
                    _aEventSinkHelpersCnt = m_aEventSinkHelpers.Count;
                    _nIndex = 0;
                    // Keeps the do-while from reading index 0 of an empty list.
                    if (0 < _aEventSinkHelpersCnt)
                    {
                        do
                        {
                            _SinkHelper = ((TeeChart.ITeePreviewPanelEvents_SinkHelper)(m_aEventSinkHelpers[_nIndex]));
                            if (_SinkHelper.m_OnChangeMarginsDelegate != null && _SinkHelper.m_OnChangeMarginsDelegate.Equals(value))
                            {
                                // The helper is taken off the list first and then detached from
                                // the component, using the cookie stored at add time.
                                m_aEventSinkHelpers.RemoveAt(_nIndex);
                                m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                                if (_aEventSinkHelpersCnt == 1)
                                {
                                    // Each subscription has its own connection-point advise, so
                                    // dropping the last handler releases the connection point and
                                    // nulls both fields. The next add then runs Init again and
                                    // gets a fresh connection point. The test uses the count taken
                                    // before RemoveAt, so a value of 1 means the list is now
                                    // empty.
                                    // A connection point that is no COM object (a managed
                                    // control) holds no COM reference to release.
                                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                } // end of if (_aEventSinkHelpersCnt == 1)
                                // Stops after one match, so one remove undoes exactly one add.
                                break;
                            } // end of if (_SinkHelper.m_OnChangeMarginsDelegate != null && _SinkHelper.m_OnChangeMarginsDelegate.Equals(value))
                            // Example: with three helpers and a match at index 1, indexes 0 and 1
                            // are checked, index 1 is removed and the loop breaks. With no match,
                            // indexes 0, 1 and 2 are checked and the loop ends when _nIndex
                            // reaches 3.
                            _nIndex = (_nIndex + 1);
                        }
                        while (!(_nIndex >= _aEventSinkHelpersCnt));
                    } // end of if (0 < _aEventSinkHelpersCnt)
                } // end of if (m_aEventSinkHelpers != null)
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of remove_OnChangeMargins
        
        /// <summary>
        /// Same steps as add_OnChangeMargins, but fills m_OnAfterDrawDelegate. Both events share
        /// one connection point and one list, so a subscription to either event keeps the point in
        /// use for the other.
        /// </summary>
        public void add_OnAfterDraw(TeeChart.ITeePreviewPanelEvents_OnAfterDrawEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                } // end of if (m_ConnectionPoint == null)
                TeeChart.ITeePreviewPanelEvents_SinkHelper _SinkHelper;
                _SinkHelper = new TeeChart.ITeePreviewPanelEvents_SinkHelper ();
                int _dwCookie;
                // Every helper is advised on this same point, whichever event it serves. The
                // component can call both methods on it, and the null field makes one of the two
                // do nothing.
                m_ConnectionPoint.Advise(_SinkHelper, out _dwCookie);
                _SinkHelper.m_dwCookie = _dwCookie;
                _SinkHelper.m_OnAfterDrawDelegate = value;
                m_aEventSinkHelpers.Add(_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of add_OnAfterDraw
        
        /// <summary>
        /// Mirror of remove_OnChangeMargins that matches on m_OnAfterDrawDelegate. The last-sink
        /// test counts helpers of both events, so the point is released only when no subscription
        /// of either kind is left.
        /// </summary>
        public void remove_OnAfterDraw(TeeChart.ITeePreviewPanelEvents_OnAfterDrawEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    int _nIndex;
                    int _aEventSinkHelpersCnt;
                    TeeChart.ITeePreviewPanelEvents_SinkHelper _SinkHelper;
                    _aEventSinkHelpersCnt = m_aEventSinkHelpers.Count;
                    _nIndex = 0;
                    if (0 < _aEventSinkHelpersCnt)
                    {
                        do
                        {
                            _SinkHelper = ((TeeChart.ITeePreviewPanelEvents_SinkHelper)(m_aEventSinkHelpers[_nIndex]));
                            if (_SinkHelper.m_OnAfterDrawDelegate != null && _SinkHelper.m_OnAfterDrawDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(_nIndex);
                                m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                                // Example: one margins sink and one after-draw sink give a count
                                // of 2. Removing the after-draw sink therefore keeps the point and
                                // the list for the margins sink.
                                if (_aEventSinkHelpersCnt == 1)
                                {
                                    // Same release and reset as in remove_OnChangeMargins.
                                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                } // end of if (_aEventSinkHelpersCnt == 1)
                                break;
                            } // end of if (_SinkHelper.m_OnAfterDrawDelegate != null && _SinkHelper.m_OnAfterDrawDelegate.Equals(value))
                            _nIndex = (_nIndex + 1);
                        }
                        while (!(_nIndex >= _aEventSinkHelpersCnt));
                    } // end of if (0 < _aEventSinkHelpersCnt)
                } // end of if (m_aEventSinkHelpers != null)
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of remove_OnAfterDraw
        
        /// <summary>
        /// Connection point for this event interface. It is null until the first add and again
        /// after the last remove or ReleaseSinks, and that null is what makes an add call Init.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// Only stores the source object as a container. No lookup or Advise happens until the
        /// first handler is added.
        /// </summary>
        public ITeePreviewPanelEvents_EventProvider(object objITeePreviewPanelEvents)
        {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)objITeePreviewPanelEvents;
        } // end of ITeePreviewPanelEvents_EventProvider
        
        /// <summary>
        /// Detaches all subscriptions of both events at once: it unadvises each listed cookie,
        /// releases the point if it is a COM object, and clears both fields so that a later add
        /// starts over. A call made before any add, or a second call, finds the point null and does
        /// nothing.
        /// </summary>
        private void ReleaseSinks()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    if (m_aEventSinkHelpers != null)
                    {
                        foreach (TeeChart.ITeePreviewPanelEvents_SinkHelper _SinkHelper in m_aEventSinkHelpers)
                        {
                            // If an Unadvise throws, the loop stops, the finally block releases
                            // the lock, the later sinks stay advised and both fields keep their
                            // values.
                            m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                        }
                    }
                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
        } // end of ReleaseSinks
        
        #region IDisposable Members
        /// <summary>
        /// Runs the cleanup logic directly and then suppresses the finalizer run by the garbage
        /// collector.
        /// </summary>
        public void Dispose()
        {
            // The provider stays usable after this call: a new add finds the point null and runs
            // Init again.
            this.ReleaseSinks();
            System.GC.SuppressFinalize(this);
        } // end of Dispose
        #endregion
        
    } // end of class ITeePreviewPanelEvents_EventProvider
    
    /// <summary>
    /// Sink for the grid's single click event. It is built like the preview-panel sink: one helper
    /// per subscription, one delegate, and calls with no delegate are ignored.
    /// </summary>
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public sealed class IChartGridEvents_SinkHelper : TeeChart.IChartGridEvents
    {
        #region IChartGridEvents Members
        /// <summary>
        /// Advise cookie, passed back to Unadvise by the grid provider. It stays zero until stored.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// The only delegate this helper can hold. add_OnClick stores its value here as is, even
        /// when that value is null.
        /// </summary>
        public TeeChart.IChartGridEvents_OnClickEventHandler m_OnClickDelegate;
        
        /// <summary>
        /// Called by the component for each click and forwarded with no arguments.
        /// </summary>
        public void OnClick()
        {
            if (m_OnClickDelegate != null)
            {
                m_OnClickDelegate();
                return ;
            } // end of if (m_OnClickDelegate != null)
            
        } // end of OnClick
        
        #endregion
        
        /// <summary>
        /// Created only by the grid provider, with no cookie and no delegate until it has been
        /// advised.
        /// </summary>
        internal IChartGridEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_OnClickDelegate = null;
            return ;
        } // end of IChartGridEvents_SinkHelper
    } // end of class IChartGridEvents_SinkHelper
    internal sealed partial class IChartGridEvents_EventProvider : TeeChart.IChartGridEvents_Event, System.IDisposable
    {
        /// <summary>
        /// Grid source object cast once in the constructor; it is used only by Init.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Click helpers in the order they were added. Null until the first add and after the last
        /// remove or ReleaseSinks.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// Same lookup as the preview-panel provider, using the 16-byte id of the grid event
        /// interface.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pConnectionPoint;
            System.Guid _uuid;
            byte[] _b;
            pConnectionPoint = null;
            _b = new byte[16];
            _b[0] = ((System.Byte)(100));
            _b[1] = ((System.Byte)(213));
            _b[2] = ((System.Byte)(190));
            _b[3] = ((System.Byte)(27));
            _b[4] = ((System.Byte)(207));
            _b[5] = ((System.Byte)(198));
            _b[6] = ((System.Byte)(169));
            _b[7] = ((System.Byte)(64));
            _b[8] = ((System.Byte)(134));
            _b[9] = ((System.Byte)(234));
            _b[10] = ((System.Byte)(205));
            _b[11] = ((System.Byte)(153));
            _b[12] = ((System.Byte)(111));
            _b[13] = ((System.Byte)(232));
            _b[14] = ((System.Byte)(94));
            _b[15] = ((System.Byte)(1));
            _uuid = new System.Guid(_b);
            // If the point is missing this throws and m_ConnectionPoint stays null, so the next
            // add_OnClick tries again.
            m_ConnectionPointContainer.FindConnectionPoint(ref _uuid, out pConnectionPoint);
            m_ConnectionPoint = pConnectionPoint;
            m_aEventSinkHelpers = new System.Collections.ArrayList ();
            return ;
        } // end of Init
        
        /// <summary>
        /// Each call creates and advises its own helper. A null value creates a sink that ignores
        /// clicks and that no remove call matches, so only ReleaseSinks detaches it.
        /// </summary>
        public void add_OnClick(TeeChart.IChartGridEvents_OnClickEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                } // end of if (m_ConnectionPoint == null)
                TeeChart.IChartGridEvents_SinkHelper _SinkHelper;
                _SinkHelper = new TeeChart.IChartGridEvents_SinkHelper ();
                int _dwCookie;
                // Advise comes first; if it throws, no helper is listed and the lock is still
                // released by the finally block.
                m_ConnectionPoint.Advise(_SinkHelper, out _dwCookie);
                _SinkHelper.m_dwCookie = _dwCookie;
                _SinkHelper.m_OnClickDelegate = value;
                m_aEventSinkHelpers.Add(_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of add_OnClick
        
        /// <summary>
        /// With only one event, the count before removal is the number of click subscriptions.
        /// Example: after two adds of the same delegate the count is 2, so the first remove drops
        /// index 0 and keeps the point; the second remove sees a count of 1 and releases it.
        /// </summary>
        public void remove_OnClick(TeeChart.IChartGridEvents_OnClickEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    int _nIndex;
                    int _aEventSinkHelpersCnt;
                    TeeChart.IChartGridEvents_SinkHelper _SinkHelper;
                    _aEventSinkHelpersCnt = m_aEventSinkHelpers.Count;
                    _nIndex = 0;
                    if (0 < _aEventSinkHelpersCnt)
                    {
                        do
                        {
                            _SinkHelper = ((TeeChart.IChartGridEvents_SinkHelper)(m_aEventSinkHelpers[_nIndex]));
                            // The null check skips helpers that were added with a null delegate
                            // before Equals is called on the field.
                            if (_SinkHelper.m_OnClickDelegate != null && _SinkHelper.m_OnClickDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(_nIndex);
                                m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                                // Here, as in the other providers, a count of 1 taken before
                                // RemoveAt means the list is now empty.
                                if (_aEventSinkHelpersCnt == 1)
                                {
                                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                } // end of if (_aEventSinkHelpersCnt == 1)
                                // Ends the search at the first match, so any duplicate delegates
                                // later in the list remain advised.
                                break;
                            } // end of if (_SinkHelper.m_OnClickDelegate != null && _SinkHelper.m_OnClickDelegate.Equals(value))
                            _nIndex = (_nIndex + 1);
                        }
                        while (!(_nIndex >= _aEventSinkHelpersCnt));
                    } // end of if (0 < _aEventSinkHelpersCnt)
                } // end of if (m_aEventSinkHelpers != null)
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of remove_OnClick
        
        /// <summary>
        /// Null whenever no click subscription exists; add_OnClick tests it to decide whether to
        /// run Init.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// The constructor does no COM work beyond the cast; the connection point is looked up on
        /// the first add_OnClick.
        /// </summary>
        public IChartGridEvents_EventProvider(object objIChartGridEvents)
        {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)objIChartGridEvents;
        } // end of IChartGridEvents_EventProvider
        
        /// <summary>
        /// Unadvises each listed click sink, releases the point when it is a COM object, and nulls
        /// both fields. It does nothing when the point is already null.
        /// </summary>
        private void ReleaseSinks()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    if (m_aEventSinkHelpers != null)
                    {
                        foreach (TeeChart.IChartGridEvents_SinkHelper _SinkHelper in m_aEventSinkHelpers)
                        {
                            m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                        }
                    }
                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
        } // end of ReleaseSinks
        
        #region IDisposable Members
        /// <summary>
        /// Detaches all remaining click sinks. Adding again afterwards starts a new connection
        /// through Init.
        /// </summary>
        public void Dispose()
        {
            this.ReleaseSinks();
            System.GC.SuppressFinalize(this);
        } // end of Dispose
        #endregion
        
    } // end of class IChartGridEvents_EventProvider
    
    /// <summary>
    /// Sink for the list box's two events. A helper created by add_OnDblClickSeries fills only the
    /// double-click field, and one created by add_OnClick fills only the click field; the other
    /// method does nothing.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    public sealed class ITeeListBoxEvents_SinkHelper : TeeChart.ITeeListBoxEvents
    {
        #region ITeeListBoxEvents Members
        /// <summary>
        /// Cookie from Advise, used by the list-box provider to detach this helper alone.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// Set by add_OnDblClickSeries and compared with Equals by remove_OnDblClickSeries.
        /// </summary>
        public TeeChart.ITeeListBoxEvents_OnDblClickSeriesEventHandler m_OnDblClickSeriesDelegate;
        
        /// <summary>
        /// Forwards the integer argument unchanged. It is ignored in a helper created for the click
        /// event.
        /// </summary>
        public void OnDblClickSeries(int a)
        {
            if (m_OnDblClickSeriesDelegate != null)
            {
                m_OnDblClickSeriesDelegate(a);
                return ;
            } // end of if (m_OnDblClickSeriesDelegate != null)
            
        } // end of OnDblClickSeries
        
        /// <summary>
        /// Click delegate of the list box. Its type is separate from the grid's click handler,
        /// although the method names match.
        /// </summary>
        public TeeChart.ITeeListBoxEvents_OnClickEventHandler m_OnClickDelegate;
        
        /// <summary>
        /// Forwards a click with no arguments. It is ignored in a helper created for double-clicks.
        /// </summary>
        public void OnClick()
        {
            if (m_OnClickDelegate != null)
            {
                m_OnClickDelegate();
                return ;
            } // end of if (m_OnClickDelegate != null)
            
        } // end of OnClick
        
        #endregion
        
        /// <summary>
        /// Starts with no cookie and both delegates null. The provider sets the cookie and exactly
        /// one delegate.
        /// </summary>
        internal ITeeListBoxEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_OnDblClickSeriesDelegate = null;
            m_OnClickDelegate = null;
            return ;
        } // end of ITeeListBoxEvents_SinkHelper
    } // end of class ITeeListBoxEvents_SinkHelper
    internal sealed partial class ITeeListBoxEvents_EventProvider : TeeChart.ITeeListBoxEvents_Event, System.IDisposable
    {
        /// <summary>
        /// List-box source object, cast once; every Init reads it again.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Helpers for both list-box events in one list, which the remove methods search from index
        /// 0.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// Looks up the point for the list-box event interface from its own 16-byte id and starts
        /// an empty list.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pConnectionPoint;
            System.Guid _uuid;
            byte[] _b;
            pConnectionPoint = null;
            _b = new byte[16];
            _b[0] = ((System.Byte)(86));
            _b[1] = ((System.Byte)(36));
            _b[2] = ((System.Byte)(35));
            _b[3] = ((System.Byte)(86));
            _b[4] = ((System.Byte)(155));
            _b[5] = ((System.Byte)(22));
            _b[6] = ((System.Byte)(112));
            _b[7] = ((System.Byte)(75));
            _b[8] = ((System.Byte)(142));
            _b[9] = ((System.Byte)(177));
            _b[10] = ((System.Byte)(220));
            _b[11] = ((System.Byte)(23));
            _b[12] = ((System.Byte)(48));
            _b[13] = ((System.Byte)(214));
            _b[14] = ((System.Byte)(102));
            _b[15] = ((System.Byte)(206));
            _uuid = new System.Guid(_b);
            // A failing lookup throws before either field is set, so the calling add leaves no
            // trace and can be repeated.
            m_ConnectionPointContainer.FindConnectionPoint(ref _uuid, out pConnectionPoint);
            m_ConnectionPoint = pConnectionPoint;
            m_aEventSinkHelpers = new System.Collections.ArrayList ();
            return ;
        } // end of Init
        
        /// <summary>
        /// Creates and advises one helper for a double-click handler. Adding the same delegate
        /// twice makes two callbacks per double-click.
        /// </summary>
        public void add_OnDblClickSeries(TeeChart.ITeeListBoxEvents_OnDblClickSeriesEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                } // end of if (m_ConnectionPoint == null)
                TeeChart.ITeeListBoxEvents_SinkHelper _SinkHelper;
                _SinkHelper = new TeeChart.ITeeListBoxEvents_SinkHelper ();
                int _dwCookie;
                // Whichever list-box event a helper serves, it is advised on the single shared
                // point.
                m_ConnectionPoint.Advise(_SinkHelper, out _dwCookie);
                _SinkHelper.m_dwCookie = _dwCookie;
                _SinkHelper.m_OnDblClickSeriesDelegate = value;
                m_aEventSinkHelpers.Add(_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of add_OnDblClickSeries
        
        /// <summary>
        /// Removes the first double-click sink whose delegate equals value. Click sinks have a null
        /// double-click field and are passed over.
        /// </summary>
        public void remove_OnDblClickSeries(TeeChart.ITeeListBoxEvents_OnDblClickSeriesEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    int _nIndex;
                    int _aEventSinkHelpersCnt;
                    TeeChart.ITeeListBoxEvents_SinkHelper _SinkHelper;
                    _aEventSinkHelpersCnt = m_aEventSinkHelpers.Count;
                    _nIndex = 0;
                    if (0 < _aEventSinkHelpersCnt)
                    {
                        do
                        {
                            _SinkHelper = ((TeeChart.ITeeListBoxEvents_SinkHelper)(m_aEventSinkHelpers[_nIndex]));
                            // Matching uses delegate Equals, so a new delegate built from the same
                            // target and method matches the stored one.
                            if (_SinkHelper.m_OnDblClickSeriesDelegate != null && _SinkHelper.m_OnDblClickSeriesDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(_nIndex);
                                m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                                // Example: two double-click sinks and one click sink give a count
                                // of 3, so removing one double-click sink keeps the point. The
                                // point is released only when a removal starts from a count of 1.
                                if (_aEventSinkHelpersCnt == 1)
                                {
                                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                } // end of if (_aEventSinkHelpersCnt == 1)
                                break;
                            } // end of if (_SinkHelper.m_OnDblClickSeriesDelegate != null && _SinkHelper.m_OnDblClickSeriesDelegate.Equals(value))
                            _nIndex = (_nIndex + 1);
                        }
                        while (!(_nIndex >= _aEventSinkHelpersCnt));
                    } // end of if (0 < _aEventSinkHelpersCnt)
                } // end of if (m_aEventSinkHelpers != null)
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of remove_OnDblClickSeries
        
        /// <summary>
        /// Same as add_OnDblClickSeries but fills m_OnClickDelegate. Both events share the lazy
        /// point set up by Init.
        /// </summary>
        public void add_OnClick(TeeChart.ITeeListBoxEvents_OnClickEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                } // end of if (m_ConnectionPoint == null)
                TeeChart.ITeeListBoxEvents_SinkHelper _SinkHelper;
                _SinkHelper = new TeeChart.ITeeListBoxEvents_SinkHelper ();
                int _dwCookie;
                m_ConnectionPoint.Advise(_SinkHelper, out _dwCookie);
                _SinkHelper.m_dwCookie = _dwCookie;
                _SinkHelper.m_OnClickDelegate = value;
                m_aEventSinkHelpers.Add(_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of add_OnClick
        
        /// <summary>
        /// Removes the first click sink whose delegate equals value. Only a removal that empties
        /// the list releases the point.
        /// </summary>
        public void remove_OnClick(TeeChart.ITeeListBoxEvents_OnClickEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    int _nIndex;
                    int _aEventSinkHelpersCnt;
                    TeeChart.ITeeListBoxEvents_SinkHelper _SinkHelper;
                    _aEventSinkHelpersCnt = m_aEventSinkHelpers.Count;
                    _nIndex = 0;
                    if (0 < _aEventSinkHelpersCnt)
                    {
                        do
                        {
                            _SinkHelper = ((TeeChart.ITeeListBoxEvents_SinkHelper)(m_aEventSinkHelpers[_nIndex]));
                            // Double-click sinks have a null click field, so they fail the null
                            // test before Equals is reached.
                            if (_SinkHelper.m_OnClickDelegate != null && _SinkHelper.m_OnClickDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(_nIndex);
                                m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                                if (_aEventSinkHelpersCnt == 1)
                                {
                                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                } // end of if (_aEventSinkHelpersCnt == 1)
                                break;
                            } // end of if (_SinkHelper.m_OnClickDelegate != null && _SinkHelper.m_OnClickDelegate.Equals(value))
                            _nIndex = (_nIndex + 1);
                        }
                        while (!(_nIndex >= _aEventSinkHelpersCnt));
                    } // end of if (0 < _aEventSinkHelpersCnt)
                } // end of if (m_aEventSinkHelpers != null)
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of remove_OnClick
        
        /// <summary>
        /// Null until the first list-box subscription and after the point is released. Both add
        /// methods test it.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// Stores the source object as a container; the connection point is not looked up yet.
        /// </summary>
        public ITeeListBoxEvents_EventProvider(object objITeeListBoxEvents)
        {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)objITeeListBoxEvents;
        } // end of ITeeListBoxEvents_EventProvider
        
        /// <summary>
        /// Unadvises each sink of either list-box event, releases the point, and clears both fields
        /// under the lock. It does nothing when no point is held.
        /// </summary>
        private void ReleaseSinks()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    if (m_aEventSinkHelpers != null)
                    {
                        foreach (TeeChart.ITeeListBoxEvents_SinkHelper _SinkHelper in m_aEventSinkHelpers)
                        {
                            m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                        }
                    }
                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
        } // end of ReleaseSinks
        
        #region IDisposable Members
        /// <summary>
        /// Detaches all list-box subscriptions. The provider can still accept new handlers
        /// afterwards.
        /// </summary>
        public void Dispose()
        {
            this.ReleaseSinks();
            System.GC.SuppressFinalize(this);
        } // end of Dispose
        #endregion
        
    } // end of class ITeeListBoxEvents_EventProvider
    
    /// <summary>
    /// Sink for the commander's single edited-chart notification: one helper per subscription, with
    /// no-delegate calls ignored.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    public sealed class ITeeCommanderEvents_SinkHelper : TeeChart.ITeeCommanderEvents
    {
        #region ITeeCommanderEvents Members
        /// <summary>
        /// Advise cookie, kept so that remove_OnEditedChart and ReleaseSinks can detach this sink.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// The only delegate of this helper. It is set after Advise and matched with Equals on
        /// removal.
        /// </summary>
        public TeeChart.ITeeCommanderEvents_OnEditedChartEventHandler m_OnEditedChartDelegate;
        
        /// <summary>
        /// Called by the component; it forwards with no arguments, or does nothing if no delegate
        /// is set yet.
        /// </summary>
        public void OnEditedChart()
        {
            if (m_OnEditedChartDelegate != null)
            {
                m_OnEditedChartDelegate();
                return ;
            } // end of if (m_OnEditedChartDelegate != null)
            
        } // end of OnEditedChart
        
        #endregion
        
        /// <summary>
        /// Helpers start empty; the commander provider fills the cookie and the delegate.
        /// </summary>
        internal ITeeCommanderEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_OnEditedChartDelegate = null;
            return ;
        } // end of ITeeCommanderEvents_SinkHelper
    } // end of class ITeeCommanderEvents_SinkHelper
    internal sealed partial class ITeeCommanderEvents_EventProvider : TeeChart.ITeeCommanderEvents_Event, System.IDisposable
    {
        /// <summary>
        /// Commander source object, cast once by the constructor and read by Init.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Edited-chart helpers in the order they were added; null while no subscription exists.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// Same lookup pattern as the other providers, using this interface's own 16-byte id.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pConnectionPoint;
            System.Guid _uuid;
            byte[] _b;
            pConnectionPoint = null;
            _b = new byte[16];
            _b[0] = ((System.Byte)(88));
            _b[1] = ((System.Byte)(121));
            _b[2] = ((System.Byte)(100));
            _b[3] = ((System.Byte)(168));
            _b[4] = ((System.Byte)(122));
            _b[5] = ((System.Byte)(147));
            _b[6] = ((System.Byte)(235));
            _b[7] = ((System.Byte)(64));
            _b[8] = ((System.Byte)(138));
            _b[9] = ((System.Byte)(155));
            _b[10] = ((System.Byte)(16));
            _b[11] = ((System.Byte)(160));
            _b[12] = ((System.Byte)(165));
            _b[13] = ((System.Byte)(57));
            _b[14] = ((System.Byte)(196));
            _b[15] = ((System.Byte)(132));
            _uuid = new System.Guid(_b);
            // If this throws, m_ConnectionPoint stays null and the next add_OnEditedChart runs
            // Init again.
            m_ConnectionPointContainer.FindConnectionPoint(ref _uuid, out pConnectionPoint);
            m_ConnectionPoint = pConnectionPoint;
            m_aEventSinkHelpers = new System.Collections.ArrayList ();
            return ;
        } // end of Init
        
        /// <summary>
        /// Adds one sink per call; duplicates each get their own cookie and callback.
        /// </summary>
        public void add_OnEditedChart(TeeChart.ITeeCommanderEvents_OnEditedChartEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                } // end of if (m_ConnectionPoint == null)
                TeeChart.ITeeCommanderEvents_SinkHelper _SinkHelper;
                _SinkHelper = new TeeChart.ITeeCommanderEvents_SinkHelper ();
                int _dwCookie;
                // The cookie goes to the helper only after Advise returns, and then the helper is
                // listed.
                m_ConnectionPoint.Advise(_SinkHelper, out _dwCookie);
                _SinkHelper.m_dwCookie = _dwCookie;
                _SinkHelper.m_OnEditedChartDelegate = value;
                m_aEventSinkHelpers.Add(_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of add_OnEditedChart
        
        /// <summary>
        /// Removes the first matching sink and releases the point when that sink was the last one.
        /// </summary>
        public void remove_OnEditedChart(TeeChart.ITeeCommanderEvents_OnEditedChartEventHandler value)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_aEventSinkHelpers != null)
                {
                    int _nIndex;
                    int _aEventSinkHelpersCnt;
                    TeeChart.ITeeCommanderEvents_SinkHelper _SinkHelper;
                    _aEventSinkHelpersCnt = m_aEventSinkHelpers.Count;
                    _nIndex = 0;
                    if (0 < _aEventSinkHelpersCnt)
                    {
                        do
                        {
                            _SinkHelper = ((TeeChart.ITeeCommanderEvents_SinkHelper)(m_aEventSinkHelpers[_nIndex]));
                            // Equals compares the stored delegate with value, so the same delegate
                            // instance matches here.
                            if (_SinkHelper.m_OnEditedChartDelegate != null && _SinkHelper.m_OnEditedChartDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(_nIndex);
                                m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                                // Example: with a single subscription the count is 1, so this
                                // remove drops it, unadvises it and clears both fields.
                                if (_aEventSinkHelpersCnt == 1)
                                {
                                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                } // end of if (_aEventSinkHelpersCnt == 1)
                                break;
                            } // end of if (_SinkHelper.m_OnEditedChartDelegate != null && _SinkHelper.m_OnEditedChartDelegate.Equals(value))
                            _nIndex = (_nIndex + 1);
                        }
                        while (!(_nIndex >= _aEventSinkHelpersCnt));
                    } // end of if (0 < _aEventSinkHelpersCnt)
                } // end of if (m_aEventSinkHelpers != null)
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
            
        } // end of remove_OnEditedChart
        
        /// <summary>
        /// Null until Init runs and again after the last sink is removed or ReleaseSinks runs.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// Casts the source object and does nothing else; subscriptions start with the first add.
        /// </summary>
        public ITeeCommanderEvents_EventProvider(object objITeeCommanderEvents)
        {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)objITeeCommanderEvents;
        } // end of ITeeCommanderEvents_EventProvider
        
        /// <summary>
        /// Unadvises all commander sinks and releases the point under the same lock the add and
        /// remove methods use.
        /// </summary>
        private void ReleaseSinks()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    if (m_aEventSinkHelpers != null)
                    {
                        foreach (TeeChart.ITeeCommanderEvents_SinkHelper _SinkHelper in m_aEventSinkHelpers)
                        {
                            m_ConnectionPoint.Unadvise(_SinkHelper.m_dwCookie);
                        }
                    }
                    if (System.Runtime.InteropServices.Marshal.IsComObject(m_ConnectionPoint))
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            } // end of try-finally
        } // end of ReleaseSinks
        
        #region IDisposable Members
        /// <summary>
        /// Releases all commander subscriptions. A later add still works because it re-runs Init.
        /// </summary>
        public void Dispose()
        {
            this.ReleaseSinks();
            System.GC.SuppressFinalize(this);
        } // end of Dispose
        #endregion
        
    } // end of class ITeeCommanderEvents_EventProvider
    
    /// <summary>
    /// Runtime-callable class for a COM control. ComImport with this Guid makes the runtime create
    /// the COM object with that class id when new is used. The extern members have no body because
    /// the runtime dispatches each call to the COM object through the implemented interface.
    /// </summary>
    [System.Runtime.InteropServices.Guid("71C2A11A-525F-471E-A654-3C81E5F72DA2")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate | System.Runtime.InteropServices.TypeLibTypeFlags.FControl)]
    [System.Runtime.InteropServices.ComImport]
    public class ChartEditorPanelClass : TeeChart.IChartEditorPanel, TeeChart.ChartEditorPanel
    {
        #region IChartEditorPanel Members
        /// <summary>
        /// The dispatch id recorded for this member in the type library. Keep it unchanged so that
        /// late-bound calls reach the same member.
        /// </summary>
        [System.Runtime.InteropServices.DispId(-552)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void AboutBox( );
        
        /// <summary>
        /// Like AboutBox, the body is supplied by the runtime and the call is forwarded to the COM
        /// object.
        /// </summary>
        [System.Runtime.InteropServices.DispId(3)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void SelectUnderMouse( );
        
        #endregion
    } // end of class ChartEditorPanelClass
    
    /// <summary>
    /// COM grid control whose events come from IChartGridEvents. The ComSourceInterfaces string
    /// lists source interface names separated by null characters and ends with two of them.
    /// </summary>
    [System.Runtime.InteropServices.Guid("08A25C17-AC40-45CD-9C20-421A52A29114")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate | System.Runtime.InteropServices.TypeLibTypeFlags.FControl)]
    [System.Runtime.InteropServices.ComImport]
    [System.Runtime.InteropServices.ComSourceInterfaces("TeeChart.IChartGridEvents\0\0")]
    public class ChartGridClass : TeeChart.IChartGrid, TeeChart.ChartGrid, TeeChart.IChartGridEvents_Event
    {
        /// <summary>
        /// Adding and removing handlers goes through the IChartGridEvents_Event contract, the same
        /// contract IChartGridEvents_EventProvider implements.
        /// </summary>
        public virtual extern event TeeChart.IChartGridEvents_OnClickEventHandler OnClick;
        
        #region IChartGrid Members
        /// <summary>
        /// Dispatch id from the type library; the runtime forwards the call to the grid object.
        /// </summary>
        [System.Runtime.InteropServices.DispId(-552)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void AboutBox( );
        
        /// <summary>
        /// No managed body; the call goes straight to the COM grid.
        /// </summary>
        [System.Runtime.InteropServices.DispId(10)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void RecalcDimensions( );
        
        /// <summary>
        /// The COM interface pointer that is returned is marshaled as an IChartGridCols wrapper.
        /// </summary>
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispId(19)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern TeeChart.IChartGridCols Cols( );
        
        /// <summary>
        /// Like Cols, the result is marshaled as an interface, here IChartGridRows.
        /// </summary>
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispId(20)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern TeeChart.IChartGridRows Rows( );
        
        #endregion
    } // end of class ChartGridClass
    
    /// <summary>
    /// Creatable COM control class. Its one method is forwarded by the runtime to the COM object.
    /// </summary>
    [System.Runtime.InteropServices.Guid("739B5D45-353C-4F9C-8A63-2B1BB9CA2D76")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate | System.Runtime.InteropServices.TypeLibTypeFlags.FControl)]
    [System.Runtime.InteropServices.ComImport]
    public class ChartGridNavigatorClass : TeeChart.IChartGridNavigator, TeeChart.ChartGridNavigator
    {
        #region IChartGridNavigator Members
        /// <summary>
        /// The dispatch id must match the type library entry for this method.
        /// </summary>
        [System.Runtime.InteropServices.DispId(3)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void EnableButtons( );
        
        #endregion
    } // end of class ChartGridNavigatorClass
    
    /// <summary>
    /// Creatable COM control class with two runtime-forwarded methods.
    /// </summary>
    [System.Runtime.InteropServices.Guid("46BE2AE5-721A-4778-9D74-A82A39BD10F0")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate | System.Runtime.InteropServices.TypeLibTypeFlags.FControl)]
    [System.Runtime.InteropServices.ComImport]
    public class ChartPageNavigatorClass : TeeChart.IChartPageNavigator, TeeChart.ChartPageNavigator
    {
        #region IChartPageNavigator Members
        /// <summary>
        /// Same dispatch id as the AboutBox members of the other control classes here.
        /// </summary>
        [System.Runtime.InteropServices.DispId(-552)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void AboutBox( );
        
        /// <summary>
        /// Its dispatch id differs from the grid navigator's EnableButtons, so each class keeps its
        /// own id.
        /// </summary>
        [System.Runtime.InteropServices.DispId(2)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void EnableButtons( );
        
        #endregion
    } // end of class ChartPageNavigatorClass
    
    /// <summary>
    /// Creatable COM class without the control flag, unlike the control classes above it.
    /// </summary>
    [System.Runtime.InteropServices.Guid("6A32C047-DC5A-4A2D-B3C2-D3EACEFC3833")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate)]
    [System.Runtime.InteropServices.ComImport]
    public class CrossTabSourceClass : TeeChart.ICrossTabSource, TeeChart.CrossTabSource
    {
        #region ICrossTabSource Members
        /// <summary>
        /// Forwarded to the COM object by the runtime, like every extern member in these classes.
        /// </summary>
        [System.Runtime.InteropServices.DispId(-552)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void AboutBox( );
        
        /// <summary>
        /// Dispatch ids 301 and 302 belong to Open and Close; keep them paired with their methods.
        /// </summary>
        [System.Runtime.InteropServices.DispId(301)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void Open( );
        
        /// <summary>
        /// The body comes from the runtime; the call runs in the COM object.
        /// </summary>
        [System.Runtime.InteropServices.DispId(302)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void Close( );
        
        /// <summary>
        /// Dispatch id 401, taken from the type library like the others.
        /// </summary>
        [System.Runtime.InteropServices.DispId(401)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType = System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        public virtual extern void Load( );
        
        #endregion
    } // end of class CrossTabSourceClass
    
    /// <summary>
    /// Enumeration values travel to and from the component as plain integers, so each number must
    /// stay as the type library defines it. The Guid links the enum to its type library entry.
    /// default(EAnnotationPosition) is ppLeftTop, because that member is 0.
    /// </summary>
    [System.Runtime.InteropServices.Guid("2B702EAD-1892-47F8-9767-142A84778972")]
    public enum EAnnotationPosition
    {
        /// <summary>
        /// Numbered 0 to 3 with no gaps.
        /// </summary>
        ppLeftTop = 0,
        ppLeftBottom = 1,
        ppRightTop = 2,
        ppRightBottom = 3,
    } // end of EAnnotationPosition
    
    /// <summary>
    /// ahNone is 0, so it is the default value of the enum.
    /// </summary>
    [System.Runtime.InteropServices.Guid("B05700BC-278F-4484-B41B-8C956B513014")]
    public enum EArrowHeadStyle
    {
        ahNone = 0,
        ahLine = 1,
        ahSolid = 2,
    } // end of EArrowHeadStyle
    
    /// <summary>
    /// Three positions numbered 0 to 2.
    /// </summary>
    [System.Runtime.InteropServices.Guid("F896B373-D6A4-4382-A47B-712439C4A457")]
    public enum EAxisArrowToolPosition
    {
        aaStart = 0,
        aaEnd = 1,
        aaBoth = 2,
    } // end of EAxisArrowToolPosition
    
    /// <summary>
    /// Two values; alDefault is 0 and so is the default.
    /// </summary>
    [System.Runtime.InteropServices.Guid("A2E195BF-3DAC-4EBA-B3C2-76CE7525D0F6")]
    public enum EAxisLabelAlign
    {
        alDefault = 0,
        alOpposite = 1,
    } // end of EAxisLabelAlign
    
    /// <summary>
    /// Five label styles numbered 0 to 4; talAuto is the default.
    /// </summary>
    [System.Runtime.InteropServices.Guid("90BBF568-936E-4680-A608-1F0F0B37402D")]
    public enum EAxisLabelStyle
    {
        talAuto = 0,
        talNone = 1,
        talValue = 2,
        talMark = 3,
        talText = 4,
    } // end of EAxisLabelStyle
    
    /// <summary>
    /// Six axis values; atCustom is last, at 5.
    /// </summary>
    [System.Runtime.InteropServices.Guid("D5E79E40-CE54-4F3B-AC32-AED233260CD0")]
    public enum EAxisType
    {
        atLeft = 0,
        atTop = 1,
        atRight = 2,
        atBottom = 3,
        atDepth = 4,
        atCustom = 5,
    } // end of EAxisType
    
    /// <summary>
    /// pbmStretch is 0 and is the default value.
    /// </summary>
    [System.Runtime.InteropServices.Guid("2B375838-8724-4C30-A078-9A3556DF2ED7")]
    public enum EBackImageMode
    {
        pbmStretch = 0,
        pbmTile = 1,
        pbmCenter = 2,
    } // end of EBackImageMode
    
    /// <summary>
    /// Nine styles numbered 0 to 8 in declaration order; bsRectangle is the default.
    /// </summary>
    [System.Runtime.InteropServices.Guid("5390CD36-6DD9-4828-BD7D-8E1C476977D7")]
    public enum EBarStyle
    {
        bsRectangle = 0,
        bsPyramid = 1,
        bsInvPyramid = 2,
        bsCilinder = 3,
        bsEllipse = 4,
        bsArrow = 5,
        bsRectGradient = 6,
        bsCone = 7,
        bsBevel = 8,
    } // end of EBarStyle
    
    /// <summary>
    /// Three values, 0 to 2.
    /// </summary>
    [System.Runtime.InteropServices.Guid("9200991E-C043-486C-880C-111670D5A570")]
    public enum EBezierStyle
    {
        bsWindows = 0,
        bsBezier3 = 1,
        bsBezier4 = 2,
    } // end of EBezierStyle
    
    /// <summary>
    /// The FReadOnly flag on each member is carried into the type library entry.
    /// </summary>
    [System.Runtime.InteropServices.Guid("5345FDA9-AD8E-4A84-9465-015C7A2AB339")]
    public enum EBorderStyle
    {
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        bsNone = 0,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        bsSingle = 1,
    } // end of EBorderStyle
    
    /// <summary>
    /// Twenty styles numbered 0 to 19 with no gaps; bsSolid is the default.
    /// </summary>
    [System.Runtime.InteropServices.Guid("A9E83665-2453-4433-A0DE-A516E8CC7EF7")]
    public enum EBrushStyle
    {
        bsSolid = 0,
        bsClear = 1,
        bsHorizontal = 2,
        bsVertical = 3,
        bsFDiagonal = 4,
        bsBDiagonal = 5,
        bsCross = 6,
        bsDiagCross = 7,
        bsFill80 = 8,
        bsFill60 = 9,
        bsFill40 = 10,
        bsFill20 = 11,
        bsFill10 = 12,
        bsZigZag = 13,
        bsVertSmall = 14,
        bsHorizSmall = 15,
        bsDiagSmall = 16,
        bsBackDiagSmall = 17,
        bsCrossSmall = 18,
        bsBackCrossSmall = 19,
    } // end of EBrushStyle
    
    /// <summary>
    /// Four candle styles numbered 0 to 3.
    /// </summary>
    [System.Runtime.InteropServices.Guid("E70DECBE-3E5A-4BB1-AF92-39C297D6CF48")]
    public enum ECandleStyle
    {
        csCandleStick = 0,
        csCandleBar = 1,
        csOpenClose = 2,
        csLine = 3,
    } // end of ECandleStyle
    
    /// <summary>
    /// The members are declared in descending order, but only the explicit numbers count. cbmNone
    /// is 0, so it is the default value.
    /// </summary>
    [System.Runtime.InteropServices.Guid("2B9E74FA-8828-4682-8242-3F88E3F44EE0")]
    public enum ECanvasBackMode
    {
        cbmOpaque = 2,
        cbmTransparent = 1,
        cbmNone = 0,
    } // end of ECanvasBackMode
    
    /// <summary>
    /// Three alignments, 0 to 2.
    /// </summary>
    [System.Runtime.InteropServices.Guid("AA6A709F-7068-4C0B-AA0F-5B5C35A97C93")]
    public enum ECanvasTextAlign
    {
        ctaLeft = 0,
        ctaCenter = 1,
        ctaRight = 2,
    } // end of ECanvasTextAlign
    
    /// <summary>
    /// Two shape styles; fosRectangle is 0.
    /// </summary>
    [System.Runtime.InteropServices.Guid("14D28D39-46E8-4C85-9764-EF996A71305F")]
    public enum EChartObjectShapeStyle
    {
        fosRectangle = 0,
        fosRoundRectangle = 1,
    } // end of EChartObjectShapeStyle
    
    /// <summary>
    /// Members 0 to 6 carry the FReadOnly flag, and psSmallDots, 7, does not.
    /// </summary>
    [System.Runtime.InteropServices.Guid("EC574B10-0760-4DF0-8E73-D8EA555325BC")]
    public enum EChartPenStyle
    {
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        psSolid = 0,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        psDash = 1,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        psDot = 2,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        psDashDot = 3,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        psDashDotDot = 4,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        psClear = 5,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        psInsideFrame = 6,
        /// <summary>
        /// The only pen style in this enum without the FReadOnly attribute.
        /// </summary>
        psSmallDots = 7,
    } // end of EChartPenStyle
    
    /// <summary>
    /// All four members carry FReadOnly; pmNone is 0 and is the default.
    /// </summary>
    [System.Runtime.InteropServices.Guid("21BB7F82-03A5-46F7-9F16-08377D87B84C")]
    public enum EChartScroll
    {
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        pmNone = 0,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        pmHorizontal = 1,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        pmVertical = 2,
        [System.Runtime.InteropServices.TypeLibVar(System.Runtime.InteropServices.TypeLibVarFlags.FReadOnly)]
        pmBoth = 3,
    } // end of EChartScroll
} // end of namespace TeeChart
