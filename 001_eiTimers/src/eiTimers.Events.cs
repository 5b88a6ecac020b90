using System.Runtime.InteropServices;

#pragma warning disable 465 // Finalize is a plain method that Dispose calls

namespace eiTimers
{
    [ComImportAttribute()]
    [GuidAttribute("C2DA7FAC-4DEC-11D4-9F1C-0000E8205AE0")]
    [CoClassAttribute(typeof(Collection2Class))]
    public interface Collection2 : _Collection2
    {
    }
    [ComImportAttribute()]
    [GuidAttribute("3CC73BB4-4D12-11D4-9F1B-0000E8205AE0")]
    [CoClassAttribute(typeof(eiCountdownClass))]
    public interface eiCountdown : _eiCountdown, __eiCountdown_Event
    {
    }
    [ComImportAttribute()]
    [GuidAttribute("3CC73BB2-4D12-11D4-9F1B-0000E8205AE0")]
    [CoClassAttribute(typeof(eiTimerClass))]
    public interface eiTimer : _eiTimer, __eiTimer_Event
    {
    }
    [ComEventInterfaceAttribute(typeof(__eiCountdown), typeof(__eiCountdown_EventProvider))]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    [ComVisibleAttribute(false)]
    public interface __eiCountdown_Event
    {
        event __eiCountdown_TimerEventHandler Timer;
    }
    [ComEventInterfaceAttribute(typeof(__eiTimer), typeof(__eiTimer_EventProvider))]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    [ComVisibleAttribute(false)]
    public interface __eiTimer_Event
    {
        event __eiTimer_TimerEventHandler Timer;
    }
    internal sealed partial class __eiCountdown_EventProvider
    {
        // Explicit, because the public add_Timer/remove_Timer methods already take the accessor names.
        event __eiCountdown_TimerEventHandler __eiCountdown_Event.Timer { add { add_Timer(value); } remove { remove_Timer(value); } }
        // Not an override of Object.Finalize (C# forbids one); Dispose calls it. Unadvises every
        // sink still in the list and releases the connection point, as remove_Timer does for the last one.
        public void Finalize()
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    return;
                foreach (__eiCountdown_SinkHelper tmp_SinkHelper in m_aEventSinkHelpers)
                    m_ConnectionPoint.Unadvise(tmp_SinkHelper.m_dwCookie);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
            }
        }
    }
    internal sealed partial class __eiTimer_EventProvider
    {
        event __eiTimer_TimerEventHandler __eiTimer_Event.Timer { add { add_Timer(value); } remove { remove_Timer(value); } }
        public void Finalize()
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    return;
                foreach (__eiTimer_SinkHelper tmp_SinkHelper in m_aEventSinkHelpers)
                    m_ConnectionPoint.Unadvise(tmp_SinkHelper.m_dwCookie);
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
            }
        }
    }
    public partial class eiCountdownClass
    {
        public virtual extern event __eiCountdown_TimerEventHandler Timer;
    }
    public partial class eiTimerClass
    {
        public virtual extern event __eiTimer_TimerEventHandler Timer;
    }
}
