' Runs one background thread that takes event objects one at a time from a mutex-guarded queue and
' lets each event do its own work in Process, reporting back through an AutoResetEvent borrowed
' from a shared pool. StartWorkerThread must run first; after that, PostMonitorMessage appends an
' event under the lock and signals the thread, and WaitForCompletion lets the poster block until
' the event is handled. An event whose Process returns a positive number is held back and queued
' again at the end of the pass, and that number shortens the next wait. Shutdown is itself an
' event: TerminateWorkerThread posts it, and the worker disposes whatever is still queued, sets
' _finished and disposes any registered owners.
Imports System.Timers
Imports System.Threading

Public Class EventWorker
    Implements IDisposable

    ''' <summary>
    ''' Late-bound logger; while it is Nothing, PostMonitorMessage skips its warning.
    ''' </summary>
    Dim log As Object = Nothing
    Protected _disposed As Boolean = False

    ''' <summary>
    ''' Stops the worker only if it was started and has not finished. Exceptions from
    ''' TerminateWorkerThread are swallowed so the object is still marked disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If _disposed Then Exit Sub
        If disposing Then
            If _finished Then
            ElseIf _workerThread Is Nothing Then
            Else
                Try
                    TerminateWorkerThread()
                Catch ex As Exception
                End Try
            End If
        End If
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Builds a fresh lock, queue and signal on every call, so it must run once before any posting.
    ''' The shared pool is created only when the first worker starts. Event constructors draw from
    ''' that pool, so no event can be built before some worker has started.
    ''' </summary>
    Public Sub StartWorkerThread(Optional ByVal tp As ThreadPriority = ThreadPriority.Normal)
        _wtLock = New EventWorkerLock
        If _wtLock Is Nothing Then Exit Sub

        _eventList = New List(Of EventWorkerThreadEvent)
        If _eventList Is Nothing Then Exit Sub

        _autoEvent = New AutoResetEvent(False)
        If _pool Is Nothing Then _pool = New EventWorkerPool

        If _autoEvent Is Nothing Then Exit Sub

        ' The priority is applied before Start, so the thread never runs at the default priority.
        _workerThread = New System.Threading.Thread(AddressOf WorkerThreadMain)
        If _workerThread IsNot Nothing Then
            _workerThread.Priority = tp
            _workerThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the worker was alive and the call came from another thread. It posts
    ''' Shutdown, waits up to 5 s in Join, polls _finished up to 20 times at 100 ms, then drops the
    ''' thread reference. If called on the worker itself, Shutdown is only queued and runs after the
    ''' current event returns. OwnerForDisposal is recorded so the worker disposes it after its loop
    ''' ends.
    ''' </summary>
    Public Function TerminateWorkerThread(Optional ByVal OwnerForDisposal As Object = Nothing) As Boolean
        Dim wait As Integer = 0
        Dim ct As System.Threading.Thread = System.Threading.Thread.CurrentThread
        Dim neverJoined As Object = True

        ' These early exits return the default False: already finished, never started, or no
        ' longer alive.
        If _finished Then Exit Function
        If _workerThread Is Nothing Then Exit Function
        If _workerThread.IsAlive = False Then
            Exit Function
        Else
            If OwnerForDisposal IsNot Nothing Then

                If _parentsForDisposal Is Nothing Then _parentsForDisposal = New List(Of Object)
                _parentsForDisposal.Add(OwnerForDisposal)

            End If

            Dim et As New EventWorkerThreadEventCore(EventWorkerThreadEvent.EventWorkerThreadEventType.Shutdown, Me)
            Try
                PostMonitorMessage(et)
                ' A Join from the worker onto itself could not succeed, because the thread cannot
                ' end while it is waiting on itself.
                If ct.ManagedThreadId <> _workerThread.ManagedThreadId Then
                    _workerThread.Join(5000)
                    ' Example: if Join times out and _finished never turns True, wait counts from
                    ' 0 to 20 and the call gives up after about 5 + 2 seconds.
                    Do While Not _finished AndAlso wait < 20
                        Threading.Thread.Sleep(100)
                        wait += 1
                    Loop
                    If wait = 20 Then
                        Try
                            _workerThread = Nothing
                        Catch ex As Exception
                        Finally
                            _workerThread = Nothing
                        End Try
                    End If
                    _workerThread = Nothing
                    TerminateWorkerThread = True
                Else
                    neverJoined = False
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Each wake takes events from the queue head under the lock, but Process runs outside the
    ''' lock, so posters are not blocked while work is done. A result of 0 or less means the event
    ''' is done: its completion signal is set and the event is disposed. A positive result parks the
    ''' event in eventCompletions until the pass ends.
    ''' </summary>
    Public Sub WorkerThreadMain()
        Dim currentEvent As EventWorkerThreadEvent = Nothing
        Dim eventCompletions As New List(Of EventWorkerThreadEvent)
        Dim ok_to_reset As Object = True
        Dim shutdown_received As Boolean = False
        Dim eventProcessed As Boolean = False
        _finished = False

        Dim nextTimeoutMs As Integer = 5000

        Do While Not _finished
            ' A timeout is not an error: the loop just looks at the queue again. That is how
            ' re-queued events get their next turn when nothing new is posted.
            _autoEvent.WaitOne(nextTimeoutMs, True)
            currentEvent = Nothing
            _wtLock.Lock()
            If _eventList.Count > 0 Then
                currentEvent = _eventList(0)
                _eventList.RemoveAt(0)
            End If
            _wtLock.Unlock()

            ' The wait goes back to 5000 on every wake, so a short delay lasts only if some event
            ' asks for it again in this pass.
            nextTimeoutMs = 5000

            Do While currentEvent IsNot Nothing
                Try
                    If currentEvent IsNot Nothing Then
                        ok_to_reset = True
                        Dim nto As Integer = 0
                        ' Process can set shutdown_received through its ByRef argument.
                        nto = currentEvent.Process(currentEvent, shutdown_received)
                        ' Shutdown takes precedence over a repeat request, so an event that
                        ' returns a positive value during shutdown is not kept.
                        If nto <= 0 OrElse shutdown_received Then
                            ok_to_reset = True
                        Else
                            eventCompletions.Add(currentEvent)
                            ok_to_reset = False
                        End If

                        ' Everything still queued and every parked repeat is disposed under the
                        ' lock. Disposal runs cleanup, which sets each completion signal before
                        ' returning it to the pool. Setting _finished ends both loops and makes
                        ' PostMonitorMessage ignore new posts.
                        If shutdown_received Then
                            _wtLock.Lock()
                            Dim pending As EventWorkerThreadEvent
                            Do While _eventList.Count > 0
                                pending = _eventList(0)
                                _eventList.RemoveAt(0)
                                pending.Dispose()
                            Loop
                            Do While eventCompletions.Count > 0
                                pending = eventCompletions(0)
                                eventCompletions.RemoveAt(0)
                                pending.Dispose()
                            Loop
                            _finished = True
                            _wtLock.Unlock()
                            pending = Nothing
                        End If

                        ' The next wait is the smallest delay any event asked for in this pass. If
                        ' one event returns 200, the wait becomes 200 ms instead of 5000. A finished
                        ' event (0 or less) leaves the wait as it is.
                        If nto > 0 AndAlso nto < nextTimeoutMs Then
                            nextTimeoutMs = nto
                        End If

                        Try
                            ' Repeats are skipped because they are still held in eventCompletions.
                            ' An event whose signal has already been released is neither signalled
                            ' nor disposed here.
                            If currentEvent Is Nothing OrElse Not ok_to_reset Then
                            Else
                                If currentEvent._processedEvent IsNot Nothing Then
                                    currentEvent._processedEvent.Set()
                                    currentEvent.Dispose()
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure while signalling or disposing ends the worker loop after
                            ' this pass.
                            _finished = True
                        End Try
                        currentEvent = Nothing
                    End If
                    ' The inner loop keeps taking events until the queue is empty, so events
                    ' posted during processing are handled in the same pass.
                    _wtLock.Lock()
                    ' Repeats are re-queued only after this pass, so they wait for the next
                    ' wake-up instead of running again at once.
                    If _eventList.Count > 0 Then
                        currentEvent = _eventList(0)
                        _eventList.RemoveAt(0)
                    Else
                        currentEvent = Nothing
                    End If
                    _wtLock.Unlock()
                Catch ex As Exception
                    ' After any other exception the pass stops. Events still queued wait for the
                    ' next wake.
                    currentEvent = Nothing
                Finally

                End Try
            Loop

            ' The repeats of this pass go back into the list for the next wake-up.
            If _finished Then
            Else
                _wtLock.Lock()
                _eventList.AddRange(eventCompletions)
                _wtLock.Unlock()
                eventCompletions.Clear()
            End If

        Loop
        ' Owners registered by TerminateWorkerThread are disposed late-bound, in the order they
        ' were registered. The first failure skips the rest.
        _finished = True
        Try
            If Not _parentsForDisposal Is Nothing Then
                Do While _parentsForDisposal.Count > 0
                    Dim owner As Object = _parentsForDisposal(0)
                    _parentsForDisposal.RemoveAt(0)
                    owner.Dispose()
                    owner = Nothing
                Loop
                _parentsForDisposal = Nothing
            End If
        Catch ex As Exception
        Finally
            Try
                ' Because _finished is already True, Dispose here does not try to terminate; it
                ' only marks the worker disposed. This is skipped when the terminating thread has
                ' already cleared _workerThread.
                If _workerThread Is Nothing Then
                Else
                    Dispose()
                End If
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Posts are ignored once the worker has finished, and Nothing is ignored too. _posted is what
    ''' allows WaitForCompletion to wait. The signal is set after the mutex is released. Several
    ''' posts before a wake collapse into one AutoResetEvent signal, which is enough because each
    ''' wake drains the whole queue.
    ''' </summary>
    Public Sub PostMonitorMessage(ByRef mte As EventWorkerThreadEvent)
        If _finished Then
        ElseIf mte Is Nothing Then
        Else
            _wtLock.Lock()
            _eventList.Add(mte)
            mte._posted = True
            _wtLock.Unlock()
            _autoEvent.Set()
        End If
        ' The warning is written only when a logger exists and the post was rejected.
        If log Is Nothing OrElse (Not _finished AndAlso mte IsNot Nothing) Then
        Else
            log.Add("PostMonitorMessage got event with no worker thread")
        End If
    End Sub

    Private _parentsForDisposal As List(Of Object) = Nothing
    Private _autoEvent As AutoResetEvent = Nothing
    ''' <summary>
    ''' Written by the worker and read by posters, Dispose and TerminateWorkerThread to learn that
    ''' the loop has stopped.
    ''' </summary>
    Private _finished As Boolean = False
    Private _eventList As List(Of EventWorkerThreadEvent) = Nothing
    Private _wtLock As EventWorkerLock = Nothing
    Private _workerThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Shared by every worker; each event takes its completion signal from here when it is
    ''' constructed.
    ''' </summary>
    Shared _pool As EventWorkerPool = Nothing

    ''' <summary>
    ''' Wraps an unnamed Mutex. A Mutex belongs to the thread that took it, so Unlock must run on
    ''' the same thread as Lock, as each use in this file does. After Dispose clears _mutex, Lock
    ''' and Unlock do nothing.
    ''' </summary>
    Public Class EventWorkerLock
        Implements IDisposable
        Private _mutex As System.Threading.Mutex = Nothing

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If _disposed Then Exit Sub
            If disposing Then
                If _mutex IsNot Nothing Then
                    _mutex = Nothing
                End If
            End If
            _disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        Public Sub New()
            MyBase.New()
            _mutex = New System.Threading.Mutex
        End Sub
        Public Sub Lock()
            If _mutex IsNot Nothing Then _mutex.WaitOne()
        End Sub
        Public Sub Unlock()
            If _mutex IsNot Nothing Then _mutex.ReleaseMutex()
        End Sub
        Protected _disposed As Boolean = False
    End Class

    ''' <summary>
    ''' Keeps reusable AutoResetEvents: GetFromPool takes one from the head or creates a new one
    ''' when the list is empty, and ReturnToPool appends one.
    ''' </summary>
    Public Class EventWorkerPool
        Implements IDisposable
        Protected _disposed As Boolean = False

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If _disposed Then Exit Sub
            If disposing Then
                cleanup()
            End If
            _disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private _eventObjects As List(Of AutoResetEvent) = Nothing
        Private _EventPoolLock As Object = Nothing
        Private _epLock As EventWorkerLock = Nothing

        Sub New()
            MyBase.New()
            Dim f As AutoResetEvent = Nothing
            _EventPoolLock = New Object
            _eventObjects = New List(Of AutoResetEvent)
            _epLock = New EventWorkerLock()
            Dim i As Integer = 0
            'always create at least 32
            While i <= 31
                f = New AutoResetEvent(False)
                If f IsNot Nothing Then
                    _eventObjects.Add(f)
                End If
                i += 1
            End While
        End Sub

        ''' <summary>
        ''' Empties the list and disposes the lock. Afterwards GetFromPool returns Nothing because
        ''' _epLock is Nothing. Clearing _EventPoolLock turns a second call into a no-op.
        ''' </summary>
        Public Sub cleanup()
            Dim f As AutoResetEvent = Nothing
            If _EventPoolLock IsNot Nothing Then
                _epLock.Lock()
                Do While _eventObjects.Count > 0
                    f = _eventObjects(0)
                    _eventObjects.RemoveAt(0)
                Loop
                _epLock.Unlock()
                _EventPoolLock = Nothing
                _epLock.Dispose()
                _epLock = Nothing
            End If
        End Sub

        Function GetFromPool() As AutoResetEvent
            Dim f As AutoResetEvent = Nothing
            If _epLock Is Nothing Then Return Nothing
            _epLock.Lock()
            If _eventObjects.Count > 0 Then
                f = _eventObjects(0)
                _eventObjects.RemoveAt(0)
            End If
            _epLock.Unlock()
            If f Is Nothing Then
                f = New Threading.AutoResetEvent(False)
            End If
            Return f
        End Function

        Sub ReturnToPool(ByVal a As AutoResetEvent)
            If a Is Nothing Then
            Else
                ' Set followed by Reset leaves the handle unsignalled, so the next borrower starts
                ' clear.
                a.Set()
                a.Reset()
                _epLock.Lock()
                _eventObjects.Add(a)
                _epLock.Unlock()
            End If
        End Sub

    End Class

    Public Class EventWorkerData
        Public _data As Object
    End Class

    ''' <summary>
    ''' Each instance owns one pooled signal from construction until WaitForCompletion or cleanup
    ''' hands it back.
    ''' </summary>
    Public MustInherit Class EventWorkerThreadEvent
        Implements IDisposable

        Protected _disposed As Boolean = False

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If _disposed Then Exit Sub
            If disposing Then
                cleanup()
            End If
            _disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal type As Object, ByVal obj As Object)
            MyBase.New()
            _processedEvent = _pool.GetFromPool()
            ' When the pool yields Nothing, type, payload and timestamp keep their defaults, so
            ' Process then sees Nothing as _eventType.
            If _processedEvent Is Nothing Then
            Else
                _eventType = type
                _payload = obj
                _timestamp = Now()
            End If
        End Sub

        Public _eventType As Object = Nothing
        Public _payload As Object = Nothing
        Public _processedEvent As AutoResetEvent = Nothing
        Public _posted As Boolean = False
        Public _timestamp As Date

        ''' <summary>
        ''' Returns 0 or less when the event is done, or a positive number of milliseconds to be run
        ''' again on a later pass; setting blnShutdown stops the worker.
        ''' </summary>
        Public MustOverride Function Process(ByVal msg As EventWorkerThreadEvent, Optional ByRef blnShutdown As Boolean = False) As Integer

        ''' <summary>
        ''' Returns False if the event was never posted, if its signal is already gone, or on
        ''' timeout. On success the signal goes back to the pool and is cleared, so a second call
        ''' returns False.
        ''' </summary>
        Function WaitForCompletion(ByVal iTimeout As Integer) As Boolean
            WaitForCompletion = False
            If Not _posted Then Exit Function
            If _processedEvent Is Nothing Then Exit Function
            If Not _processedEvent.WaitOne(iTimeout) Then Exit Function
            _pool.ReturnToPool(_processedEvent)
            _processedEvent = Nothing
            WaitForCompletion = True
        End Function

        Enum EventWorkerThreadEventType
            Null
            Shutdown
        End Enum

        ''' <summary>
        ''' The signal is set before it goes back to the pool, then type and payload are released.
        ''' </summary>
        Sub cleanup()
            If _processedEvent Is Nothing Then
            Else
                _processedEvent.Set()
                _pool.ReturnToPool(_processedEvent)
                _processedEvent = Nothing
            End If
            _eventType = Nothing
            _payload = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Handles only Null and Shutdown, and both return 0, so each runs once and is then signalled
    ''' and disposed.
    ''' </summary>
    Class EventWorkerThreadEventCore
        Inherits EventWorkerThreadEvent
        Sub New(ByVal obj As Object, ByVal data As Object)
            MyBase.New(obj, data)
        End Sub
        Public Overrides Function Process(msg As EventWorkerThreadEvent, Optional ByRef blnShutdown As Boolean = False) As Integer
            Select Case msg._eventType
                Case EventWorkerThreadEventType.Null
                Case EventWorkerThreadEventType.Shutdown
                    blnShutdown = True
            End Select
            Process = 0
        End Function
    End Class
End Class
