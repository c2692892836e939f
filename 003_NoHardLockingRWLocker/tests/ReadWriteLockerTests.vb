Imports System.Diagnostics
Imports NoHardLockingRWLocker.ThreadSafeClasses

''' <summary>
''' Each test drives ReadWriteLocker objects from extra threads and bounds every wait with a
''' timeout, so a lock that never frees shows up as a failed assertion instead of a stuck run.
''' </summary>
<TestClass>
Public Class ReadWriteLockerTests

    ''' <summary>
    ''' Returns the started thread so a test can Join it, or drop it when the work ends on its own.
    ''' </summary>
    Private Shared Function Start(ByVal __work As ThreadStart) As Thread
        Dim worker As New Thread(__work)
        worker.Start()
        Return worker
    End Function

    <TestMethod>
    Public Sub ProgramRunsItsWorkersAndEndsOnEnter()
        ' The program runs as a separate process under mono. The path is quoted so that spaces in
        ' it survive.
        Dim info As New ProcessStartInfo("mono", """" & GetType(ReadWriteLocker).Assembly.Location & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Using program As Process = Process.Start(info)
            ' The newline is written before any output is read, which answers the program's wait
            ' for Enter. The output is read to its end before WaitForExit, so a full output pipe
            ' can't hold the child back.
            program.StandardInput.WriteLine()
            Dim output As String = program.StandardOutput.ReadToEnd()
            Assert.IsTrue(program.WaitForExit(120000))
            ' Exactly 52 lines matching "Thread <number> finished" must appear, counted over the
            ' whole output.
            Assert.AreEqual(26 * 2, Text.RegularExpressions.Regex.Matches(output, "Thread \d+ finished").Count)
            StringAssert.Contains(output, "List value 9: ")
            StringAssert.Contains(output, "List1 value 9: ")
            StringAssert.Contains(output, "List2 #1 value 2: ")
            StringAssert.Contains(output, "List2 Repeat #2 value 2: ")
            ' TrimEnd drops the trailing newline so that EndsWith compares the last printed text,
            ' spelled exactly as the program writes it.
            StringAssert.EndsWith(output.TrimEnd(), "Finished! Press any key too continue...")
        End Using
    End Sub

    <TestMethod>
    Public Sub NestedWriteReleaseKeepsOtherWritersOut()
        Dim locker As New ReadWriteLocker(True)
        Dim entered As New ManualResetEvent(False)
        Dim other As Thread
        Using locker.GetWriteLock()
            ' Taking and releasing a nested write lock on the same thread must leave the outer
            ' write lock in force.
            locker.GetWriteLock().Dispose()
            other = Start(Sub()
                              Using locker.GetWriteLock()
                                  entered.Set()
                              End Using
                          End Sub)
            ' A 500 ms window: if the other thread entered, the nested Dispose let it in.
            Assert.IsFalse(entered.WaitOne(500))
            Assert.IsTrue(locker.IsCurrentThreadLockedForWriting())
        End Using
        ' Only the outer release lets the other writer in, within 10 s.
        Assert.IsTrue(entered.WaitOne(10000))
        other.Join()
    End Sub

    <TestMethod>
    Public Sub WriterDoesNotWaitForReadersThatHaveGone()
        Dim locker As New ReadWriteLocker(True)
        ' The reader locks, unlocks and ends before the write begins, so no read is held when the
        ' write is asked for.
        Start(Sub() locker.GetReadLock().Dispose()).Join()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Using locker.GetWriteLock()
            ' A single writer with no waiters must not start the super thread.
            Assert.IsFalse(locker.IsSuperThreadRunning)
            ' The write owner reads without the choice made when every entered thread waits.
            Using locker.GetReadLock()
                Assert.IsFalse(locker.IsSuperThreadRunning)
            End Using
        End Using
        ' Taking the write lock must not wait on the reader that has already left, which the 3 s
        ' bound catches.
        Assert.IsTrue(watch.ElapsedMilliseconds < 3000)
    End Sub

    <TestMethod>
    Public Sub TryLocksWaitWhileAnotherThreadWrites()
        Dim locker As New ReadWriteLocker(True)
        Dim holding As New ManualResetEvent(False)
        Dim release As New ManualResetEvent(False)
        Dim entered As New ManualResetEvent(False)
        Dim writer As Thread = Start(Sub()
                                         Using locker.GetWriteLock()
                                             holding.Set()
                                             release.WaitOne()
                                         End Using
                                     End Sub)
        ' Waits until the write is surely held, so the try-locks below are asked for while it is
        ' in force.
        holding.WaitOne()
        Dim tryer As Thread = Start(Sub()
                                        Using locker.TryGetReadLock()
                                            Using locker.TryGetWriteLock()
                                                entered.Set()
                                            End Using
                                        End Using
                                    End Sub)
        ' TryGetReadLock must block behind another thread's write instead of returning at once.
        Assert.IsFalse(entered.WaitOne(500))
        ' The blocked try-read is counted as one thread waiting on reading.
        Assert.AreEqual(1, locker.WaitingOnReading)
        release.Set()
        Assert.IsTrue(entered.WaitOne(10000))
        writer.Join()
        tryer.Join()
        ' After both threads end, every lock taken, including the nested try-write, has been
        ' released.
        Assert.AreEqual(0, locker.LockCount)
    End Sub

    <TestMethod>
    Public Sub UnlockWithoutLockThrowsAndKeepsCounts()
        Dim locker As New ReadWriteLocker(True)
        locker.LockForReading()
        locker.UnlockForReading()
        ' With the only read already released, a further UnlockForReading throws. So does
        ' UnlockForWriting when no write was ever taken.
        Assert.ThrowsExactly(Of SynchronizationLockException)(Sub() locker.UnlockForReading())
        Assert.ThrowsExactly(Of SynchronizationLockException)(Sub() locker.UnlockForWriting())
        ' A failed unlock must not push the counts below zero or change them at all.
        Assert.AreEqual(0, locker.ReadLockCount)
        Assert.AreEqual(0, locker.WriteLockCount)
        ' The locker stays usable after the failed unlocks.
        locker.LockForWriting()
        locker.UnlockForWriting()
        Assert.AreEqual(0, locker.LockCount)
    End Sub

    <TestMethod>
    Public Sub EventsAndCountsFollowTheHeldLocks()
        Dim locker As New ReadWriteLocker(True)
        Dim seen As New List(Of String)
        ' Each handler records its event, so the sequence shows the order in which they fired.
        AddHandler locker.LockedForReading, Sub() seen.Add("LR")
        AddHandler locker.UnlockedForReading, Sub() seen.Add("UR")
        AddHandler locker.LockedForWriting, Sub() seen.Add("LW")
        AddHandler locker.UnlockedForWriting, Sub() seen.Add("UW")
        Using locker.GetReadLock()
            Assert.IsTrue(locker.IsReading AndAlso locker.IsLocking AndAlso Not locker.IsWriting)
            Using locker.GetWriteLock()
                Assert.IsTrue(locker.IsWriting)
                ' LockCount counts the read and the nested write of the same thread, giving 2.
                Assert.AreEqual(2, locker.LockCount)
            End Using
        End Using
        Assert.IsFalse(locker.IsLocking)
        ' Events nest like the locks: read in, write in, write out, read out.
        CollectionAssert.AreEqual(New String() {"LR", "LW", "UW", "UR"}, seen)
    End Sub

    <TestMethod>
    Public Sub IsThreadSafeChangeWaitsForTheCountsToReachZero()
        Dim locker As New ReadWriteLocker(True)
        Dim reader As Thread
        Using locker.GetWriteLock()
            reader = Start(Sub() locker.GetReadLock().Dispose())
            ' Waits, for at most 10 s, until the reader is blocked behind the held write.
            SpinWait.SpinUntil(Function() locker.WaitingOnReading > 0, 10000)
            locker.IsThreadSafe = False
            ' While a lock is held and a thread waits, the change to IsThreadSafe is held back and
            ' the old value still shows.
            Assert.IsTrue(locker.IsThreadSafe)
        End Using
        reader.Join()
        ' Once the counts reach zero, the held-back False takes effect.
        Assert.IsFalse(locker.IsThreadSafe)
        locker.IsThreadSafe = True
        ' With no lock held, the change applies at once.
        Assert.IsTrue(locker.IsThreadSafe)
        ' A lock held with no one waiting keeps the change back too, and so does Dispose, so
        ' the release still leaves the lock.
        Using locker.GetReadLock()
            locker.IsThreadSafe = False
            Assert.IsTrue(locker.IsThreadSafe)
            locker.IsThreadSafe = True
            locker.Dispose()
            ' Inside the held read, the False request, the True request and Dispose all stay held
            ' back, so True still shows.
            Assert.IsTrue(locker.IsThreadSafe)
        End Using
        Assert.IsFalse(locker.IsCurrentThreadLockedForReading())
        ' After the release, the held read is gone and the locker reports False, the result of the
        ' Dispose that came last.
        Assert.IsFalse(locker.IsThreadSafe)
    End Sub

    <TestMethod>
    Public Sub WokenReaderSeesTheReleasedWriteAndTheLastIsThreadSafeWins()
        Dim locker As New ReadWriteLocker(True)
        ' Eight repeats give a timing race between the woken reader and the pending changes more
        ' chances to show.
        For attempt As Integer = 1 To 8
            Dim reader As Thread
            Dim watch As Stopwatch
            Using locker.GetWriteLock()
                reader = Start(Sub() locker.GetReadLock().Dispose())
                SpinWait.SpinUntil(Function() locker.WaitingOnReading > 0, 10000)
                locker.IsThreadSafe = False
                ' Two opposite requests while the reader waits. Only the last one, True, may take
                ' effect.
                locker.IsThreadSafe = True
                ' Gives any pending change time to act before the write is released.
                Thread.Sleep(300)
                ' Timing starts just before the release, so it measures how long the woken reader
                ' takes to finish.
                watch = Stopwatch.StartNew()
            End Using
            reader.Join()
            Assert.IsTrue(watch.ElapsedMilliseconds < 3000, "try " & attempt & ": " & watch.ElapsedMilliseconds & " ms")
            Assert.IsTrue(locker.IsThreadSafe)
        Next
    End Sub

    <TestMethod>
    Public Sub ThreadsWaitingOnEachOthersLockBothFinish()
        Dim first As New ReadWriteLocker(True)
        Dim second As New ReadWriteLocker(True)
        ' The barrier makes both threads hold their own write lock before either asks for the
        ' other's.
        Dim bothHold As New Barrier(2)
        Dim one As Thread = Start(Sub()
                                      Using first.GetWriteLock()
                                          bothHold.SignalAndWait()
                                          second.GetWriteLock().Dispose()
                                      End Using
                                  End Sub)
        Dim two As Thread = Start(Sub()
                                      Using second.GetWriteLock()
                                          bothHold.SignalAndWait()
                                          first.GetWriteLock().Dispose()
                                      End Using
                                  End Sub)
        ' Each thread waits on the lock the other holds. The test expects both to finish within 30
        ' s, not to block forever.
        Assert.IsTrue(one.Join(30000) AndAlso two.Join(30000))
    End Sub

    <TestMethod>
    Public Sub PriorityThreadIsChosenFirst()
        Dim locker As New ReadWriteLocker(True)
        Dim order As New List(Of String)
        Dim allRead As New Barrier(3)
        Dim upgrade = Function(__name As String, __priority As Boolean) _
            Start(Sub()
                      ' The priority flag is set on each worker before it locks and cleared after
                      ' it finishes.
                      ReadWriteLocker.UseThisThreadAsPriorityThread = __priority
                      Using locker.GetReadLock()
                          allRead.SignalAndWait()
                          ' Staggers the write requests: A asks at once, B once one writer waits,
                          ' C once two wait.
                          SpinWait.SpinUntil(Function() locker.WaitingOnWritingCount >= If(__name = "A", 0, If(__name = "B", 1, 2)))
                          Using locker.GetWriteLock()
                              SyncLock order
                                  order.Add(__name)
                              End SyncLock
                          End Using
                      End Using
                      ReadWriteLocker.UseThisThreadAsPriorityThread = False
                  End Sub)
        ' B is started before A, so thread start order alone can't put A ahead of B.
        Dim workers = {upgrade("B", False), upgrade("A", True), upgrade("C", False)}
        For Each worker In workers
            Assert.IsTrue(worker.Join(30000))
        Next
        ' Only A against B is checked. The list is printed on failure.
        Assert.IsTrue(order.IndexOf("A") < order.IndexOf("B"), String.Join(",", order))
    End Sub

    <TestMethod>
    Public Sub PriorityThreadOutsideTheLockerIsNotChosenForIt()
        Dim locker As New ReadWriteLocker(True)
        Dim elsewhere As New ReadWriteLocker(True)
        Dim holding As New ManualResetEvent(False)
        Dim release As New ManualResetEvent(False)
        Dim priority As Thread = Start(Sub()
                                           ReadWriteLocker.UseThisThreadAsPriorityThread = True
                                           ' The priority thread holds a read on a different
                                           ' locker for the whole test.
                                           Using elsewhere.GetReadLock()
                                               holding.Set()
                                               release.WaitOne()
                                           End Using
                                           ReadWriteLocker.UseThisThreadAsPriorityThread = False
                                       End Sub)
        holding.WaitOne()
        Dim bothRead As New Barrier(2)
        Dim upgrade As ThreadStart = Sub()
                                         Using locker.GetReadLock()
                                             bothRead.SignalAndWait()
                                             ' Both threads hold a read and then ask to write, so
                                             ' each waits on the other's read.
                                             locker.GetWriteLock().Dispose()
                                         End Using
                                     End Sub
        Dim one As Thread = Start(upgrade)
        Dim two As Thread = Start(upgrade)
        ' The join results are captured before the release, so the priority thread can end even
        ' when the joins time out.
        Dim bothDone As Boolean = one.Join(10000) AndAlso two.Join(10000)
        release.Set()
        priority.Join()
        ' A priority thread outside this locker must not be the one chosen for it. Otherwise the
        ' two upgraders would not finish.
        Assert.IsTrue(bothDone)
    End Sub

    <TestMethod>
    Public Sub CurrentThreadChecksAnswerForTheCallingThreadOnly()
        Dim locker As New ReadWriteLocker(True)
        Dim onOther As Boolean() = Nothing
        Using locker.GetReadLock()
            Assert.IsTrue(locker.IsCurrentThreadLockedForReading())
            Assert.IsFalse(locker.IsCurrentThreadLockedForWriting())
            Using locker.GetWriteLock()
                Assert.IsTrue(locker.IsCurrentThreadLockedForWriting())
                ' Asked from another thread, both checks must be False while the main thread holds
                ' a read and a write.
                Start(Sub() onOther = {locker.IsCurrentThreadLockedForReading(), locker.IsCurrentThreadLockedForWriting()}).Join()
            End Using
        End Using
        CollectionAssert.AreEqual(New Boolean() {False, False}, onOther)
        Assert.IsFalse(locker.IsCurrentThreadLockedForReading())
    End Sub

    <TestMethod>
    Public Sub ThreadSafeListIndexerCanBeSetInsideForEach()
        ' The list starts as 3, 0, 1.
        Dim list As New ThreadSafeList(Of Integer)(New Integer() {3, 0, 1}, True)
        Dim index As Integer = 0
        Dim seen As New List(Of Integer)
        ' For Each walks a copy taken under a read lock, so the indexer's write lock inside the
        ' loop does not block.
        For Each item As Integer In list
            list(index) += 10
            seen.Add(item)
            index += 1
        Next
        ' Items come from the copy, so the loop sees the original values, not the raised ones.
        CollectionAssert.AreEqual(New Integer() {3, 0, 1}, seen)
        ' Each item was raised by 10: 3 becomes 13 and 1 becomes 11.
        Assert.AreEqual(13, list(0))
        Assert.AreEqual(11, list(2))
    End Sub

End Class
