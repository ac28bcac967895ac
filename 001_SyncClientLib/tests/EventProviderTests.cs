using System;
using System.Collections.Generic;
using System.Runtime.InteropServices.ComTypes;
using SyncClientLib;
using Xunit;

namespace SyncClientLib.Tests
{
    public class EventProviderTests
    {
        private class TestConnectionPoint : IConnectionPoint
        {
            public readonly Dictionary<int, _IRAClientEvents> Sinks = new Dictionary<int, _IRAClientEvents>();
            private int nextCookie = 100;

            public void Advise(object pUnkSink, out int pdwCookie)
            {
                pdwCookie = nextCookie++;
                Sinks.Add(pdwCookie, (_IRAClientEvents)pUnkSink);
            }

            public void Unadvise(int dwCookie)
            {
                if (!Sinks.Remove(dwCookie)) throw new ArgumentException("unknown cookie");
            }

            public void Raise(State state, string message)
            {
                foreach (var sink in new List<_IRAClientEvents>(Sinks.Values))
                    sink.Progress(state, message, "a.qbw", 10, 20);
            }

            public void GetConnectionInterface(out Guid pIID) { throw new NotImplementedException(); }
            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { throw new NotImplementedException(); }
            public void EnumConnections(out IEnumConnections ppEnum) { throw new NotImplementedException(); }
        }

        private class TestContainer : IConnectionPointContainer
        {
            public readonly TestConnectionPoint Point = new TestConnectionPoint();
            public Guid AskedFor;

            public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
            {
                AskedFor = riid;
                ppCP = Point;
            }

            public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotImplementedException(); }
        }

        [Fact]
        public void HandlersGetEventsThroughTheirSinksAndDisposeUnadvisesTheRest()
        {
            var container = new TestContainer();
            var provider = new _IRAClientEvents_EventProvider(container);
            var seenByFirst = new List<string>();
            var seenBySecond = new List<string>();
            _IRAClientEvents_ProgressEventHandler first = (s, m, f, b, t) => seenByFirst.Add(s + ":" + m + ":" + b + "/" + t);
            _IRAClientEvents_ProgressEventHandler second = (s, m, f, b, t) => seenBySecond.Add(s + ":" + m);

            provider.Progress += first;
            provider.Progress += second;
            Assert.Equal(typeof(_IRAClientEvents).GUID, container.AskedFor);
            Assert.Equal(2, container.Point.Sinks.Count);

            container.Point.Raise(State.stateComplete, "done");
            Assert.Equal(new[] { "stateComplete:done:10/20" }, seenByFirst);
            Assert.Equal(new[] { "stateComplete:done" }, seenBySecond);

            provider.Progress -= first;
            Assert.Single(container.Point.Sinks);
            container.Point.Raise(State.stateError, "failed");
            Assert.Single(seenByFirst);
            Assert.Equal(2, seenBySecond.Count);

            provider.Dispose();
            Assert.Empty(container.Point.Sinks);
        }
    }
}
