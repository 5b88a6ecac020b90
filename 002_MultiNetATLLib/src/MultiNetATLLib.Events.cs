using System.Runtime.InteropServices;

#pragma warning disable 465 // Finalize is a plain method that Dispose calls

namespace MultiNetATLLib
{
    [Guid("FB37CE7A-9CD3-4919-ABF2-54BD5FF0B550")]
    [CoClass(typeof(PublicNetworkConnectionClass))]
    [ComImport()]
    public interface PublicNetworkConnection : IPublicNetworkConnection, _IPublicNetworkConnectionEvents_Event
    {
    }

    [ComEventInterface(typeof(_IPublicNetworkConnectionEvents), typeof(_IPublicNetworkConnectionEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface _IPublicNetworkConnectionEvents_Event
    {
        event _IPublicNetworkConnectionEvents_OnlineEventHandler Online;
        event _IPublicNetworkConnectionEvents_GroupReceivedEventHandler GroupReceived;
        event _IPublicNetworkConnectionEvents_AuthorizationRequestReceivedEventHandler AuthorizationRequestReceived;
        event _IPublicNetworkConnectionEvents_LostConnectionEventHandler LostConnection;
        event _IPublicNetworkConnectionEvents_IMChatReceivedEventHandler IMChatReceived;
        event _IPublicNetworkConnectionEvents_IMUserReceivedEventHandler IMUserReceived;
        event _IPublicNetworkConnectionEvents_StatusChangedEventHandler StatusChanged;
        event _IPublicNetworkConnectionEvents_UserJoinedChatReceivedEventHandler UserJoinedChatReceived;
        event _IPublicNetworkConnectionEvents_UserLeftChatReceivedEventHandler UserLeftChatReceived;
        event _IPublicNetworkConnectionEvents_ContactReceivedEventHandler ContactReceived;
        event _IPublicNetworkConnectionEvents_IMUserTypingReceivedEventHandler IMUserTypingReceived;
        event _IPublicNetworkConnectionEvents_IMChatTypingReceivedEventHandler IMChatTypingReceived;
        event _IPublicNetworkConnectionEvents_IMInTheirListEventHandler IMInTheirList;
        event _IPublicNetworkConnectionEvents_PictureReceivedEventHandler PictureReceived;
        event _IPublicNetworkConnectionEvents_GotFriendlyNameEventHandler GotFriendlyName;
    }

    internal sealed partial class _IPublicNetworkConnectionEvents_EventProvider
    {
        // Explicit, because the public add_X/remove_X methods already take the accessor names.
        event _IPublicNetworkConnectionEvents_OnlineEventHandler _IPublicNetworkConnectionEvents_Event.Online { add { add_Online(value); } remove { remove_Online(value); } }
        event _IPublicNetworkConnectionEvents_GroupReceivedEventHandler _IPublicNetworkConnectionEvents_Event.GroupReceived { add { add_GroupReceived(value); } remove { remove_GroupReceived(value); } }
        event _IPublicNetworkConnectionEvents_AuthorizationRequestReceivedEventHandler _IPublicNetworkConnectionEvents_Event.AuthorizationRequestReceived { add { add_AuthorizationRequestReceived(value); } remove { remove_AuthorizationRequestReceived(value); } }
        event _IPublicNetworkConnectionEvents_LostConnectionEventHandler _IPublicNetworkConnectionEvents_Event.LostConnection { add { add_LostConnection(value); } remove { remove_LostConnection(value); } }
        event _IPublicNetworkConnectionEvents_IMChatReceivedEventHandler _IPublicNetworkConnectionEvents_Event.IMChatReceived { add { add_IMChatReceived(value); } remove { remove_IMChatReceived(value); } }
        event _IPublicNetworkConnectionEvents_IMUserReceivedEventHandler _IPublicNetworkConnectionEvents_Event.IMUserReceived { add { add_IMUserReceived(value); } remove { remove_IMUserReceived(value); } }
        event _IPublicNetworkConnectionEvents_StatusChangedEventHandler _IPublicNetworkConnectionEvents_Event.StatusChanged { add { add_StatusChanged(value); } remove { remove_StatusChanged(value); } }
        event _IPublicNetworkConnectionEvents_UserJoinedChatReceivedEventHandler _IPublicNetworkConnectionEvents_Event.UserJoinedChatReceived { add { add_UserJoinedChatReceived(value); } remove { remove_UserJoinedChatReceived(value); } }
        event _IPublicNetworkConnectionEvents_UserLeftChatReceivedEventHandler _IPublicNetworkConnectionEvents_Event.UserLeftChatReceived { add { add_UserLeftChatReceived(value); } remove { remove_UserLeftChatReceived(value); } }
        event _IPublicNetworkConnectionEvents_ContactReceivedEventHandler _IPublicNetworkConnectionEvents_Event.ContactReceived { add { add_ContactReceived(value); } remove { remove_ContactReceived(value); } }
        event _IPublicNetworkConnectionEvents_IMUserTypingReceivedEventHandler _IPublicNetworkConnectionEvents_Event.IMUserTypingReceived { add { add_IMUserTypingReceived(value); } remove { remove_IMUserTypingReceived(value); } }
        event _IPublicNetworkConnectionEvents_IMChatTypingReceivedEventHandler _IPublicNetworkConnectionEvents_Event.IMChatTypingReceived { add { add_IMChatTypingReceived(value); } remove { remove_IMChatTypingReceived(value); } }
        event _IPublicNetworkConnectionEvents_IMInTheirListEventHandler _IPublicNetworkConnectionEvents_Event.IMInTheirList { add { add_IMInTheirList(value); } remove { remove_IMInTheirList(value); } }
        event _IPublicNetworkConnectionEvents_PictureReceivedEventHandler _IPublicNetworkConnectionEvents_Event.PictureReceived { add { add_PictureReceived(value); } remove { remove_PictureReceived(value); } }
        event _IPublicNetworkConnectionEvents_GotFriendlyNameEventHandler _IPublicNetworkConnectionEvents_Event.GotFriendlyName { add { add_GotFriendlyName(value); } remove { remove_GotFriendlyName(value); } }
        /// <summary>
        /// Not an override of Object.Finalize (C# forbids one); Dispose calls it. Unadvises every
        /// helper still in the list and releases the connection point, as the remove methods do
        /// for the last one.
        /// </summary>
        public void Finalize()
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    return;
                foreach (_IPublicNetworkConnectionEvents_SinkHelper sinkHelper in m_aEventSinkHelpers)
                    m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
            }
        }
    }

    public partial class PublicNetworkConnectionClass
    {
        public virtual extern event _IPublicNetworkConnectionEvents_OnlineEventHandler Online;
        public virtual extern event _IPublicNetworkConnectionEvents_GroupReceivedEventHandler GroupReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_AuthorizationRequestReceivedEventHandler AuthorizationRequestReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_LostConnectionEventHandler LostConnection;
        public virtual extern event _IPublicNetworkConnectionEvents_IMChatReceivedEventHandler IMChatReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_IMUserReceivedEventHandler IMUserReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_StatusChangedEventHandler StatusChanged;
        public virtual extern event _IPublicNetworkConnectionEvents_UserJoinedChatReceivedEventHandler UserJoinedChatReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_UserLeftChatReceivedEventHandler UserLeftChatReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_ContactReceivedEventHandler ContactReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_IMUserTypingReceivedEventHandler IMUserTypingReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_IMChatTypingReceivedEventHandler IMChatTypingReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_IMInTheirListEventHandler IMInTheirList;
        public virtual extern event _IPublicNetworkConnectionEvents_PictureReceivedEventHandler PictureReceived;
        public virtual extern event _IPublicNetworkConnectionEvents_GotFriendlyNameEventHandler GotFriendlyName;
    }
}
