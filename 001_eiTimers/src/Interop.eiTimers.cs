/*
 * Declares COM interop types for an eiTimers type library: a keyed collection class, a countdown
 * class and a timer class. Each class is exposed through a dual interface whose calls reach the
 * native object by DispId. Timer events reach managed code through event providers. Subscribing a
 * handler asks the object's connection-point container for the event connection point, advises a
 * new sink helper on it, and keeps the helper with its advise cookie. Removing a handler unadvises
 * its sink, and removing the last one releases the connection point so a later subscription looks
 * it up again.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace eiTimers
{
    /// <summary>
    /// Coclass for the collection. Every method is extern with InternalCall, so the runtime routes
    /// each call to the underlying COM object, and the DispIds equal those declared on
    /// _Collection2.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("C2DA7FAD-4DEC-11D4-9F1C-0000E8205AE0")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    public class Collection2Class : _Collection2, Collection2
    {
        /// <summary>
        /// Item is required, while key, Before and After are Optional. All four are VARIANTs passed
        /// by reference with In and Out, so the native side may write back into them. The bool
        /// result comes straight from the native Add.
        /// </summary>
        [DispIdAttribute(1610809348)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool Add([In, Out, MarshalAs(UnmanagedType.Struct)] ref object Item, [In, Out, Optional, MarshalAs(UnmanagedType.Struct)] ref object key, [In, Out, Optional, MarshalAs(UnmanagedType.Struct)] ref object Before, [In, Out, Optional, MarshalAs(UnmanagedType.Struct)] ref object After);
        /// <summary>
        /// Count is a method here, not a property, so callers invoke Count() rather than reading a
        /// value.
        /// </summary>
        [DispIdAttribute(1610809349)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern int Count();
        /// <summary>
        /// ItemV returns the entry as a VARIANT, so numbers or strings come back boxed; Item below
        /// takes the same key argument but marshals its result as IDispatch.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispIdAttribute(1610809350)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern object ItemV([In, Out, MarshalAs(UnmanagedType.Struct)] ref object key);
        /// <summary>
        /// The result is marshalled as an IDispatch pointer, which suits entries that are COM
        /// objects; the key is still a VARIANT passed by reference.
        /// </summary>
        [return: MarshalAs(UnmanagedType.IDispatch)]
        [DispIdAttribute(1610809351)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern object Item([In, Out, MarshalAs(UnmanagedType.Struct)] ref object key);
        /// <summary>
        /// Exists takes the key by reference, like the lookups, and returns the native bool answer.
        /// </summary>
        [DispIdAttribute(1610809352)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool Exists([In, Out, MarshalAs(UnmanagedType.Struct)] ref object key);
        [DispIdAttribute(1610809353)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern bool Remove([In, Out, MarshalAs(UnmanagedType.Struct)] ref object key);
        /// <summary>
        /// Clear takes no arguments and returns nothing.
        /// </summary>
        [DispIdAttribute(1610809354)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void Clear();
    }
    /// <summary>
    /// Dual interface implemented by Collection2Class. FHidden hides it from type-library browsers,
    /// and its members and DispIds mirror the coclass one for one.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("C2DA7FAC-4DEC-11D4-9F1C-0000E8205AE0")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FHidden)]
    public interface _Collection2
    {
        [DispIdAttribute(1610809348)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        bool Add([In, Out, MarshalAs(UnmanagedType.Struct)] ref object Item, [In, Out, Optional, MarshalAs(UnmanagedType.Struct)] ref object key, [In, Out, Optional, MarshalAs(UnmanagedType.Struct)] ref object Before, [In, Out, Optional, MarshalAs(UnmanagedType.Struct)] ref object After);
        [DispIdAttribute(1610809349)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        int Count();
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispIdAttribute(1610809350)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        object ItemV([In, Out, MarshalAs(UnmanagedType.Struct)] ref object key);
        [return: MarshalAs(UnmanagedType.IDispatch)]
        [DispIdAttribute(1610809351)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        object Item([In, Out, MarshalAs(UnmanagedType.Struct)] ref object key);
        [DispIdAttribute(1610809352)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        bool Exists([In, Out, MarshalAs(UnmanagedType.Struct)] ref object key);
        [DispIdAttribute(1610809353)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        bool Remove([In, Out, MarshalAs(UnmanagedType.Struct)] ref object key);
        [DispIdAttribute(1610809354)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void Clear();
    }
    /// <summary>
    /// Outgoing dispinterface of the countdown object. Its Timer member has DispId 1, and
    /// __eiCountdown_SinkHelper implements it to receive that call.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("3CC73BB5-4D12-11D4-9F1B-0000E8205AE0")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden)]
    public interface __eiCountdown
    {
        /// <summary>
        /// PreserveSig keeps the signature as declared, so no HRESULT is turned into an exception
        /// and the void return is taken as is.
        /// </summary>
        [PreserveSig]
        [DispIdAttribute(1)]
        [MethodImplAttribute(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
        void Timer();
    }
    /// <summary>
    /// Handler type for the countdown Timer event. It takes no arguments, unlike the eiTimer event,
    /// and ComVisible(false) keeps it out of COM exports.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void __eiCountdown_TimerEventHandler();
    /// <summary>
    /// Sink object handed to IConnectionPoint.Advise. add_Timer creates one instance per subscribed
    /// handler, holding that handler plus the cookie needed to unadvise it.
    /// </summary>
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    public sealed class __eiCountdown_SinkHelper : __eiCountdown
    {
        /// <summary>
        /// Cookie returned by Advise and later passed to Unadvise in remove_Timer; it stays zero
        /// until Advise has returned.
        /// </summary>
        public int m_dwCookie;
        public __eiCountdown_TimerEventHandler m_TimerDelegate;
        /// <summary>
        /// Timer tests for null because add_Timer advises the sink before assigning the delegate,
        /// so a call arriving in between finds no handler and is ignored.
        /// </summary>
        public void Timer()
        {
            if (m_TimerDelegate != null)
            {
                m_TimerDelegate();
            }
        }
        internal __eiCountdown_SinkHelper()
        {
            m_dwCookie = 0;
            m_TimerDelegate = null;
        }
    }
    internal sealed partial class __eiCountdown_EventProvider : __eiCountdown_Event, IDisposable
    {
        /// <summary>
        /// Sink helpers in subscription order. The list is null until Init runs and is set back to
        /// null when the last handler is removed.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Connection point for the countdown event. It doubles as the initialised flag, since
        /// add_Timer calls Init whenever it is null.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        /// <summary>
        /// Container passed to the constructor; it is cast once there and used each time Init looks
        /// up the connection point.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Looks up the connection point by interface id and starts an empty sink list. add_Timer
        /// calls it on the first subscription, and again after the last removal has cleared both
        /// fields.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tmp_ConnectionPoint = default(System.Runtime.InteropServices.ComTypes.IConnectionPoint);
            // Interface id argument for FindConnectionPoint, built from its byte form.
            Guid tmp_uuid = new Guid(new byte[] {0xB5, 0x3B, 0xC7, 0x3C, 0x12, 0x4D, 0xD4, 0x11, 0x9F, 0x1B, 0x00, 0x00, 0xE8, 0x20, 0x5A, 0xE0});
            // If the container has no such connection point, FindConnectionPoint throws, and the
            // exception leaves both fields unchanged.
            m_ConnectionPointContainer.FindConnectionPoint(ref tmp_uuid, out tmp_ConnectionPoint);
            m_ConnectionPoint = tmp_ConnectionPoint;
            m_aEventSinkHelpers = new System.Collections.ArrayList();
            return;
        }
        /// <summary>
        /// Each call adds a separate sink with its own cookie, so the same handler subscribed twice
        /// is advised twice and runs twice per event. Trace of a first call: m_ConnectionPoint is
        /// null, Init runs, Advise returns a cookie, and the list count becomes 1.
        /// </summary>
        public void add_Timer(__eiCountdown_TimerEventHandler value)
        {
            // Locking on the provider serialises add and remove, so Init runs once and the list
            // and connection point change together.
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                }
                __eiCountdown_SinkHelper tmp_SinkHelper = new __eiCountdown_SinkHelper();
                int dwCookie = 0;
                // Advise runs before the helper is stored; if it throws, nothing is added to the
                // list.
                m_ConnectionPoint.Advise(tmp_SinkHelper, out dwCookie);
                tmp_SinkHelper.m_dwCookie = dwCookie;
                tmp_SinkHelper.m_TimerDelegate = value;
                m_aEventSinkHelpers.Add(tmp_SinkHelper);
                return;
            }
        }
        /// <summary>
        /// Scans the list as counted at entry. A handler with no match leaves everything unchanged,
        /// as does a call before any subscription, when the list is null.
        /// </summary>
        public void remove_Timer(__eiCountdown_TimerEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int tmp_Count = m_aEventSinkHelpers.Count;
                    int tmp_i = 0;
                    if (0 < tmp_Count)
                    {
                        do
                        {
                            __eiCountdown_SinkHelper tmp_SinkHelper = (__eiCountdown_SinkHelper) m_aEventSinkHelpers[tmp_i];
                            // Only the first sink whose delegate equals value is removed, so a
                            // handler added twice needs two removals. Delegate equality compares
                            // target and method, so a new delegate for the same method still
                            // matches.
                            if (tmp_SinkHelper.m_TimerDelegate != null && tmp_SinkHelper.m_TimerDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(tmp_i);
                                m_ConnectionPoint.Unadvise(tmp_SinkHelper.m_dwCookie);
                                // tmp_Count is the count before removal. With two sinks it is 2,
                                // so the loop stops and the connection point stays in use; with
                                // one sink it is 1, so the code goes on to release the connection
                                // point.
                                if (1 < tmp_Count)
                                    break;
                                // Releasing the connection point and nulling both fields returns
                                // the provider to its unsubscribed state, so the next add_Timer
                                // runs Init and looks up the connection point afresh.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            tmp_i++;
                        }
                        while (tmp_i < tmp_Count);
                    }
                }
                return;
            }
        }
        /// <summary>
        /// Only casts the argument. It throws InvalidCastException at once if the object is not an
        /// IConnectionPointContainer, and no connection is made until the first add_Timer.
        /// </summary>
        public __eiCountdown_EventProvider(object connectionPointContainerObject)
        {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer) connectionPointContainerObject;
            return;
        }
        /// <summary>
        /// Runs Finalize directly, then suppresses finalization so the GC does not run it a second
        /// time.
        /// </summary>
        public void Dispose()
        {
            Finalize();
            GC.SuppressFinalize(this);
            return;
        }
    }
    /// <summary>
    /// Dual interface of the countdown object with three properties: Duration, Interval and
    /// Enabled. Each is split into set_ and get_ methods that share one DispId, as a property's put
    /// and get do.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("3CC73BB4-4D12-11D4-9F1B-0000E8205AE0")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FHidden)]
    public interface _eiCountdown
    {
        /// <summary>
        /// The setter takes its value by reference, so callers pass a variable rather than a
        /// literal.
        /// </summary>
        [DispIdAttribute(1745027074)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_Duration([In, Out] ref int p0);
        [DispIdAttribute(1745027074)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        int get_Duration();
        [DispIdAttribute(1745027073)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_Interval([In, Out] ref int p0);
        [DispIdAttribute(1745027073)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        int get_Interval();
        [DispIdAttribute(1745027072)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_Enabled([In, Out] ref bool p0);
        [DispIdAttribute(1745027072)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        bool get_Enabled();
    }
    [ComImportAttribute()]
    [GuidAttribute("59599E15-4C53-11D4-9F1B-0000E8205AE0")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [ComSourceInterfacesAttribute("eiTimers.__eiCountdown\0\0")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    public partial class eiCountdownClass : _eiCountdown, eiCountdown, __eiCountdown_Event
    {
        /// <summary>
        /// Coclass for the countdown object. The ComSourceInterfaces string names __eiCountdown as
        /// its event interface, with null characters ending the list, and the members repeat the
        /// _eiCountdown DispIds.
        /// </summary>
        [DispIdAttribute(1745027074)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern void set_Duration([In, Out] ref int p0);
        [DispIdAttribute(1745027074)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern int get_Duration();
        [DispIdAttribute(1745027073)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern void set_Interval([In, Out] ref int p0);
        [DispIdAttribute(1745027073)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern int get_Interval();
        [DispIdAttribute(1745027072)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern void set_Enabled([In, Out] ref bool p0);
        [DispIdAttribute(1745027072)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern bool get_Enabled();
    }
    /// <summary>
    /// Outgoing dispinterface of the timer object; unlike the countdown event, its Timer call
    /// carries an int Milliseconds argument.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("3CC73BB3-4D12-11D4-9F1B-0000E8205AE0")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden)]
    public interface __eiTimer
    {
        [PreserveSig]
        [DispIdAttribute(1)]
        [MethodImplAttribute(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig)]
        void Timer([In] int Milliseconds);
    }
    /// <summary>
    /// Handler type for the timer event; it receives the Milliseconds value passed by the native
    /// object.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void __eiTimer_TimerEventHandler([In] int Milliseconds);
    /// <summary>
    /// Sink for the timer event, with the same shape as the countdown sink, except that Timer
    /// forwards the Milliseconds value to the handler.
    /// </summary>
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    public sealed class __eiTimer_SinkHelper : __eiTimer
    {
        public int m_dwCookie;
        public __eiTimer_TimerEventHandler m_TimerDelegate;
        /// <summary>
        /// The null check covers the window in add_Timer between Advise and assigning the delegate.
        /// </summary>
        public void Timer(int Milliseconds)
        {
            if (m_TimerDelegate != null)
            {
                m_TimerDelegate(Milliseconds);
            }
        }
        internal __eiTimer_SinkHelper()
        {
            m_dwCookie = 0;
            m_TimerDelegate = null;
        }
    }
    internal sealed partial class __eiTimer_EventProvider : __eiTimer_Event, IDisposable
    {
        /// <summary>
        /// Same lifecycle as the countdown provider: the list and connection point are created
        /// together by Init and cleared together when the last handler leaves.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tmp_ConnectionPoint = default(System.Runtime.InteropServices.ComTypes.IConnectionPoint);
            // Interface id argument for the timer event's FindConnectionPoint call.
            Guid tmp_uuid = new Guid(new byte[] {0xB3, 0x3B, 0xC7, 0x3C, 0x12, 0x4D, 0xD4, 0x11, 0x9F, 0x1B, 0x00, 0x00, 0xE8, 0x20, 0x5A, 0xE0});
            m_ConnectionPointContainer.FindConnectionPoint(ref tmp_uuid, out tmp_ConnectionPoint);
            m_ConnectionPoint = tmp_ConnectionPoint;
            m_aEventSinkHelpers = new System.Collections.ArrayList();
            return;
        }
        /// <summary>
        /// Same subscription steps as the countdown provider: the first call runs Init, and each
        /// call advises one new sink and appends it.
        /// </summary>
        public void add_Timer(__eiTimer_TimerEventHandler value)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                }
                __eiTimer_SinkHelper tmp_SinkHelper = new __eiTimer_SinkHelper();
                int dwCookie = 0;
                m_ConnectionPoint.Advise(tmp_SinkHelper, out dwCookie);
                tmp_SinkHelper.m_dwCookie = dwCookie;
                tmp_SinkHelper.m_TimerDelegate = value;
                m_aEventSinkHelpers.Add(tmp_SinkHelper);
                return;
            }
        }
        /// <summary>
        /// Example: with sinks A, B, A, removing A takes index 0 and leaves B and A advised.
        /// tmp_Count is 3, so the connection point is kept.
        /// </summary>
        public void remove_Timer(__eiTimer_TimerEventHandler value)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int tmp_Count = m_aEventSinkHelpers.Count;
                    int tmp_i = 0;
                    if (0 < tmp_Count)
                    {
                        do
                        {
                            __eiTimer_SinkHelper tmp_SinkHelper = (__eiTimer_SinkHelper) m_aEventSinkHelpers[tmp_i];
                            // Only the first sink whose delegate equals value is removed, so a
                            // handler added twice needs two removals. Delegate equality compares
                            // target and method, so a new delegate for the same method still
                            // matches.
                            if (tmp_SinkHelper.m_TimerDelegate != null && tmp_SinkHelper.m_TimerDelegate.Equals(value))
                            {
                                m_aEventSinkHelpers.RemoveAt(tmp_i);
                                m_ConnectionPoint.Unadvise(tmp_SinkHelper.m_dwCookie);
                                // Only when the removed sink was the sole entry does the code go
                                // on to release the connection point and reset both fields.
                                if (1 < tmp_Count)
                                    break;
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                            tmp_i++;
                        }
                        while (tmp_i < tmp_Count);
                    }
                }
                return;
            }
        }
        /// <summary>
        /// Casts the container once; the connection point is fetched lazily by the first add_Timer.
        /// </summary>
        public __eiTimer_EventProvider(object connectionPointContainerObject)
        {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer) connectionPointContainerObject;
            return;
        }
        /// <summary>
        /// Same disposal order as the countdown provider: Finalize first, then SuppressFinalize.
        /// </summary>
        public void Dispose()
        {
            Finalize();
            GC.SuppressFinalize(this);
            return;
        }
    }
    /// <summary>
    /// Dual interface of the timer object: Interval and Enabled as get_/set_ pairs sharing DispIds,
    /// plus ProcessTimer, a plain method with its own DispId.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("3CC73BB2-4D12-11D4-9F1B-0000E8205AE0")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FHidden)]
    public interface _eiTimer
    {
        [DispIdAttribute(1745027073)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_Interval([In, Out] ref int p0);
        [DispIdAttribute(1745027073)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        int get_Interval();
        [DispIdAttribute(1745027072)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_Enabled([In, Out] ref bool p0);
        [DispIdAttribute(1745027072)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        bool get_Enabled();
        /// <summary>
        /// ProcessTimer takes no arguments and returns nothing.
        /// </summary>
        [DispIdAttribute(1610809348)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void ProcessTimer();
    }
    [ComImportAttribute()]
    [GuidAttribute("59599E12-4C53-11D4-9F1B-0000E8205AE0")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [ComSourceInterfacesAttribute("eiTimers.__eiTimer\0\0")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    public partial class eiTimerClass : _eiTimer, eiTimer, __eiTimer_Event
    {
        /// <summary>
        /// Coclass for the timer object. Its ComSourceInterfaces string names __eiTimer as its
        /// event source, and its members repeat the _eiTimer DispIds.
        /// </summary>
        [DispIdAttribute(1745027073)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern void set_Interval([In, Out] ref int p0);
        [DispIdAttribute(1745027073)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern int get_Interval();
        [DispIdAttribute(1745027072)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern void set_Enabled([In, Out] ref bool p0);
        [DispIdAttribute(1745027072)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [SpecialName]
        public virtual extern bool get_Enabled();
        /// <summary>
        /// Extern like the other members, so the call goes to the native ProcessTimer under DispId
        /// 1610809348.
        /// </summary>
        [DispIdAttribute(1610809348)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void ProcessTimer();
    }
}
