namespace MultiNetATLLib {
    /// <summary>
    /// Helper class that will sink events for _IPublicNetworkConnectionEvents
    /// </summary>
    [global::System.Runtime.InteropServices.TypeLibType(global::System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    [global::System.Runtime.InteropServices.ClassInterface(global::System.Runtime.InteropServices.ClassInterfaceType.None)]
    public sealed class _IPublicNetworkConnectionEvents_SinkHelper : _IPublicNetworkConnectionEvents {

        // Method _IPublicNetworkConnectionEvents::Online
        // Delegate to hold code to call when the Online event is triggered
        public _IPublicNetworkConnectionEvents_OnlineEventHandler m_OnlineDelegate;

        // Method _IPublicNetworkConnectionEvents::GroupReceived
        // Delegate to hold code to call when the GroupReceived event is triggered
        public _IPublicNetworkConnectionEvents_GroupReceivedEventHandler m_GroupReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::AuthorizationRequestReceived
        // Delegate to hold code to call when the AuthorizationRequestReceived event is triggered
        public _IPublicNetworkConnectionEvents_AuthorizationRequestReceivedEventHandler m_AuthorizationRequestReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::LostConnection
        // Delegate to hold code to call when the LostConnection event is triggered
        public _IPublicNetworkConnectionEvents_LostConnectionEventHandler m_LostConnectionDelegate;

        // Method _IPublicNetworkConnectionEvents::IMChatReceived
        // Delegate to hold code to call when the IMChatReceived event is triggered
        public _IPublicNetworkConnectionEvents_IMChatReceivedEventHandler m_IMChatReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::IMUserReceived
        // Delegate to hold code to call when the IMUserReceived event is triggered
        public _IPublicNetworkConnectionEvents_IMUserReceivedEventHandler m_IMUserReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::StatusChanged
        // Delegate to hold code to call when the StatusChanged event is triggered
        public _IPublicNetworkConnectionEvents_StatusChangedEventHandler m_StatusChangedDelegate;

        // Method _IPublicNetworkConnectionEvents::UserJoinedChatReceived
        // Delegate to hold code to call when the UserJoinedChatReceived event is triggered
        public _IPublicNetworkConnectionEvents_UserJoinedChatReceivedEventHandler m_UserJoinedChatReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::UserLeftChatReceived
        // Delegate to hold code to call when the UserLeftChatReceived event is triggered
        public _IPublicNetworkConnectionEvents_UserLeftChatReceivedEventHandler m_UserLeftChatReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::ContactReceived
        // Delegate to hold code to call when the ContactReceived event is triggered
        public _IPublicNetworkConnectionEvents_ContactReceivedEventHandler m_ContactReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::IMUserTypingReceived
        // Delegate to hold code to call when the IMUserTypingReceived event is triggered
        public _IPublicNetworkConnectionEvents_IMUserTypingReceivedEventHandler m_IMUserTypingReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::IMChatTypingReceived
        // Delegate to hold code to call when the IMChatTypingReceived event is triggered
        public _IPublicNetworkConnectionEvents_IMChatTypingReceivedEventHandler m_IMChatTypingReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::IMInTheirList
        // Delegate to hold code to call when the IMInTheirList event is triggered
        public _IPublicNetworkConnectionEvents_IMInTheirListEventHandler m_IMInTheirListDelegate;

        // Method _IPublicNetworkConnectionEvents::PictureReceived
        // Delegate to hold code to call when the PictureReceived event is triggered
        public _IPublicNetworkConnectionEvents_PictureReceivedEventHandler m_PictureReceivedDelegate;

        // Method _IPublicNetworkConnectionEvents::GotFriendlyName
        // Delegate to hold code to call when the GotFriendlyName event is triggered
        public _IPublicNetworkConnectionEvents_GotFriendlyNameEventHandler m_GotFriendlyNameDelegate;

        // Cookie representing link between connection point and this sink.
        public int m_dwCookie;

        #region Implementation of _IPublicNetworkConnectionEvents

        /// <summary>
        /// Every event method follows one rule: if no handler is registered the notification is
        /// silently dropped and the method returns normally, so the COM source never sees an error
        /// for an unhandled event.
        /// </summary>
        public void Online() {
            // The delegate field is read twice, once for the test and once for the call; if
            // another thread clears it in between, the call throws a NullReferenceException.
            if ((m_OnlineDelegate != null)) {
                // The handler runs on whatever thread the connection component raises the event
                // on, and any exception it throws propagates back out of this call into the COM
                // caller.
                m_OnlineDelegate();
                return;
            }
        }

        /// <summary>
        /// Parameters carry the names of the event interface; argument order is passed through
        /// unchanged.
        /// </summary>
        public void GroupReceived(string sGroupName) {
            if ((m_GroupReceivedDelegate != null)) {
                m_GroupReceivedDelegate(sGroupName);
                return;
            }
        }

        public void AuthorizationRequestReceived(string sWho, string sFriendlyName) {
            if ((m_AuthorizationRequestReceivedDelegate != null)) {
                m_AuthorizationRequestReceivedDelegate(sWho, sFriendlyName);
                return;
            }
        }

        /// <summary>
        /// The int argument is handed to the handler as received; this class gives it no meaning
        /// and does not check its range.
        /// </summary>
        public void LostConnection(int iReason) {
            if ((m_LostConnectionDelegate != null)) {
                m_LostConnectionDelegate(iReason);
                return;
            }
        }

        public void IMChatReceived(string sChatId, string sWho, string sMsg) {
            if ((m_IMChatReceivedDelegate != null)) {
                m_IMChatReceivedDelegate(sChatId, sWho, sMsg);
                return;
            }
        }

        public void IMUserReceived(string sWho, string sMsg) {
            if ((m_IMUserReceivedDelegate != null)) {
                m_IMUserReceivedDelegate(sWho, sMsg);
                return;
            }
        }

        /// <summary>
        /// Argument order here is string, int, string, string and must match the handler delegate
        /// exactly, because COM dispatch binds by position.
        /// </summary>
        public void StatusChanged(string sWho, int iNewStatus, string sMessage, string sFriendlyName) {
            if ((m_StatusChangedDelegate != null)) {
                m_StatusChangedDelegate(sWho, iNewStatus, sMessage, sFriendlyName);
                return;
            }
        }

        public void UserJoinedChatReceived(string sChatId, string sWho) {
            if ((m_UserJoinedChatReceivedDelegate != null)) {
                m_UserJoinedChatReceivedDelegate(sChatId, sWho);
                return;
            }
        }

        public void UserLeftChatReceived(string sChatId, string sWho) {
            if ((m_UserLeftChatReceivedDelegate != null)) {
                m_UserLeftChatReceivedDelegate(sChatId, sWho);
                return;
            }
        }

        public void ContactReceived(string sWho, string sGroupName) {
            if ((m_ContactReceivedDelegate != null)) {
                m_ContactReceivedDelegate(sWho, sGroupName);
                return;
            }
        }

        public void IMUserTypingReceived(string sWho) {
            if ((m_IMUserTypingReceivedDelegate != null)) {
                m_IMUserTypingReceivedDelegate(sWho);
                return;
            }
        }

        public void IMChatTypingReceived(string sChatId, string sWho) {
            if ((m_IMChatTypingReceivedDelegate != null)) {
                m_IMChatTypingReceivedDelegate(sChatId, sWho);
                return;
            }
        }

        public void IMInTheirList(string sWho) {
            if ((m_IMInTheirListDelegate != null)) {
                m_IMInTheirListDelegate(sWho);
                return;
            }
        }

        public void PictureReceived(string sWho, string sFilename) {
            if ((m_PictureReceivedDelegate != null)) {
                m_PictureReceivedDelegate(sWho, sFilename);
                return;
            }
        }

        public void GotFriendlyName(string sFriendlyName) {
            if ((m_GotFriendlyNameDelegate != null)) {
                m_GotFriendlyNameDelegate(sFriendlyName);
                return;
            }
        }

        #endregion

        /// <summary>
        /// The constructor is internal, so only code in this assembly can create a sink; the
        /// registering code is expected to set the delegate fields and the cookie afterwards.
        /// </summary>
        internal _IPublicNetworkConnectionEvents_SinkHelper() {
            // A cookie of zero means the sink is not yet linked to a connection point; the value
            // returned when subscribing must be stored here so the link can later be removed with
            // the same cookie.
            m_dwCookie = 0;
            // These null assignments match the field defaults and only make the empty start
            // explicit; with all of them null, every incoming event is ignored until a handler is
            // attached.
            m_OnlineDelegate = null;
            m_GroupReceivedDelegate = null;
            m_AuthorizationRequestReceivedDelegate = null;
            m_LostConnectionDelegate = null;
            m_IMChatReceivedDelegate = null;
            m_IMUserReceivedDelegate = null;
            m_StatusChangedDelegate = null;
            m_UserJoinedChatReceivedDelegate = null;
            m_UserLeftChatReceivedDelegate = null;
            m_ContactReceivedDelegate = null;
            m_IMUserTypingReceivedDelegate = null;
            m_IMChatTypingReceivedDelegate = null;
            m_IMInTheirListDelegate = null;
            m_PictureReceivedDelegate = null;
            m_GotFriendlyNameDelegate = null;
        }
    }
}
