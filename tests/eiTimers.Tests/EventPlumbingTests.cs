using System;
using System.Collections.Generic;
using System.Reflection;
using TestKit;
using Xunit;

namespace eiTimers.Tests
{
    /// <summary>
    /// The managed event plumbing of both coclasses (event provider + sink helper) against a fake
    /// connection point container. Provider cases run for __eiTimer and for __eiCountdown.
    /// </summary>
    public class EventPlumbingTests
    {
        /// <summary>
        /// The __&lt;name&gt;_EventProvider on a fake container, its Timer event reached through
        /// __&lt;name&gt;_Event, and sinks called through the source interface __&lt;name&gt;.
        /// </summary>
        sealed class Rig
        {
            public readonly FakeConnectionPoint Cp = new FakeConnectionPoint();
            public readonly List<string> Log = new List<string>();
            public readonly IDisposable Provider;
            public readonly object[] Args;
            public readonly Type Source, Helper;
            readonly EventInfo timer;
            readonly MethodInfo raise;

            public Rig(string name)
            {
                Func<string, Type> type = suffix => typeof(__eiTimer).Assembly.GetType("eiTimers.__" + name + suffix, true);
                Provider = (IDisposable)Activator.CreateInstance(type("_EventProvider"), Cp);
                timer = type("_Event").GetEvent("Timer");
                Source = type("");
                Helper = type("_SinkHelper");
                raise = Source.GetMethod("Timer");
                Args = Kit.ArgsFor(raise);
            }

            public Delegate Handler(string tag) => Kit.Recorder(timer.EventHandlerType, Log, tag);
            public void Add(Delegate h) => timer.AddEventHandler(Provider, h);
            public void Remove(Delegate h) => timer.RemoveEventHandler(Provider, h);
            public void Fire(int cookie) => raise.Invoke(Cp.Sinks[cookie], Args);
        }

        [Theory, InlineData("eiTimer"), InlineData("eiCountdown")]
        public void Each_handler_gets_its_own_advised_sink_whose_calls_reach_only_it(string name)
        {
            var rig = new Rig(name);
            rig.Add(rig.Handler("a"));
            rig.Add(rig.Handler("b"));

            Assert.Equal(new[] { rig.Source.GUID }, rig.Cp.Lookups);
            Assert.Equal(new[] { 101, 102 }, rig.Cp.Sinks.Keys);
            Assert.All(rig.Cp.Sinks.Values, sink => Assert.IsType(rig.Helper, sink));
            rig.Fire(102);
            Assert.Equal(new[] { Kit.Logged("b", rig.Args) }, rig.Log);
        }

        [Theory, InlineData("eiTimer"), InlineData("eiCountdown")]
        public void Removing_a_handler_unadvises_its_own_cookie(string name)
        {
            var rig = new Rig(name);
            Delegate a = rig.Handler("a"), b = rig.Handler("b");
            rig.Add(a);
            rig.Add(b);

            rig.Remove(a);
            Assert.Equal(new[] { 102 }, rig.Cp.Sinks.Keys);
            rig.Fire(102);
            Assert.Equal(new[] { Kit.Logged("b", rig.Args) }, rig.Log);

            // The last one is unadvised too, but the release that follows is
            // Marshal.ReleaseComObject, which rejects a managed connection point (ArgumentException
            // under Mono and .NET). The provider then keeps it, so the re-lookup on the next add
            // cannot be reached with a managed container.
            Assert.IsType<ArgumentException>(Kit.Thrown(() => rig.Remove(b)));
            Assert.Empty(rig.Cp.Sinks);
        }

        [Theory, InlineData("eiTimer"), InlineData("eiCountdown")]
        public void Dispose_unadvises_every_sink_left(string name)
        {
            var rig = new Rig(name);
            rig.Provider.Dispose(); // nothing advised: no lookup and nothing to release
            Assert.Empty(rig.Cp.Lookups);
            rig.Add(rig.Handler("a"));
            rig.Add(rig.Handler("b"));

            // Unadvises both, then Marshal.ReleaseComObject rejects the managed fake (see above).
            Assert.IsType<ArgumentException>(Kit.Thrown(rig.Provider.Dispose));
            Assert.Empty(rig.Cp.Sinks);
        }

        [Fact]
        public void Sink_helpers_hand_the_tick_on_and_ignore_it_with_no_handler()
        {
            var timer = new __eiTimer_SinkHelper();
            timer.Timer(5);
            int? milliseconds = null;
            timer.m_TimerDelegate = ms => milliseconds = ms;
            timer.Timer(42);
            Assert.Equal(42, milliseconds);

            var countdown = new __eiCountdown_SinkHelper();
            countdown.Timer();
            int ticks = 0;
            countdown.m_TimerDelegate = () => ticks++;
            countdown.Timer();
            Assert.Equal(1, ticks);
        }
    }
}
