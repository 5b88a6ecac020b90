/*
 * Declares managed interop types for a COM component that offers sign-on, messaging, contact,
 * group, chat, status and proxy operations. IPublicNetworkConnection carries the calls into the
 * component. PublicNetworkConnectionClass is the creatable class; its extern methods are forwarded
 * by the runtime to the COM object. _IPublicNetworkConnectionEvents is the dispatch interface the
 * component calls back on, and the delegates give each of those callbacks a managed handler type
 * with matching parameters. No logic runs in managed code: strings cross as BSTRs, and the GUIDs
 * and DispIds must match the component's registration for calls and events to arrive.
 */
using System.Runtime.InteropServices;
using System;
using System.Runtime.CompilerServices;

namespace MultiNetATLLib
{
    /// <summary>
    /// The Guid is the interface ID used when querying the COM object, so it must match the
    /// component exactly. Because the interface is dual, callers bind both through vtable slots in
    /// declaration order and by DispId through IDispatch. Inserting, removing or reordering members
    /// shifts every later slot, so early-bound calls would reach the wrong native method.
    /// </summary>
    [Guid("FB37CE7A-9CD3-4919-ABF2-54BD5FF0B550")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDual)]
    [ComImport()]
    public interface IPublicNetworkConnection
    {
        /// <summary>
        /// Each string marked BStr and In is copied into a BSTR for the call only, and nothing is
        /// copied back. allowBuddiesOnly crosses as a 32-bit int, not a bool, so callers pass
        /// whatever integer the component reads. No member here uses PreserveSig, so a failing
        /// HRESULT from any of them becomes a managed exception.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SignOn([MarshalAs(UnmanagedType.BStr), In] string sNetwork, [MarshalAs(UnmanagedType.BStr), In] string sUsername, [MarshalAs(UnmanagedType.BStr), In] string sPassword, int allowBuddiesOnly);
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Disconnect();
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SendIMToUser([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sMsg);
        /// <summary>
        /// Attribute order on a member has no effect. What binds this method is DispId 4 and its
        /// slot right after SendIMToUser.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(4)]
        void SendIMToChat([MarshalAs(UnmanagedType.BStr), In] string sChatId, [MarshalAs(UnmanagedType.BStr), In] string sMsg);
        /// <summary>
        /// No enumeration is declared for iStatus, so callers pass raw integers. The message
        /// travels alongside it as a BSTR.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SetStatus(int iStatus, [MarshalAs(UnmanagedType.BStr), In] string sMessage);
        [DispId(6)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Authorize([MarshalAs(UnmanagedType.BStr), In] string sWho);
        /// <summary>
        /// This is the only member that returns a value. The native BSTR result is turned into a
        /// managed string and the marshaler frees the BSTR, so the caller holds an ordinary string.
        /// </summary>
        [DispId(7)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string ConvertToChat([MarshalAs(UnmanagedType.BStr), In] string sWho);
        [DispId(8)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void DenyAuthorization([MarshalAs(UnmanagedType.BStr), In] string sWho);
        /// <summary>
        /// Takes no arguments and returns nothing. Any result it produces can reach the caller only
        /// as an exception or through the callbacks of the event interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(9)]
        void CheckForEvents();
        /// <summary>
        /// Arguments are the contact, then the source group, then the target group. All three are
        /// plain strings, so swapping the two group names is not caught here.
        /// </summary>
        [DispId(10)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void MoveContact([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sFromGroup, [MarshalAs(UnmanagedType.BStr), In] string sToGroup);
        [DispId(11)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void DeleteContact([MarshalAs(UnmanagedType.BStr), In] string sWho);
        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void RemoveContactFromFolder([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sGroup);
        [DispId(13)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void AddContact([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sGroup);
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SetFriendlyName([MarshalAs(UnmanagedType.BStr), In] string sName);
        [DispId(15)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SendTypingToUser([MarshalAs(UnmanagedType.BStr), In] string sWho);
        [DispId(16)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void RenameGroup([MarshalAs(UnmanagedType.BStr), In]string sOldName, [MarshalAs(UnmanagedType.BStr), In]string sNewName);
        /// <summary>
        /// The port is passed as a plain 32-bit int, not a string. The address, user name and
        /// password each go as a separate BSTR.
        /// </summary>
        [DispId(17)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void ConfigureProxy([MarshalAs(UnmanagedType.BStr), In]string sAddress, int sPort, [MarshalAs(UnmanagedType.BStr), In]string sUsername, [MarshalAs(UnmanagedType.BStr), In]string sPassword);
        [DispId(18)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SetPicture([MarshalAs(UnmanagedType.BStr), In]string sFilename);
        /// <summary>
        /// bEnable is an int, not a bool, so callers pass an integer value for the component to
        /// interpret.
        /// </summary>
        [DispId(19)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void UseHttpMethod(int bEnable);
        [DispId(20)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void InviteToChat([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sChatId);
        [DispId(21)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void LeaveChat([MarshalAs(UnmanagedType.BStr), In] string sChatId);
        [DispId(22)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SendTypingToChat([MarshalAs(UnmanagedType.BStr), In] string sChatId);
    }

    [Guid("08A7BF4C-36FF-49C3-9AC4-A1CC36927392")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces("MultiNetATLLib._IPublicNetworkConnectionEvents\0\0")]
    [ComImport()]
    public partial class PublicNetworkConnectionClass : IPublicNetworkConnection, PublicNetworkConnection, _IPublicNetworkConnectionEvents_Event
    {
        /// <summary>
        /// The runtime supplies these virtual extern bodies, and each call is forwarded to the COM
        /// object through the matching interface member. The class repeats every member of
        /// IPublicNetworkConnection with the same DispId and marshaling, and the two must stay in
        /// step. Because the class is ComImport and FCanCreate, new PublicNetworkConnectionClass()
        /// asks COM to create the object from the class GUID; this throws a COMException if that
        /// class is not registered.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(1)]
    public virtual extern void SignOn([MarshalAs(UnmanagedType.BStr), In] string sNetwork, [MarshalAs(UnmanagedType.BStr), In] string sUsername, [MarshalAs(UnmanagedType.BStr), In] string sPassword, int allowBuddiesOnly);
    [DispId(2)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void Disconnect();
    [DispId(3)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void SendIMToUser([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sMsg);
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(4)]
    public virtual extern void SendIMToChat([MarshalAs(UnmanagedType.BStr), In] string sChatId, [MarshalAs(UnmanagedType.BStr), In] string sMsg);
    [DispId(5)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void SetStatus(int iStatus, [MarshalAs(UnmanagedType.BStr), In] string sMessage);
    [DispId(6)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void Authorize([MarshalAs(UnmanagedType.BStr), In] string sWho);
    /// <summary>
    /// The returned BSTR is converted and freed in the same way as on the interface declaration, so
    /// both call paths yield an ordinary managed string.
    /// </summary>
    [DispId(7)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string ConvertToChat([MarshalAs(UnmanagedType.BStr), In] string sWho);
    [DispId(8)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void DenyAuthorization([MarshalAs(UnmanagedType.BStr), In] string sWho);
    [DispId(9)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void CheckForEvents();
    [DispId(10)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void MoveContact([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sFromGroup, [MarshalAs(UnmanagedType.BStr), In] string sToGroup);
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(11)]
    public virtual extern void DeleteContact([MarshalAs(UnmanagedType.BStr), In] string sWho);
    [DispId(12)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void RemoveContactFromFolder([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sGroup);
    [DispId(13)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void AddContact([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sGroup);
    [DispId(14)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void SetFriendlyName([MarshalAs(UnmanagedType.BStr), In] string sName);
    [DispId(15)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void SendTypingToUser([MarshalAs(UnmanagedType.BStr), In] string sWho);
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(16)]
    public virtual extern void RenameGroup([MarshalAs(UnmanagedType.BStr), In]string sOldName, [MarshalAs(UnmanagedType.BStr), In]string sNewName);
    [DispId(17)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void ConfigureProxy([MarshalAs(UnmanagedType.BStr), In]string sAddress, int sPort, [MarshalAs(UnmanagedType.BStr), In]string sUsername, [MarshalAs(UnmanagedType.BStr), In]string sPassword);
    [DispId(18)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void SetPicture([MarshalAs(UnmanagedType.BStr), In]string sFilename);
    [DispId(19)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void UseHttpMethod(int bEnable);
    [DispId(20)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void InviteToChat([MarshalAs(UnmanagedType.BStr), In] string sWho, [MarshalAs(UnmanagedType.BStr), In] string sChatId);
    [DispId(21)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public virtual extern void LeaveChat([MarshalAs(UnmanagedType.BStr), In] string sChatId);
    [DispId(22)]
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern void SendTypingToChat([MarshalAs(UnmanagedType.BStr), In] string sChatId);
    }

#pragma warning disable 108

	/// <summary>
	/// This is the source interface the component calls into when something happens.
	/// PublicNetworkConnectionClass names it through ComSourceInterfaces, whose string lists
	/// interface names separated by null characters and ends with a double null. Being
	/// dispatch-only, it is reached through IDispatch::Invoke, so each callback is matched by
	/// DispId and argument list rather than by declaration order. Changing a DispId here stops that
	/// event from being routed to managed handlers.
	/// </summary>
	[Guid("6B1124D4-8BD2-4151-8A67-B22DA416200C")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComImport()]
    public interface _IPublicNetworkConnectionEvents
    {
        /// <summary>
        /// PreserveSig keeps each callback signature exactly as written instead of recasting it as
        /// a method that returns an HRESULT. All fifteen callbacks return void and take only BSTR
        /// strings and 32-bit ints.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [PreserveSig()]
        void Online();
        [PreserveSig()]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(2)]
        void GroupReceived([MarshalAs(UnmanagedType.BStr)] string sGroupName);
        /// <summary>
        /// The request carries the contact identifier first and the display name second. A response
        /// would go back through Authorize or DenyAuthorization, each of which takes only the
        /// identifier.
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [PreserveSig()]
        void AuthorizationRequestReceived([MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sFriendlyName);
        /// <summary>
        /// iReason arrives as a raw 32-bit int, and no enumeration of its values is declared.
        /// </summary>
        [PreserveSig()]
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void LostConnection(int iReason);
        /// <summary>
        /// Chat messages carry the chat id first, then the sender and the text. Direct messages,
        /// delivered through IMUserReceived, have no chat id.
        /// </summary>
        [PreserveSig()]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(5)]
        void IMChatReceived([MarshalAs(UnmanagedType.BStr)] string sChatId, [MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sMsg);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(6)]
        [PreserveSig()]
        void IMUserReceived([MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sMsg);
        /// <summary>
        /// Carries four values in this order: the contact, the new status as an int, a message
        /// string and a friendly name. The matching delegate uses the same order, so handlers read
        /// the arguments by position.
        /// </summary>
        [DispId(7)]
        [PreserveSig()]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void StatusChanged([MarshalAs(UnmanagedType.BStr)] string sWho, int iNewStatus, [MarshalAs(UnmanagedType.BStr)] string sMessage, [MarshalAs(UnmanagedType.BStr)] string sFriendlyName);
        [PreserveSig()]
        [DispId(8)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void UserJoinedChatReceived([MarshalAs(UnmanagedType.BStr)] string sChatId, [MarshalAs(UnmanagedType.BStr)] string sWho);
        [DispId(9)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [PreserveSig()]
        void UserLeftChatReceived([MarshalAs(UnmanagedType.BStr)] string sChatId, [MarshalAs(UnmanagedType.BStr)] string sWho);
        /// <summary>
        /// The contact comes first and the group name second, the same order AddContact takes its
        /// arguments in.
        /// </summary>
        [DispId(10)]
        [PreserveSig()]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void ContactReceived([MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sGroupName);
        [DispId(11)]
        [PreserveSig()]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void IMUserTypingReceived([MarshalAs(UnmanagedType.BStr)] string sWho);
        /// <summary>
        /// Typing notices in a chat carry the chat id as well as the user. IMUserTypingReceived
        /// carries only the user.
        /// </summary>
        [PreserveSig()]
        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void IMChatTypingReceived([MarshalAs(UnmanagedType.BStr)] string sChatId, [MarshalAs(UnmanagedType.BStr)] string sWho);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(13)]
        [PreserveSig()]
        void IMInTheirList([MarshalAs(UnmanagedType.BStr)] string sWho);
        /// <summary>
        /// Only a file name string is delivered here; the callback carries no picture data.
        /// </summary>
        [PreserveSig()]
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void PictureReceived([MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sFilename);
        [DispId(15)]
        [PreserveSig()]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void GotFriendlyName([MarshalAs(UnmanagedType.BStr)] string sFriendlyName);
    }
#pragma warning restore 108

    /// <summary>
    /// These are handler types for the event interface, one per callback with the same name and the
    /// same parameters in the same order, fifteen in all. ComVisible(false) keeps them out of
    /// anything exported to COM.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_OnlineEventHandler();
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_GroupReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sGroupName);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_AuthorizationRequestReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sFriendlyName);
    /// <summary>
    /// The reason stays a raw int here too, so handlers receive the component's numbers unchanged.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_LostConnectionEventHandler(int iReason);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_IMChatReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sChatId, [MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sMsg);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_IMUserReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sMsg);
    /// <summary>
    /// Parameter order matches the StatusChanged callback: contact, status int, message, friendly
    /// name.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_StatusChangedEventHandler([MarshalAs(UnmanagedType.BStr)] string sWho, int iNewStatus, [MarshalAs(UnmanagedType.BStr)] string sMessage, [MarshalAs(UnmanagedType.BStr)] string sFriendlyName);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_UserJoinedChatReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sChatId, [MarshalAs(UnmanagedType.BStr)] string sWho);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_UserLeftChatReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sChatId, [MarshalAs(UnmanagedType.BStr)] string sWho);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_ContactReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sGroupName);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_IMUserTypingReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sWho);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_IMChatTypingReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sChatId, [MarshalAs(UnmanagedType.BStr)] string sWho);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_IMInTheirListEventHandler([MarshalAs(UnmanagedType.BStr)] string sWho);
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_PictureReceivedEventHandler([MarshalAs(UnmanagedType.BStr)] string sWho, [MarshalAs(UnmanagedType.BStr)] string sFilename);
    /// <summary>
    /// Receives only a name string. Unlike StatusChanged, it names no contact.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IPublicNetworkConnectionEvents_GotFriendlyNameEventHandler([MarshalAs(UnmanagedType.BStr)] string sFriendlyName);
}
