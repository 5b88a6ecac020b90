using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

// Shared with MultiNetATLLib.Tests (linked there).
namespace TestKit
{
    /// <summary>
    /// Managed stand-in for a COM event source: a container with one connection point that keeps
    /// the advised sinks by cookie, so a test can call a sink the way the component would.
    /// </summary>
    sealed class FakeConnectionPoint : IConnectionPointContainer, IConnectionPoint
    {
        public readonly SortedDictionary<int, object> Sinks = new SortedDictionary<int, object>();
        public readonly List<Guid> Lookups = new List<Guid>();
        int lastCookie = 100;

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) { Lookups.Add(riid); ppCP = this; }
        public void Advise(object pUnkSink, out int pdwCookie) { Sinks.Add(pdwCookie = ++lastCookie, pUnkSink); }
        // A cookie that was never issued, or is already unadvised, fails as CONNECT_E_NOCONNECTION.
        public void Unadvise(int dwCookie) { if (!Sinks.Remove(dwCookie)) throw new COMException("no connection", unchecked((int)0x80040200)); }
        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotSupportedException();
        public void GetConnectionInterface(out Guid pIID) => throw new NotSupportedException();
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => throw new NotSupportedException();
        public void EnumConnections(out IEnumConnections ppEnum) => throw new NotSupportedException();
    }

    static class Kit
    {
        /// <summary>A handler of any event delegate type; each call logs "tag:arg1,arg2,...".</summary>
        public static Delegate Recorder(Type handlerType, List<string> log, string tag)
        {
            ParameterExpression[] ps = handlerType.GetMethod("Invoke").GetParameters().Select(p => Expression.Parameter(p.ParameterType)).ToArray();
            Expression args = Expression.NewArrayInit(typeof(object), ps.Select(p => Expression.Convert(p, typeof(object))));
            Expression note = Expression.Call(typeof(Kit).GetMethod(nameof(Note), BindingFlags.NonPublic | BindingFlags.Static), Expression.Constant(log), Expression.Constant(tag), args);
            return Expression.Lambda(handlerType, note, ps).Compile();
        }

        static void Note(List<string> log, string tag, object[] args) => log.Add(Logged(tag, args));

        public static string Logged(string tag, object[] args) => tag + ":" + string.Join(",", args);

        /// <summary>Distinct arguments for an event method ("s0", 41, "s2", ...), so a swap shows.</summary>
        public static object[] ArgsFor(MethodInfo raise) => raise.GetParameters().Select((p, i) => p.ParameterType == typeof(int) ? (object)(40 + i) : "s" + i).ToArray();

        /// <summary>Runs an action made through reflection and returns the exception it really threw.</summary>
        public static Exception Thrown(Action action)
        {
            try { action(); }
            catch (TargetInvocationException e) { return e.InnerException; }
            catch (Exception e) { return e; }
            return null;
        }
    }
}
