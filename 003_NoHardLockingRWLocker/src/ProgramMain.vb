' Runs a console test in which thread-pool workers change shared integer lists under read/write
' locks and print what they see. InitalizeThreads queues 26 pairs of workers and counts each
' pending worker in IsBusy or IsBusy1. It then polls until both counts fall to zero. Each worker
' of a pair runs the same steps on its own lock and list, and both workers also change List2.
Imports System.Threading

Module ProgramMain
    Private Lock As New NoHardLockingRWLocker.ReadWriteLocker(True)
    Private List As New List(Of Integer)(New Integer() {0, 5, 0, 4, 0, 3, 0, 2, 0, 1})
    ''' <summary>
    ''' Number of queued FunctionToRunInMultipleThreads workers that have not finished yet.
    ''' </summary>
    Private IsBusy As Integer

    ''' <summary>
    ''' Lock1, List1 and IsBusy1 repeat the first set for the second worker, and List1 starts with
    ''' the same values.
    ''' </summary>
    Private Lock1 As New NoHardLockingRWLocker.ReadWriteLocker(True)
    Private List1 As New List(Of Integer)(New Integer() {0, 5, 0, 4, 0, 3, 0, 2, 0, 1})
    Private IsBusy1 As Integer

    Private List2 As New ThreadSafeClasses.ThreadSafeList(Of Integer)(New Integer() {3, 0, 1}, True)

    Sub Main()
        ' Call our function
        InitalizeThreads()
    End Sub

    ' Our function
    Public Sub InitalizeThreads()
        ' Loop 26 times
        For i As Integer = 0 To 25

            ' The count goes up before the work item is queued, so the item's decrement can never
            ' come before its increment.
            Interlocked.Increment(IsBusy)
            Interlocked.Increment(IsBusy1)

            ' Assign a thread for our function
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf FunctionToRunInMultipleThreads), i)
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf FunctionToRunInMultipleThreads1), i)
        Next

        ' Wait for all threads to finish
        Do Until (IsBusy <= 0 AndAlso IsBusy1 <= 0)
            Thread.Sleep(500)
        Loop

        Console.WriteLine()
        Console.WriteLine("The last List seen should have numbers which match the last List1.")
        Console.WriteLine()

        ' Finish
        Console.WriteLine("Finished! Press any key too continue...")
        Console.ReadLine()
    End Sub

    ' A function to run inside multiple threads
    Public Sub FunctionToRunInMultipleThreads(ByVal threadContext As Object)
        ' Our thread number
        Dim intThreadNumber As Integer = CInt(threadContext)

        Console.WriteLine("thread {0} started...", intThreadNumber)

        Using (Lock.GetReadLock)

            ' The increments change the list, so they take the write lock as well.
            Using (Lock.GetWriteLock())
                ' Each element gains its own index, so {0,5,0,4,0,3,0,2,0,1} becomes
                ' {0,6,2,7,4,8,6,9,8,10}.
                For i As Integer = 0 To (List.Count - 1)
                    List(i) = (List(i) + i)
                Next
            End Using

            Using (Lock.GetWriteLock())

                ' VB evaluates the To bound once, so only the original elements are copied and the
                ' count doubles (10 to 20), even though Add keeps growing the list.
                For i As Integer = 0 To (List.Count - 1)
                    List.Add(List(i))
                Next

            End Using

        End Using

        Using Lock.GetWriteLock()

            Using (Lock.GetReadLock())

                ' Trims back to the first 10 entries and drops the appended copies, so the net
                ' change from one run is that index i gains i.
                List.RemoveRange(10, (List.Count - 10))

                For i As Integer = 0 To (List.Count - 1)
                    Console.WriteLine("List value {2}: {0}, on thread {1}.", List(i), intThreadNumber, i)
                Next

            End Using

        End Using

        Dim intIndex As Integer = 0

        ' For Each gives no position, so intIndex tracks which element to increment.
        For Each tmpItem As Integer In List2
            ' tmpItem was read before this increment, so the printed value is the one before the
            ' change.
            List2(intIndex) += 1
            Console.WriteLine("List2 #1 value {2}: {0}, on thread {1}.", tmpItem, intThreadNumber, intIndex)
            intIndex += 1
        Next

        intIndex = 0

        ' This second pass prints the values after the increments, and these may include changes
        ' made by workers of either kind.
        For Each tmpItem As Integer In List2
            Console.WriteLine("List2 Repeat #1 value {2}: {0}, on thread {1}.", tmpItem, intThreadNumber, intIndex)
            intIndex += 1
        Next

        Console.WriteLine("Thread {0} finished...", intThreadNumber)

        ' The decrement is the last step, so the wait loop cannot end while this worker is still
        ' printing.
        Interlocked.Decrement(IsBusy)
    End Sub

    ''' <summary>
    ''' Runs the same steps as FunctionToRunInMultipleThreads on Lock1, List1 and IsBusy1, and
    ''' changes the same shared List2.
    ''' </summary>
    Public Sub FunctionToRunInMultipleThreads1(ByVal threadContext As Object)
        ' Our thread number
        Dim intThreadNumber As Integer = CInt(threadContext)

        Console.WriteLine("thread {0} started...", intThreadNumber)

        Using (Lock1.GetReadLock)

            Using (Lock1.GetWriteLock())
                For i As Integer = 0 To (List1.Count - 1)
                    List1(i) = (List1(i) + i)
                Next
            End Using

            Using (Lock1.GetWriteLock())

                For i As Integer = 0 To (List1.Count - 1)
                    List1.Add(List1(i))
                Next

            End Using

        End Using

        Using Lock1.GetWriteLock()

            Using (Lock1.GetReadLock())

                ' Trims List1 back to its first 10 entries, as in the first worker.
                List1.RemoveRange(10, (List1.Count - 10))

                For i As Integer = 0 To (List1.Count - 1)
                    Console.WriteLine("List1 value {2}: {0}, on thread {1}.", List1(i), intThreadNumber, i)
                Next

            End Using

        End Using

        Dim intIndex As Integer = 0

        For Each tmpItem As Integer In List2
            List2(intIndex) += 1
            Console.WriteLine("List2 #2 value {2}: {0}, on thread {1}.", tmpItem, intThreadNumber, intIndex)
            intIndex += 1
        Next

        intIndex = 0

        For Each tmpItem As Integer In List2
            Console.WriteLine("List2 Repeat #2 value {2}: {0}, on thread {1}.", tmpItem, intThreadNumber, intIndex)
            intIndex += 1
        Next

        Console.WriteLine("Thread {0} finished...", intThreadNumber)

        Interlocked.Decrement(IsBusy1)
    End Sub
End Module
