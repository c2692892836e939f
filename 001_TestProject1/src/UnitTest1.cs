/*
 * Stress-tests ReadWriteLocker under MSTest. One test nests read and write scopes on a single
 * thread. The other queues 26 thread-pool workers that each run ProcessRandomTest on one shared
 * list guarded by _Lock, plus nine more lockers taken in random read or write mode. Inside each
 * write scope, workers use per-section Interlocked counters to check that only one of them is in
 * that section, and ask the locker whether the current thread holds it. Each worker lowers _IsBusy
 * once, and the runner polls it down to zero before failing on any recorded exception.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using NoHardLockingRWLocker;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
namespace TestProject1
{
    [TestClass]
    public class UnitTest1 : ICloneable
    {
        private TestContext testContextInstance;
        /// <summary>
        /// Count of queued workers not yet finished: raised before queueing and lowered once per
        /// worker, either at the end of ProcessRandomTest or in the catch in StartRandomTest.
        /// </summary>
        private int _IsBusy;
        /// <summary>
        /// Shared list that workers fill with 0..500 and empty again; every access in
        /// ProcessRandomTest happens inside a _Lock scope.
        /// </summary>
        private List<int> _List;
        private ReadWriteLocker _Lock;
        private List<ReadWriteLocker> _Locks;
        /// <summary>
        /// Each of these counters tracks how many workers of this instance are inside one write
        /// section, so a value above 1 seen inside the section means two of them overlapped.
        /// </summary>
        private int _FirstAddWriteCount;
        private int _FirstRemoveWriteCount;
        private int _SecondAddWriteCount;
        private int _SecondRemoveWriteCount;
        private int _FinalRemoveWriteCount;
        /// <summary>
        /// Exception from a failed worker; it is written without locking, so when several workers
        /// fail only one of their exceptions remains.
        /// </summary>
        private Exception _WorkerFailure;
        public UnitTest1()
        {
            _IsBusy = 0;
            _List = new List<int>();
            _Lock = new ReadWriteLocker(true);
            // Nine separate lockers that GetRandomLock takes around the _Lock scopes.
            _Locks = new List<ReadWriteLocker>(new ReadWriteLocker[] { new ReadWriteLocker(true), new ReadWriteLocker(true), new ReadWriteLocker(true), new ReadWriteLocker(true), new ReadWriteLocker(true), new ReadWriteLocker(true), new ReadWriteLocker(true), new ReadWriteLocker(true), new ReadWriteLocker(true) });
        }
        /// <summary>
        /// MSTest assigns this property before running the tests.
        /// </summary>
        public TestContext TestContext
        {
            get
            {
                return testContextInstance;
            }
            set
            {
                testContextInstance = value;
            }
        }
        [TestMethod()]
        public void SimpleTestMethod()
        {
            // None of these single-thread sequences has a second thread to wait on, so each
            // finishing shows that one thread can re-enter _Lock and mix read and write modes
            // without blocking itself; Debug.Fail only runs in DEBUG builds.
            using (_Lock.GetReadLock())
            {
                if (_Lock.IsSuperThreadRunning)
                    Debug.Fail("SuperThread invoked with single thread environment.");
            }
            using (_Lock.GetWriteLock())
            {
                if (_Lock.IsSuperThreadRunning)
                    Debug.Fail("SuperThread invoked with single thread environment.");
            }
            // Write is requested while the same thread still holds read mode on the same locker.
            using (_Lock.GetReadLock())
            using (_Lock.GetWriteLock())
            {
                if (_Lock.IsSuperThreadRunning)
                    Debug.Fail("SuperThread invoked with single thread environment.");
            }
            using (_Lock.GetWriteLock())
            using (_Lock.GetReadLock())
            {
                if (_Lock.IsSuperThreadRunning)
                    Debug.Fail("SuperThread invoked with single thread environment.");
            }
            using (_Lock.GetReadLock())
            using (_Lock.GetWriteLock())
            using (_Lock.GetWriteLock())
            using (_Lock.GetReadLock())
            {
                if (_Lock.IsSuperThreadRunning)
                    Debug.Fail("SuperThread invoked with single thread environment.");
            }
            using (_Lock.GetWriteLock())
            using (_Lock.GetReadLock())
            using (_Lock.GetWriteLock())
            using (_Lock.GetReadLock())
            {
                if (_Lock.IsSuperThreadRunning)
                    Debug.Fail("SuperThread invoked with single thread environment.");
            }
            // Same deep nesting as above without the check; this block only has to complete.
            using (_Lock.GetWriteLock())
            using (_Lock.GetReadLock())
            using (_Lock.GetReadLock())
            using (_Lock.GetWriteLock())
            {
            }
        }
        object ICloneable.Clone()
        {
            return Clone();
        }
        /// <summary>
        /// The constructor gives the clone fresh counters and _IsBusy, then its list and locker
        /// fields are replaced with this instance's, so clones contend on one list and one set of
        /// locks while each counts its own workers.
        /// </summary>
        public UnitTest1 Clone()
        {
            UnitTest1 clone = new UnitTest1();
            clone._List = _List;
            clone._Lock = _Lock;
            clone._Locks = _Locks;
            return clone;
        }
        [TestMethod()]
        public void TestMethod()
        {
            PerformRandomTest();
        }
        public void PerformRandomTestInClonedUnitTest()
        {
            // i runs from 0 to 17, so 18 clones each start one worker.
            int i = 0;
            List<UnitTest1> clones = new List<UnitTest1>();
            do
            {
                // Each clone's workers decrement the clone's own _IsBusy, so the wait loop below
                // waits for every clone's count.
                clones.Add(Clone());
                clones[i].StartRandomTest();
                i += 1;
            }
            while (!(i > 17));
            // The test method returns only once every queued worker has lowered _IsBusy.
            while (clones.Exists(clone => clone._IsBusy > 0))
                Thread.Sleep(500);
            // Waiting has finished, so every clone's failure field is final when it is checked.
            clones.ForEach(clone => clone.AssertNoWorkerFailed());
        }
        public void PerformRandomTest()
        {
            // i runs from 0 to 25, so 26 workers are queued.
            int i = 0;
            do
            {
                StartRandomTest();
                i += 1;
            }
            while (!(i > 25));
            // Polls twice a second until every worker has lowered _IsBusy.
            while (_IsBusy > 0)
                Thread.Sleep(500);
            AssertNoWorkerFailed();
        }
        /// <summary>
        /// A worker that threw has lowered _IsBusy too; its exception fails the test here.
        /// </summary>
        private void AssertNoWorkerFailed()
        {
            if (_WorkerFailure != null)
                Assert.Fail(_WorkerFailure.ToString());
        }
        public void StartRandomTest()
        {
            // Raised before queueing, so the wait loop can't see zero while this worker is still
            // pending.
            Interlocked.Increment(ref _IsBusy);
            ThreadPool.QueueUserWorkItem(context =>
            {
                try
                {
                    ProcessRandomTest(context);
                }
                catch (Exception ex)
                {
                    // Assert.Fail throws, so a failed check in ProcessRandomTest also lands here;
                    // this decrement takes the place of the one at the end of ProcessRandomTest,
                    // which was skipped.
                    _WorkerFailure = ex;
                    Interlocked.Decrement(ref _IsBusy);
                }
            });
        }
        public void ProcessRandomTest(object context)
        {

            // Next(0, 2) yields 0 or 1, so each branch runs about half the time; both branches add
            // 0..500 once and make one removal pass, but they order the read, write and
            // random-lock steps differently.
            if (new Random().Next(0, 2) == 1)
            {
                using (_Lock.GetWriteLock())
                {
                    // Raised after the write lock is held and lowered in finally before it is
                    // released, so it exceeds 1 only if two workers of this instance are in this
                    // section together.
                    Interlocked.Increment(ref _FirstAddWriteCount);
                    try
                    {
                        if (!_Lock.IsCurrentThreadLockedForWriting())
                            Assert.Fail("Current Writing Thead is not this thread.");
                        // i runs from 0 to 500 inclusive, giving 501 adds, with a sleep of 1 or 2
                        // ms after each, so the section stays open long enough for an overlap to
                        // be caught.
                        for (int i = 0; i <= 500; i += 1)
                        {
                            if (_FirstAddWriteCount > 1)
                                Assert.Fail("Multiple threads within a write lock:  " + _FirstAddWriteCount + ".");
                            _List.Add(i);
                            Thread.Sleep(new Random().Next(1, 3));
                        }
                    }
                    finally
                    {
                        Interlocked.Decrement(ref _FirstAddWriteCount);
                    }
                }
                using (_Lock.GetReadLock())
                {
                    if (!_Lock.IsCurrentThreadLockedForReading())
                        Assert.Fail("Current Reading Thead is not this thread.");
                    // The empty loop still enumerates, and a List enumerator throws
                    // InvalidOperationException if the list changes mid-enumeration, so a writer
                    // running during this read scope fails the worker.
                    foreach (int i in _List) { }
                }
                // The nine extra lockers are held across both _Lock scopes, so _Lock is acquired
                // while other lockers are already held.
                using (GetRandomLock())
                {
                    using (_Lock.GetReadLock())
                    {
                        if (!_Lock.IsCurrentThreadLockedForReading())
                            Assert.Fail("Current Reading Thead is not this thread.");
                        foreach (int i in _List) { }
                    }
                    using (_Lock.GetWriteLock())
                    {
                        Interlocked.Increment(ref _FirstRemoveWriteCount);
                        try
                        {
                            if (!_Lock.IsCurrentThreadLockedForWriting())
                                Assert.Fail("Current Writing Thead is not this thread.");
                            for (int i = 0; i <= 500; i += 1)
                            {
                                if (_FirstRemoveWriteCount > 1)
                                    Assert.Fail("Multiple threads within a write lock:  " + _FirstRemoveWriteCount + ".");
                                // List.Remove drops the first matching value and returns false
                                // when there is none; a pass over a list that is already empty
                                // still succeeds, and over a worker's two passes of 501 removals,
                                // only values other workers added are there to find in the second
                                // pass.
                                _List.Remove(i);
                                Thread.Sleep(new Random().Next(1, 3));
                            }
                        }
                        finally
                        {
                            Interlocked.Decrement(ref _FirstRemoveWriteCount);
                        }
                    }
                }
            }
            else
            {
                using (_Lock.GetReadLock())
                {
                    if (!_Lock.IsCurrentThreadLockedForReading())
                        Assert.Fail("Current Reading Thead is not this thread.");
                    foreach (int i in _List) { }
                }
                using (_Lock.GetWriteLock())
                {
                    Interlocked.Increment(ref _SecondAddWriteCount);
                    try
                    {
                        if (!_Lock.IsCurrentThreadLockedForWriting())
                            Assert.Fail("Current Writing Thead is not this thread.");
                        for (int i = 0; i <= 500; i += 1)
                        {
                            if (_SecondAddWriteCount > 1)
                                Assert.Fail("Multiple threads within a write lock:  " + _SecondAddWriteCount + ".");
                            _List.Add(i);
                            Thread.Sleep(new Random().Next(1, 3));
                        }
                    }
                    finally
                    {
                        Interlocked.Decrement(ref _SecondAddWriteCount);
                    }
                }
                using (GetRandomLock())
                {
                    // Here the write removal comes before the read, the reverse of the first
                    // branch.
                    using (_Lock.GetWriteLock())
                    {
                        Interlocked.Increment(ref _SecondRemoveWriteCount);
                        try
                        {
                            if (!_Lock.IsCurrentThreadLockedForWriting())
                                Assert.Fail("Current Writing Thead is not this thread.");
                            for (int i = 0; i <= 500; i += 1)
                            {
                                if (_SecondRemoveWriteCount > 1)
                                    Assert.Fail("Multiple threads within a write lock:  " + _SecondRemoveWriteCount + ".");
                                _List.Remove(i);
                                Thread.Sleep(new Random().Next(1, 3));
                            }
                        }
                        finally
                        {
                            Interlocked.Decrement(ref _SecondRemoveWriteCount);
                        }
                    }
                    using (_Lock.GetReadLock())
                    {
                        if (!_Lock.IsCurrentThreadLockedForReading())
                            Assert.Fail("Current Reading Thead is not this thread.");
                        foreach (int i in _List) { }
                    }
                }
            }
            // _Lock is taken before the nine lockers, the reverse of the order used inside the
            // branches, so workers acquire the same lockers in differing orders.
            using (_Lock.GetWriteLock())
            using (GetRandomLock())
            {
                Interlocked.Increment(ref _FinalRemoveWriteCount);
                try
                {
                    if (!_Lock.IsCurrentThreadLockedForWriting())
                        Assert.Fail("Current Writing Thead is not this thread.");
                    for (int i = 0; i <= 500; i += 1)
                    {
                        if (_FinalRemoveWriteCount > 1)
                            Assert.Fail("Multiple threads within a write lock:  " + _FinalRemoveWriteCount + ".");
                        _List.Remove(i);
                        Thread.Sleep(new Random().Next(1, 3));
                    }
                }
                finally
                {
                    Interlocked.Decrement(ref _FinalRemoveWriteCount);
                }
            }
            // The read check is repeated with the random lockers taken after _Lock.
            using (_Lock.GetReadLock())
            using (GetRandomLock())
            {
                if (!_Lock.IsCurrentThreadLockedForReading())
                    Assert.Fail("Current Reading Thead is not this thread.");
                foreach (int i in _List) { }
            }
            // Reached only when no step threw; the catch in StartRandomTest covers the other path.
            Interlocked.Decrement(ref _IsBusy);
        }
        /// <summary>
        /// Takes each of the nine lockers in _Locks in list order, in read or write mode by coin
        /// flip, and returns them wrapped in a DisposableArray that the callers' using statements
        /// dispose.
        /// </summary>
        public IDisposable GetRandomLock()
        {
            List<IDisposable> locks = new List<IDisposable>();
            // One generator for all nine, since generators made within one clock tick share their
            // seed.
            Random random = new Random();
            foreach (ReadWriteLocker rwl in _Locks)
            {
                if (random.Next(0, 2) == 1)
                    locks.Add(rwl.GetReadLock());
                else
                    locks.Add(rwl.GetWriteLock());
            }
            return new DisposableArray(locks);
        }
    }
}
