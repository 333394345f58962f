/*
 * Checks three caches. ExpiringCache drops entries after a lifetime given in seconds, reports each
 * removal and runs its factory once under concurrent GetOrAdd calls. CachedValue lets its value
 * lapse after a length counted from the last set. ComputationCache stores results in a dictionary
 * the caller passes in.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Web.Util.Cache;
using Xunit;

namespace WebLinkCommon.Tests
{
    public class CacheTests
    {
        [Fact]
        public void ExpiringCacheDropsAnEntryAfterItsLifetimeAndReportsIt()
        {
            var removed = new List<string>();
            // The callback receives each removed value, which lets the test see that expiry went
            // through it.
            var cache = new ExpiringCache<int, string>(10, v => removed.Add(v));
            cache.Add(1, "one");
            Assert.True(cache.TryGetValue(1, out string value));
            Assert.Equal("one", value);

            // Ten seconds is the shortest lifetime the cache allows.
            Thread.Sleep(TimeSpan.FromSeconds(10.5));

            Assert.False(cache.TryGetValue(1, out value));
            Assert.Equal(0, cache.Count);
            Assert.Equal(new[] { "one" }, removed);
        }

        [Fact]
        public void CachedValueLivesItsLengthAfterTheLastSet()
        {
            // Timeline: "b" is set at 250 ms and read at 500 ms, 250 after that set. It is read
            // again at 1000 ms, 750 after the set and past 400. If the length ran from the first
            // set, the read at 500 would already fail.
            using (var cached = new CachedValue<string>(400))
            {
                cached.Value = "a";
                Thread.Sleep(250);
                // Setting again restarts the lifetime.
                cached.Value = "b";
                Thread.Sleep(250);
                Assert.Equal("b", cached.Value);

                Thread.Sleep(500);
                Assert.Null(cached.Value);
            }
        }

        [Fact]
        public void ExpiringCacheGetOrAddRunsTheFactoryOnceForConcurrentCallers()
        {
            var cache = new ExpiringCache<string, int>(60);
            int calls = 0;
            // All eight callers pass the barrier together, and the factory sleeps 100 ms, so the
            // calls overlap while the key is missing.
            var barrier = new Barrier(8);
            int[] results = Enumerable.Range(0, 8).AsParallel().WithDegreeOfParallelism(8).Select(i =>
            {
                barrier.SignalAndWait();
                return cache.GetOrAdd("k", k => { Interlocked.Increment(ref calls); Thread.Sleep(100); return 42; });
            }).ToArray();

            Assert.All(results, r => Assert.Equal(42, r));
            Assert.Equal(1, calls);
        }

        [Fact]
        public void ComputationCacheKeepsAResultUntilItIsRemoved()
        {
            var results = new Dictionary<string, int>();
            var cache = new ComputationCache<string, int>(results);
            int calls = 0;
            // Each run returns the running count, so the value returned shows how many times the
            // computation ran.
            Func<string, int> compute = k => ++calls;

            Assert.Equal(1, cache.QueryCache("doc", compute));
            Assert.Equal(1, cache.QueryCache("doc", compute));
            Assert.Equal(1, results["doc"]);

            cache.Remove("doc");
            Assert.Equal(2, cache.QueryCache("doc", compute));
        }
    }
}
