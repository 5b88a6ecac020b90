using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using TestKit;
using Xunit;

namespace MultiNetATLLib.Tests
{
    /// <summary>
    /// The managed event plumbing of PublicNetworkConnection (event provider + sink helper)
    /// against a fake connection point container, for each of the 15 events.
    /// </summary>
    public class EventPlumbingTests
    {
        public static IEnumerable<object[]> Events => typeof(_IPublicNetworkConnectionEvents).GetMethods().Select(m => new object[] { m.Name });

        static EventInfo Event(string name) => typeof(_IPublicNetworkConnectionEvents_Event).GetEvent(name);
        static MethodInfo Raise(string name) => typeof(_IPublicNetworkConnectionEvents).GetMethod(name);

        [Theory, MemberData(nameof(Events))]
        public void Each_event_advises_per_handler_reaches_only_that_handler_and_unadvises_its_own_cookie(string name)
        {
            var cp = new FakeConnectionPoint();
            var log = new List<string>();
            var provider = new _IPublicNetworkConnectionEvents_EventProvider(cp);
            EventInfo other = Event(name == "Online" ? "GotFriendlyName" : "Online"), ev = Event(name);
            other.AddEventHandler(provider, Kit.Recorder(other.EventHandlerType, log, "other"));
            Delegate a = Kit.Recorder(ev.EventHandlerType, log, "a"), b = Kit.Recorder(ev.EventHandlerType, log, "b");
            ev.AddEventHandler(provider, a);
            ev.AddEventHandler(provider, b);

            Assert.Equal(new[] { typeof(_IPublicNetworkConnectionEvents).GUID }, cp.Lookups);
            Assert.Equal(new[] { 101, 102, 103 }, cp.Sinks.Keys);
            Assert.All(cp.Sinks.Values, sink => Assert.IsType<_IPublicNetworkConnectionEvents_SinkHelper>(sink));
            object[] args = Kit.ArgsFor(Raise(name));
            Raise(name).Invoke(cp.Sinks[101], args); // the other event's sink has no handler for this one
            Raise(name).Invoke(cp.Sinks[103], args);
            Assert.Equal(new[] { Kit.Logged("b", args) }, log);

            // The other event's helper comes first in the list; remove must skip it.
            ev.RemoveEventHandler(provider, b);
            Assert.Equal(new[] { 101, 102 }, cp.Sinks.Keys);
        }

        [Fact]
        public void Removing_the_last_handler_unadvises_it_then_hits_ReleaseComObject()
        {
            var cp = new FakeConnectionPoint();
            _IPublicNetworkConnectionEvents_Event events = new _IPublicNetworkConnectionEvents_EventProvider(cp);
            _IPublicNetworkConnectionEvents_LostConnectionEventHandler handler = reason => { };
            events.LostConnection += handler;

            // Marshal.ReleaseComObject rejects a managed connection point (ArgumentException under
            // Mono and .NET), so the provider keeps it and the re-lookup on the next add cannot be
            // reached with a managed container.
            Assert.Throws<ArgumentException>(() => events.LostConnection -= handler);
            Assert.Empty(cp.Sinks);
        }

        [Fact]
        public void Dispose_unadvises_every_sink_left()
        {
            var cp = new FakeConnectionPoint();
            var provider = new _IPublicNetworkConnectionEvents_EventProvider(cp);
            provider.Dispose(); // nothing advised: no lookup and nothing to release
            Assert.Empty(cp.Lookups);
            foreach (EventInfo ev in typeof(_IPublicNetworkConnectionEvents_Event).GetEvents())
                ev.AddEventHandler(provider, Kit.Recorder(ev.EventHandlerType, new List<string>(), ev.Name));
            Assert.Equal(15, cp.Sinks.Count);

            // Unadvises all, then Marshal.ReleaseComObject rejects the managed fake (see above).
            Assert.Throws<ArgumentException>(() => provider.Dispose());
            Assert.Empty(cp.Sinks);
        }

        [Theory, MemberData(nameof(Events))]
        public void Sink_helper_hands_the_event_on_with_its_arguments_in_order_and_ignores_it_with_no_handler(string name)
        {
            var log = new List<string>();
            var sink = new _IPublicNetworkConnectionEvents_SinkHelper();
            object[] args = Kit.ArgsFor(Raise(name));
            Raise(name).Invoke(sink, args);
            FieldInfo slot = sink.GetType().GetField("m_" + name + "Delegate");
            slot.SetValue(sink, Kit.Recorder(slot.FieldType, log, name));
            Raise(name).Invoke(sink, args);
            Assert.Equal(new[] { Kit.Logged(name, args) }, log);
        }
    }
}
