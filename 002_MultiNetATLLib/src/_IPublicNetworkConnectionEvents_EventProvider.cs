/*
 * Connects .NET event handlers to a COM object's connection point for one outgoing event
 * interface. The constructor stores the container, and the first add_ call runs Init, which looks
 * up the connection point and creates the helper list. Each add_ Advises a new sink helper that
 * carries the Advise cookie and exactly one delegate. Each remove_ finds the first helper whose
 * field for that event equals the handler, Unadvises its cookie, and releases the connection point
 * once no helper is left. Every add_ and remove_ locks the provider instance, so the three fields
 * change one call at a time.
 */
namespace MultiNetATLLib
{
    using System;
    using System.Collections;
    using System.ComponentModel.Design;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Runtime.Versioning;
    
    
    /// <summary>
    ///Provides access to events for this connection point.
    ///</summary>
    /// <remarks>
    ///For more about how this class is used, see <see cref="_IPublicNetworkConnectionEvents_Event"/> interface.
    ///</remarks>
    internal sealed partial class _IPublicNetworkConnectionEvents_EventProvider : _IPublicNetworkConnectionEvents_Event, IDisposable
    {
        /// <summary>
        /// Set from the constructor argument and read only by Init, which asks it for the
        /// connection point; nothing in this class releases it.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds one sink helper per subscribed handler, for all event kinds together. It is null
        /// before the first add_ call and again after the last helper is removed; Init recreates
        /// it.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means not connected, and every add_ method tests it to decide whether Init must run
        /// first. It goes back to null when the last helper is removed.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
        /// <summary>
        /// Runs only from add_ methods, inside their lock and while m_ConnectionPoint is null. In
        /// both states that lead here (newly constructed, or emptied by a remove_) the list is
        /// already null, so starting a new list drops no subscriptions.
        /// </summary>
        private void Init()
        {
            IConnectionPoint pCP = null;
            // These 16 bytes form the interface ID passed to FindConnectionPoint; the Guid(byte[])
            // constructor requires an array of exactly 16 bytes.
            Guid tmpGuid = new Guid(new Byte[] { 212, 36, 17, 107, 210, 139, 81, 65, 138, 103, 178, 45, 164, 22, 32, 12 });
            // With the System.Runtime.InteropServices.ComTypes declaration, a failing HRESULT
            // becomes an exception, so m_ConnectionPoint stays null and the next add_ call tries
            // the lookup again.
            m_ConnectionPointContainer.FindConnectionPoint(ref tmpGuid, out pCP);
            m_ConnectionPoint = pCP;
            // Created only after the lookup has returned, so an exception from FindConnectionPoint
            // leaves the list as it was.
            m_aEventSinkHelpers = new ArrayList();
        }
        
        /// <summary>
        /// Subscribes one Online handler. Every call gets its own sink helper and Advise cookie, so
        /// adding the same handler twice makes two helpers that must be removed one at a time.
        /// </summary>
        public void add_Online(_IPublicNetworkConnectionEvents_OnlineEventHandler value)
        {
            lock (this)
            {
                // Lazy setup: the container is not queried until the first handler of any kind is
                // added.
                if (m_ConnectionPoint == null)
                    Init();
                // One helper per handler, so each subscription has its own cookie and can be
                // Unadvised alone.
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // Advise gives the helper to the COM source and returns the cookie. If it throws,
                // the helper is never put in the list, so the list holds only helpers that were
                // advised.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                // Stored so remove_Online can Unadvise exactly this subscription later.
                sinkHelper.m_dwCookie = cookie;
                // Only this delegate field is set, so the helper's other event fields stay null
                // and the other remove_ methods skip it.
                sinkHelper.m_OnlineDelegate = value;
                // Added last, after Advise has succeeded.
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first helper whose Online delegate equals value, comparing by delegate
        /// equality (same target and method). Passing null or a handler that was never added
        /// changes nothing.
        /// </summary>
        public void remove_Online(_IPublicNetworkConnectionEvents_OnlineEventHandler value)
        {
            lock (this)
            {
                // Null list means nothing is subscribed, or the last subscription was removed
                // already, so there is nothing to Unadvise.
                if (m_aEventSinkHelpers != null)
                {
                    // The count is read before any removal. It bounds the scan and tells whether
                    // the matched helper was the only one: with 3 helpers, removing one leaves 2
                    // and the connection point is kept.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            // Every entry is a sink helper, because only the add_ methods fill the
                            // list.
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Helpers made by other add_ methods have a null Online field and fail
                            // the first test without calling Equals.
                            if (sinkHelper.m_OnlineDelegate != null && sinkHelper.m_OnlineDelegate.Equals(value))
                            {
                                // The helper leaves the list before Unadvise is called.
                                m_aEventSinkHelpers.RemoveAt(index);
                                // Ends this subscription at the COM source using the cookie saved
                                // in add_Online.
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // helperCount is the count before removal, so a value above 1
                                // means other helpers remain and still need the shared connection
                                // point.
                                if (1 < helperCount)
                                    break;
                                // Reached only when the list was holding just this one helper, so
                                // no other subscription needs the connection point any more.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Nulling both fields returns the provider to its starting state,
                                // so the next add_ call runs Init and gets a new connection point
                                // and list.
                                m_aEventSinkHelpers = null;
                                // Stops at the first match; one call removes one subscription even
                                // if the same handler was added several times.
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Same subscription steps as add_Online, with the handler stored in the helper's
        /// GroupReceived field.
        /// </summary>
        public void add_GroupReceived(_IPublicNetworkConnectionEvents_GroupReceivedEventHandler value)
        {
            lock (this)
            {
                // Shares the lazy setup with every other add_ method, because all event kinds use
                // one connection point.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // Each GroupReceived handler gets its own Advise call and cookie.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only the GroupReceived field is filled, which is how remove_GroupReceived later
                // recognises this helper.
                sinkHelper.m_GroupReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first GroupReceived subscription equal to value. Helpers for other events
        /// stay, even if they hold the same delegate object in another field.
        /// </summary>
        public void remove_GroupReceived(_IPublicNetworkConnectionEvents_GroupReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Taken before RemoveAt so it still counts the helper being removed.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Helpers with a null GroupReceived field were added for another event
                            // and are skipped.
                            if (sinkHelper.m_GroupReceivedDelegate != null && sinkHelper.m_GroupReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Example: a GroupReceived and an Online helper give helperCount
                                // 2, so removing the GroupReceived one keeps the connection point
                                // for Online.
                                if (1 < helperCount)
                                    break;
                                // Runs only when the removed helper was the last one.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an AuthorizationRequestReceived handler, with its own helper and cookie.
        /// </summary>
        public void add_AuthorizationRequestReceived(_IPublicNetworkConnectionEvents_AuthorizationRequestReceivedEventHandler value)
        {
            lock (this)
            {
                // Init runs only while the connection point is null, so later adds of any kind
                // reuse it.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // If Advise throws, the new helper is dropped and the list is left unchanged.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Setting only this field keeps the helper invisible to every other remove_
                // method.
                sinkHelper.m_AuthorizationRequestReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Unsubscribes the first helper whose AuthorizationRequestReceived delegate equals value;
        /// a handler that was never added is ignored.
        /// </summary>
        public void remove_AuthorizationRequestReceived(_IPublicNetworkConnectionEvents_AuthorizationRequestReceivedEventHandler value)
        {
            lock (this)
            {
                // A null list also covers a remove_ call made before any add_.
                if (m_aEventSinkHelpers != null)
                {
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // The null test comes first, so Equals runs only on helpers made by
                            // add_AuthorizationRequestReceived.
                            if (sinkHelper.m_AuthorizationRequestReceivedDelegate != null && sinkHelper.m_AuthorizationRequestReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // More than one helper before removal means at least one is left,
                                // so the connection point stays.
                                if (1 < helperCount)
                                    break;
                                // Last helper gone: release the connection point so the next add_
                                // call has to run Init again.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a LostConnection handler by the same Advise-per-handler steps.
        /// </summary>
        public void add_LostConnection(_IPublicNetworkConnectionEvents_LostConnectionEventHandler value)
        {
            lock (this)
            {
                // Lazy lookup shared with all other add_ methods.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // The cookie from Advise identifies this subscription at the source.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // The helper keeps the handler only in its LostConnection field.
                sinkHelper.m_LostConnectionDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes one LostConnection subscription matching value, scanning from the front of the
        /// list.
        /// </summary>
        public void remove_LostConnection(_IPublicNetworkConnectionEvents_LostConnectionEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Count before removal decides whether the connection point is released.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Only helpers built by add_LostConnection have a non-null field here.
                            if (sinkHelper.m_LostConnectionDelegate != null && sinkHelper.m_LostConnectionDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                // The cookie saved in add_LostConnection targets exactly this
                                // subscription.
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                if (1 < helperCount)
                                    break;
                                // Reached only when this was the provider's last subscription of
                                // any kind.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an IMChatReceived handler; each call adds one helper and one cookie.
        /// </summary>
        public void add_IMChatReceived(_IPublicNetworkConnectionEvents_IMChatReceivedEventHandler value)
        {
            lock (this)
            {
                // Init runs here only if no add_ has connected yet, or if a remove_ call released
                // the connection point.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // The COM source now holds the helper until Unadvise is called with this cookie.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Stored in the IMChatReceived field only.
                sinkHelper.m_IMChatReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first helper whose IMChatReceived delegate equals value.
        /// </summary>
        public void remove_IMChatReceived(_IPublicNetworkConnectionEvents_IMChatReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Snapshot used both as the loop bound and as the check for whether this was
                    // the last helper.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Null field means the helper belongs to another event kind.
                            if (sinkHelper.m_IMChatReceivedDelegate != null && sinkHelper.m_IMChatReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Example: with only this helper in the list, helperCount is 1, so
                                // the code goes on to release the connection point.
                                if (1 < helperCount)
                                    break;
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Null list makes later remove_ calls return at once until an add_
                                // runs Init again.
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an IMUserReceived handler with its own helper and cookie.
        /// </summary>
        public void add_IMUserReceived(_IPublicNetworkConnectionEvents_IMUserReceivedEventHandler value)
        {
            lock (this)
            {
                // Connects on demand, like every add_ method.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // One Advise per handler, so two adds of the same handler give two independent
                // cookies.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only the IMUserReceived field is set.
                sinkHelper.m_IMUserReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Unsubscribes the first IMUserReceived helper equal to value; the rest of the list is not
        /// searched after a match.
        /// </summary>
        public void remove_IMUserReceived(_IPublicNetworkConnectionEvents_IMUserReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Count before removal, used for the last-helper check further down.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Skips helpers added for other events, whose IMUserReceived field is
                            // null.
                            if (sinkHelper.m_IMUserReceivedDelegate != null && sinkHelper.m_IMUserReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Other helpers remain, so the shared connection point is kept.
                                if (1 < helperCount)
                                    break;
                                // No subscriptions are left, so the connection point is released
                                // and cleared.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a StatusChanged handler with the same steps as add_Online.
        /// </summary>
        public void add_StatusChanged(_IPublicNetworkConnectionEvents_StatusChangedEventHandler value)
        {
            lock (this)
            {
                // Lazy Init, shared with every other event kind.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // A helper whose Advise call throws is never added to the list.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // The handler is stored only in the StatusChanged field.
                sinkHelper.m_StatusChangedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first StatusChanged subscription equal to value.
        /// </summary>
        public void remove_StatusChanged(_IPublicNetworkConnectionEvents_StatusChangedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Read before RemoveAt, so it includes the helper being removed.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Only helpers made by add_StatusChanged can match here.
                            if (sinkHelper.m_StatusChangedDelegate != null && sinkHelper.m_StatusChangedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Break with the connection point still held while other helpers
                                // use it.
                                if (1 < helperCount)
                                    break;
                                // Final helper removed: release the connection point and reset to
                                // the starting state.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a UserJoinedChatReceived handler with its own helper and cookie.
        /// </summary>
        public void add_UserJoinedChatReceived(_IPublicNetworkConnectionEvents_UserJoinedChatReceivedEventHandler value)
        {
            lock (this)
            {
                // Connects on first use, or again after the last removal.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // The cookie identifies this subscription when it is Unadvised later.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only the UserJoinedChatReceived field is set on this helper.
                sinkHelper.m_UserJoinedChatReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first UserJoinedChatReceived helper whose delegate equals value.
        /// </summary>
        public void remove_UserJoinedChatReceived(_IPublicNetworkConnectionEvents_UserJoinedChatReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Pre-removal count, used to tell whether this was the last helper.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Helpers for other events have a null field and are passed over.
                            if (sinkHelper.m_UserJoinedChatReceivedDelegate != null && sinkHelper.m_UserJoinedChatReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Example: 4 helpers before removal gives helperCount 4, so the
                                // code breaks here and 3 subscriptions stay advised.
                                if (1 < helperCount)
                                    break;
                                // Only a list that held just this helper reaches the release.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a UserLeftChatReceived handler by the common Advise-per-handler steps.
        /// </summary>
        public void add_UserLeftChatReceived(_IPublicNetworkConnectionEvents_UserLeftChatReceivedEventHandler value)
        {
            lock (this)
            {
                // Init runs only while the connection point is null.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // Advise must succeed before the helper is recorded.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // The handler goes only in the UserLeftChatReceived field.
                sinkHelper.m_UserLeftChatReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes one UserLeftChatReceived subscription equal to value; a handler added twice
        /// needs two calls.
        /// </summary>
        public void remove_UserLeftChatReceived(_IPublicNetworkConnectionEvents_UserLeftChatReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Count before removal drives both the scan and the release check.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Only helpers made by add_UserLeftChatReceived have a non-null field
                            // here.
                            if (sinkHelper.m_UserLeftChatReceivedDelegate != null && sinkHelper.m_UserLeftChatReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Other helpers remain, so the connection point is kept.
                                if (1 < helperCount)
                                    break;
                                // Last helper: release the connection point and null the fields so
                                // the next add_ reconnects.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a ContactReceived handler with its own helper and cookie.
        /// </summary>
        public void add_ContactReceived(_IPublicNetworkConnectionEvents_ContactReceivedEventHandler value)
        {
            lock (this)
            {
                // Lazy connection shared by all event kinds.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // Each ContactReceived handler is advised separately.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only the ContactReceived field is filled.
                sinkHelper.m_ContactReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first ContactReceived helper matching value; null or unknown handlers leave
        /// the list unchanged.
        /// </summary>
        public void remove_ContactReceived(_IPublicNetworkConnectionEvents_ContactReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Snapshot taken before RemoveAt.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Null here marks a helper added for another event.
                            if (sinkHelper.m_ContactReceivedDelegate != null && sinkHelper.m_ContactReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // More helpers remain, so the connection point is kept open.
                                if (1 < helperCount)
                                    break;
                                // Releases the connection point once the only remaining helper is
                                // gone.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an IMUserTypingReceived handler by the common steps.
        /// </summary>
        public void add_IMUserTypingReceived(_IPublicNetworkConnectionEvents_IMUserTypingReceivedEventHandler value)
        {
            lock (this)
            {
                // Connects on demand.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // The source holds this helper until Unadvise is called with its cookie.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only the IMUserTypingReceived field is set.
                sinkHelper.m_IMUserTypingReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first IMUserTypingReceived subscription equal to value.
        /// </summary>
        public void remove_IMUserTypingReceived(_IPublicNetworkConnectionEvents_IMUserTypingReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Pre-removal count for the last-helper check.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Helpers for other events fail the null test.
                            if (sinkHelper.m_IMUserTypingReceivedDelegate != null && sinkHelper.m_IMUserTypingReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Keep the connection point while other helpers are advised.
                                if (1 < helperCount)
                                    break;
                                // Last subscription removed: release the connection point and
                                // reset the state.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an IMChatTypingReceived handler with its own helper and cookie.
        /// </summary>
        public void add_IMChatTypingReceived(_IPublicNetworkConnectionEvents_IMChatTypingReceivedEventHandler value)
        {
            lock (this)
            {
                // Init runs only when the connection point is null.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // A failing Advise leaves the list unchanged.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // The handler is stored only in the IMChatTypingReceived field.
                sinkHelper.m_IMChatTypingReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes one IMChatTypingReceived helper whose delegate equals value.
        /// </summary>
        public void remove_IMChatTypingReceived(_IPublicNetworkConnectionEvents_IMChatTypingReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Count before removal, including the helper about to be removed.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Only helpers from add_IMChatTypingReceived can match.
                            if (sinkHelper.m_IMChatTypingReceivedDelegate != null && sinkHelper.m_IMChatTypingReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Other subscriptions still need the connection point.
                                if (1 < helperCount)
                                    break;
                                // This was the last helper, so the connection point is released.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes an IMInTheirList handler by the common Advise-per-handler steps.
        /// </summary>
        public void add_IMInTheirList(_IPublicNetworkConnectionEvents_IMInTheirListEventHandler value)
        {
            lock (this)
            {
                // Lazy Init, shared with every add_ method.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // One cookie per IMInTheirList handler.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only the IMInTheirList field is set.
                sinkHelper.m_IMInTheirListDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first IMInTheirList helper equal to value.
        /// </summary>
        public void remove_IMInTheirList(_IPublicNetworkConnectionEvents_IMInTheirListEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Read before RemoveAt for the last-helper test.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // A null field marks a helper for another event kind.
                            if (sinkHelper.m_IMInTheirListDelegate != null && sinkHelper.m_IMInTheirListDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Others remain, so the shared connection point stays.
                                if (1 < helperCount)
                                    break;
                                // No helpers left: release and clear so a later add_ reconnects.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a PictureReceived handler with its own helper and cookie.
        /// </summary>
        public void add_PictureReceived(_IPublicNetworkConnectionEvents_PictureReceivedEventHandler value)
        {
            lock (this)
            {
                // Connects on first use or after a full release.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // Advise registers this helper with the source and returns its cookie.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // Only the PictureReceived field is set.
                sinkHelper.m_PictureReceivedDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first PictureReceived subscription equal to value.
        /// </summary>
        public void remove_PictureReceived(_IPublicNetworkConnectionEvents_PictureReceivedEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Pre-removal count, used as the loop bound and for the release check.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Skips helpers whose PictureReceived field is null.
                            if (sinkHelper.m_PictureReceivedDelegate != null && sinkHelper.m_PictureReceivedDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Connection point kept while other helpers depend on it.
                                if (1 < helperCount)
                                    break;
                                // Release happens only after the only remaining helper is removed.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Subscribes a GotFriendlyName handler by the common steps.
        /// </summary>
        public void add_GotFriendlyName(_IPublicNetworkConnectionEvents_GotFriendlyNameEventHandler value)
        {
            lock (this)
            {
                // Lazy Init, shared by all event kinds.
                if (m_ConnectionPoint == null)
                    Init();
                _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = new _IPublicNetworkConnectionEvents_SinkHelper();
                int cookie = 0;
                // Each GotFriendlyName handler gets its own Advise cookie.
                m_ConnectionPoint.Advise(sinkHelper, out cookie);
                sinkHelper.m_dwCookie = cookie;
                // The handler is stored only in the GotFriendlyName field.
                sinkHelper.m_GotFriendlyNameDelegate = value;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
        }
        /// <summary>
        /// Removes the first GotFriendlyName helper whose delegate equals value.
        /// </summary>
        public void remove_GotFriendlyName(_IPublicNetworkConnectionEvents_GotFriendlyNameEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    // Snapshot taken before RemoveAt.
                    int helperCount = m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < helperCount)
                    {
                        do 
                        {
                            _IPublicNetworkConnectionEvents_SinkHelper sinkHelper = (_IPublicNetworkConnectionEvents_SinkHelper) m_aEventSinkHelpers[index];
                            // Only helpers built by add_GotFriendlyName pass the null test.
                            if (sinkHelper.m_GotFriendlyNameDelegate != null && sinkHelper.m_GotFriendlyNameDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(index);
                                m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                // Other helpers remain, so the connection point is not released.
                                if (1 < helperCount)
                                    break;
                                // Last helper gone: release the connection point and null both
                                // fields.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            index++;
                        }
                        while (index < helperCount);
                    }
                }
            }
        }
        /// <summary>
        /// Stores the container but does not look up the connection point; that waits until the
        /// first add_ call.
        /// </summary>
        public _IPublicNetworkConnectionEvents_EventProvider(object connectionPointContainerObject)
        {
            // The cast throws InvalidCastException if the object does not implement
            // IConnectionPointContainer, so a bad argument fails here rather than at the first
            // add_.
            m_ConnectionPointContainer = (IConnectionPointContainer) connectionPointContainerObject;
        }
        /// <summary>
        /// Runs this class's Finalize method directly, then tells the garbage collector to skip the
        /// finalizer, so this cleanup runs once through Dispose and not again during collection.
        /// </summary>
        public void Dispose()
        {
            Finalize();
            GC.SuppressFinalize(this);
        }
    }
}
