' Hosts a single-instance WCF service that queues activity requests and runs them on a small pool
' of background worker threads, each running its task inside a private AppDomain that it unloads
' and rebuilds after every task. Each Enqueue method builds a RunActivityTask through
' ProfileProxy, stores it in _tasks under its Id, adds it to _taskQueue for the workers and
' returns an ActivityTask view of it. Clients register duplex callback channels; the public
' OnActivity methods raise a local event and then push the same notification to every registered
' callback, dropping callbacks that throw. Start creates the cancellation source before spawning
' workers and opens the host last, while Terminate reverses this: close the host, cancel, then
' join the workers.
Imports System.ServiceModel
Imports System.Collections.Concurrent
Imports SolbeLia.CustomWorks.Application
Imports System.Threading
Imports SolbeLia.CustomWorks.ActivityService.Interfaces
Namespace SolbeLia.CustomWorks.ActivityService
''' <summary>
''' The host is built around this existing object, which WCF only accepts in Single mode, so every
''' client call shares these fields concurrently; that is why the collections below are concurrent
''' ones.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class WorkflowActivityService
    Implements IWorkflowActivityService, IDisposable

    ''' <summary>
    ''' Created by Start and cancelled, disposed and set to Nothing by Terminate; workers poll it to
    ''' know when to stop, and Nothing means the service is stopped.
    ''' </summary>
    Private _cts As CancellationTokenSource
    Private _host As ServiceHost

    Private _usageRecorderSession As IDisposable
    ''' <summary>
    ''' Callback channels keyed by the id handed out by RegisterListener; entries leave on
    ''' UnregisterListener or when a broadcast to that channel throws.
    ''' </summary>
    Private ReadOnly _callbacks As New ConcurrentDictionary(Of Guid, ICallback)
    ''' <summary>
    ''' Every enqueued task stays here until DeleteActivity removes it; workers never remove
    ''' finished tasks, so GetTasks and GetTaskState still report them.
    ''' </summary>
    Private ReadOnly _tasks As New ConcurrentDictionary(Of Guid, RunActivityTask)
    ''' <summary>
    ''' Producer-consumer queue: the Enqueue methods add, and each worker takes with a 100 ms
    ''' timeout so it can recheck cancellation while idle.
    ''' </summary>
    Private ReadOnly _taskQueue As New BlockingCollection(Of RunActivityTask)
    ''' <summary>
    ''' Workers started by Start; Terminate joins each thread in this list.
    ''' </summary>
    Private ReadOnly _threads As New List(Of Thread)

    Event ProfileLoaded(sender As Object, e As ProfileLoadedEventArgs)
    Event ActivityEnqueued(sender As Object, e As ActivityEnqueuedEventArgs)
    Event ProcessingActivityStarted(sender As Object, e As ProcessingActivityEventArgs)
    Event ProcessingActivityCompleted(sender As Object, e As ProcessingActivityEventArgs)
    Event ProcessingActivityAborted(sender As Object, e As ProcessingActivityEventArgs)
    Event ProcessingActivityFailed(sender As Object, e As ProcessingActivityFailedEventArgs)
    Event ProcessingActivityProgress(sender As Object, e As ProcessingActivityProgressEventArgs)

    ''' <summary>
    ''' True only between Start and Terminate, because Terminate sets _cts to Nothing after
    ''' cancelling it.
    ''' </summary>
    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return _cts IsNot Nothing AndAlso Not _cts.IsCancellationRequested
        End Get
    End Property

    ''' <summary>
    ''' These raisers fire their events synchronously on the calling thread, so a slow handler
    ''' delays the caller.
    ''' </summary>
    Protected Sub OnProfileLoaded(e As ProfileLoadedEventArgs)
        RaiseEvent ProfileLoaded(Me, e)
    End Sub

    Protected Sub OnActivityEnqueued(e As ActivityEnqueuedEventArgs)
        RaiseEvent ActivityEnqueued(Me, e)
    End Sub

    Protected Sub OnProcessingActivityStarted(e As ProcessingActivityEventArgs)
        RaiseEvent ProcessingActivityStarted(Me, e)
    End Sub

    Protected Sub OnProcessingActivityCompleted(e As ProcessingActivityEventArgs)
        RaiseEvent ProcessingActivityCompleted(Me, e)
    End Sub

    Protected Sub OnProcessingActivityAborted(e As ProcessingActivityEventArgs)
        RaiseEvent ProcessingActivityAborted(Me, e)
    End Sub

    Protected Sub OnProcessingActivityFailed(e As ProcessingActivityFailedEventArgs)
        RaiseEvent ProcessingActivityFailed(Me, e)
    End Sub

    Protected Sub OnProcessingActivityProgress(e As ProcessingActivityProgressEventArgs)
        RaiseEvent ProcessingActivityProgress(Me, e)
    End Sub

    ''' <summary>
    ''' Calling Start again first runs Terminate, so the host and workers are rebuilt rather than
    ''' duplicated.
    ''' </summary>
    Public Sub [Start]()
        ' If the service is already running, terminate it to start over
        Terminate()

        ' Worker count is the smaller of the setting and the processor count, e.g. a setting of 8
        ' on a 4-core machine gives 4 workers and a setting of 2 gives 2; a setting of 0 or less
        ' starts no workers, and queued tasks then wait. IIf returns Object, so the loop bound is
        ' converted at run time.
        Dim threadCount = IIf(My.Settings.WorkerThreads > Environment.ProcessorCount, Environment.ProcessorCount, My.Settings.WorkerThreads)

        ' The workers read the token source, so it exists before they start.
        _cts = New CancellationTokenSource()

        For i = 1 To threadCount
            Dim t As Thread = New Thread(AddressOf Me.ProcessActivities)
            ' Background threads do not keep the process alive if it exits without calling
            ' Terminate.
            t.IsBackground = True
            t.Name = "Worker thread " & i.ToString
            _threads.Add(t)
            t.Start()
        Next

        ' Start the service host
        ' find the sections in the config file
        Dim sectionGroup As System.ServiceModel.Configuration.ServiceModelSectionGroup
        Dim configuration As System.Configuration.Configuration
        configuration =
          System.Configuration.ConfigurationManager.OpenExeConfiguration(
            System.Configuration.ConfigurationUserLevel.None)

        sectionGroup =
          System.ServiceModel.Configuration.ServiceModelSectionGroup.
            GetSectionGroup(configuration)

        ' Endpoints and bindings for this host come from the application configuration file.
        _host = New ServiceHost(Me)
        AddHandler _host.Opened, Sub(sender, e) Trace.TraceInformation($"Service host opened.")
        AddHandler _host.Faulted, Sub(sender, e) Trace.TraceError($"Service host has faulted.")
        ' Opening last means no client request can arrive before the workers are running.
        _host.Open()
    End Sub

    ''' <summary>
    ''' Also safe before any Start, since both fields are checked for Nothing. The host closes first
    ''' so no new requests arrive, then cancellation stops the workers: an idle worker notices
    ''' within about 100 ms, and a busy one after task.Run returns.
    ''' </summary>
    Public Sub Terminate()
        If _host IsNot Nothing Then
            _host.Close()
            _host = Nothing
        End If

        If _cts IsNot Nothing Then
            _cts.Cancel()

            For Each t As Thread In _threads
                ' Each worker gets up to 10 seconds, so shutdown can wait 10 seconds per stuck
                ' thread; a thread that times out is only logged, not stopped.
                If t.IsAlive AndAlso Not t.Join(New TimeSpan(0, 0, 10)) Then
                    Trace.TraceError($"Timeout occured while trying to stop worker thread {t.Name}")
                End If
            Next

            _cts.Dispose()
            _cts = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Must be called inside a duplex WCF operation, since it reads the callback channel from
    ''' OperationContext.Current; any failure there is caught and reported as Guid.Empty, which
    ''' callers should treat as not registered.
    ''' </summary>
    Public Function RegisterListener() As Guid Implements IWorkflowActivityService.RegisterListener
        Try
            ' Generate an id for the new listner
            Dim id = Guid.NewGuid()

            ' Get the client's callback interface
            Dim callback = OperationContext.Current.GetCallbackChannel(Of ICallback)()

            ' Add the event listener
            If _callbacks.TryAdd(id, callback) Then
                Trace.TraceInformation("Registered new event listener " + id.ToString, Me.GetType.Name)
                Return id
            Else
                Trace.TraceInformation("Failed to register event listener.", Me.GetType.Name)
                Return Guid.Empty
            End If
        Catch ex As Exception
            Trace.TraceError("Failed to register service listener: " & ex.Message)
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns False for an unknown id; the error branch is reached only if another thread removes
    ''' the id between ContainsKey and TryRemove.
    ''' </summary>
    Public Function UnregisterListener(id As Guid) As Boolean Implements IWorkflowActivityService.UnregisterListener
        Trace.TraceInformation($"Unregistering event listener {id.ToString} ", Me.GetType.Name)

        If _callbacks.ContainsKey(id) Then
            Dim callback As ICallback = Nothing
            If _callbacks.TryRemove(id, callback) Then
                Return True
            Else
                Trace.TraceError("Failed to unregister event listener.", Me.GetType.Name)
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Any failure while loading the profile or creating the task is logged and Nothing is
    ''' returned, so callers must check for Nothing. The task goes into _tasks before the queue so
    ''' that, once a worker takes it, GetTask and AbortActivity can already find it.
    ''' ActivityEnqueued is raised after queuing, so a fast worker may report the start before this
    ''' event fires.
    ''' </summary>
    Public Function EnqueueActivity(profilePath As String, activityRef As String, args As Dictionary(Of String, String)) As ActivityTask Implements IWorkflowActivityService.EnqueueActivity
        Trace.TraceInformation($"Enqueuing activity.", Me.GetType.Name)

        Try
            Dim p As New ProfileProxy(Me, profilePath)
            Dim task As RunActivityTask = p.CreateTask(activityRef, args)

            If _tasks.TryAdd(task.Id, task) Then
                _taskQueue.Add(task)
                Dim t = New ActivityTask(task)
                OnActivityEnqueued(New ActivityEnqueuedEventArgs(t))
                Return t
            Else
                Trace.TraceError($"Failed to enqueue activity.", Me.GetType.Name)
            End If
        Catch ex As Exception
            Trace.TraceError($"Failed to enqueue activity: {ex.Message}.", Me.GetType.Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as EnqueueActivity, with the task built by CreateCommandTask.
    ''' </summary>
    Public Function EnqueueCommand(profilePath As String, commandId As String, data As IEnumerable(Of CommandData)) As ActivityTask Implements IWorkflowActivityService.EnqueueCommand
        Trace.TraceInformation($"Enqueuing epdm command.", Me.GetType.Name)

        Try
            Dim p As New ProfileProxy(Me, profilePath)
            Dim task As RunActivityTask = p.CreateCommandTask(commandId, data)

            If _tasks.TryAdd(task.Id, task) Then
                _taskQueue.Add(task)
                Dim t = New ActivityTask(task)
                OnActivityEnqueued(New ActivityEnqueuedEventArgs(t))
                Return t
            Else
                Trace.TraceError($"Failed to enqueue epdm command.", Me.GetType.Name)
            End If
        Catch ex As Exception
            Trace.TraceError($"Failed to enqueue epdm command: {ex.Message}.", Me.GetType.Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as EnqueueActivity, with the task built by CreateCardButtonTask.
    ''' </summary>
    Public Function EnqueueCardButton(profilePath As String, cardButtonId As String, data As IEnumerable(Of CommandData)) As ActivityTask Implements IWorkflowActivityService.EnqueueCardButton
        Trace.TraceInformation($"Enqueuing epdm card button.", Me.GetType.Name)

        Try
            Dim p As New ProfileProxy(Me, profilePath)
            Dim task As RunActivityTask = p.CreateCardButtonTask(cardButtonId, data)

            If _tasks.TryAdd(task.Id, task) Then
                _taskQueue.Add(task)
                Dim t = New ActivityTask(task)
                OnActivityEnqueued(New ActivityEnqueuedEventArgs(t))
                Return t
            Else
                Trace.TraceError($"Failed to enqueue epdm card button.", Me.GetType.Name)
            End If
        Catch ex As Exception
            Trace.TraceError($"Failed to enqueue epdm card button: {ex.Message}.", Me.GetType.Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as EnqueueActivity, with the task built by CreateHookTask.
    ''' </summary>
    Public Function EnqueueHook(profilePath As String, hookId As String, data As IEnumerable(Of CommandData)) As ActivityTask Implements IWorkflowActivityService.EnqueueHook
        Trace.TraceInformation($"Enqueuing epdm hook.", Me.GetType.Name)

        Try
            Dim p As New ProfileProxy(Me, profilePath)
            Dim task As RunActivityTask = p.CreateHookTask(hookId, data)

            If _tasks.TryAdd(task.Id, task) Then
                _taskQueue.Add(task)
                Dim t = New ActivityTask(task)
                OnActivityEnqueued(New ActivityEnqueuedEventArgs(t))
                Return t
            Else
                Trace.TraceError($"Failed to enqueue epdm hook.", Me.GetType.Name)
            End If
        Catch ex As Exception
            Trace.TraceError($"Failed to enqueue epdm hook: {ex.Message}.", Me.GetType.Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as EnqueueActivity, with the task built by CreateTaskLaunchTask.
    ''' </summary>
    Public Function EnqueueTaskLaunch(profilePath As String, taskId As String, data As IEnumerable(Of CommandData)) As ActivityTask Implements IWorkflowActivityService.EnqueueTaskLaunch
        Trace.TraceInformation($"Enqueuing epdm task launch.", Me.GetType.Name)

        Try
            Dim p As New ProfileProxy(Me, profilePath)
            Dim task As RunActivityTask = p.CreateTaskLaunchTask(taskId, data)

            If _tasks.TryAdd(task.Id, task) Then
                _taskQueue.Add(task)
                Dim t = New ActivityTask(task)
                OnActivityEnqueued(New ActivityEnqueuedEventArgs(t))
                Return t
            Else
                Trace.TraceError($"Failed to enqueue epdm task launch.", Me.GetType.Name)
            End If
        Catch ex As Exception
            Trace.TraceError($"Failed to enqueue epdm task launch: {ex.Message}.", Me.GetType.Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as EnqueueActivity; the variables dictionary is handed to CreateTaskRunTask along
    ''' with the data.
    ''' </summary>
    Public Function EnqueueTaskRun(profilePath As String, taskId As String, data As IEnumerable(Of CommandData), variables As Dictionary(Of String, String)) As ActivityTask Implements IWorkflowActivityService.EnqueueTaskRun
        Trace.TraceInformation($"Enqueuing epdm task run.", Me.GetType.Name)

        Try
            Dim p As New ProfileProxy(Me, profilePath)
            Dim task As RunActivityTask = p.CreateTaskRunTask(taskId, data, variables)

            If _tasks.TryAdd(task.Id, task) Then
                _taskQueue.Add(task)
                Dim t = New ActivityTask(task)
                OnActivityEnqueued(New ActivityEnqueuedEventArgs(t))
                Return t
            Else
                Trace.TraceError($"Failed to enqueue epdm task run.", Me.GetType.Name)
            End If
        Catch ex As Exception
            Trace.TraceError($"Failed to enqueue epdm task run: {ex.Message}.", Me.GetType.Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Ids never enqueued, or removed by DeleteActivity, report NotFound instead of failing.
    ''' </summary>
    Public Function GetTaskState(taskId As Guid) As ActivityState Implements IWorkflowActivityService.GetTaskState
        Dim task As RunActivityTask = GetTask(taskId)

        If task Is Nothing Then
            Return ActivityState.NotFound
        Else
            Return task.State
        End If
    End Function

    ''' <summary>
    ''' Values is a snapshot of the dictionary, and the projection to ActivityTask is lazy, built
    ''' when the caller enumerates the result.
    ''' </summary>
    Public Function GetTasks() As IEnumerable(Of ActivityTask) Implements IWorkflowActivityService.GetTasks
        Return _tasks.Values.Select(Function(t) New ActivityTask(t))
    End Function

    ''' <summary>
    ''' ProfileLoaded is raised before the load is attempted, so it fires even when loading fails
    ''' and Nothing is returned.
    ''' </summary>
    Public Function LoadProfile(profilePath As String) As Profile Implements IWorkflowActivityService.LoadProfile
        ' Send the event that a profile is being loaded
        OnProfileLoaded(New ProfileLoadedEventArgs(profilePath))

        Try
            Dim p As New ProfileProxy(Me, profilePath)
            Return p.LoadProfile()
        Catch ex As Exception
            Trace.TraceError("Failed to create new profile: " & ex.Message, Me.GetType.Name)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Removal from _tasks happens before the abort, but the task is not taken out of _taskQueue,
    ''' so a queued task can still reach a worker afterwards.
    ''' </summary>
    Public Function DeleteActivity(taskId As Guid) As Boolean Implements IWorkflowActivityService.DeleteActivity
        Dim task As RunActivityTask = Nothing

        If _tasks.TryRemove(taskId, task) Then
            task.Abort()
            Return True
        Else
            Trace.TraceError("Failed to delete activity: activity not found.", Me.GetType.Name)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for unknown ids; the error trace appears only when the task is removed
    ''' between ContainsKey and TryGetValue.
    ''' </summary>
    Public Function GetTask(taskId As Guid) As RunActivityTask
        If _tasks.ContainsKey(taskId) Then
            Dim t As RunActivityTask = Nothing
            If _tasks.TryGetValue(taskId, t) Then
                Return t
            Else
                Trace.TraceError($"Failed to get task: task {taskId} not found.", Me.GetType.Name)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Lets clients check that the host answers; it does no other work.
    ''' </summary>
    Public Function Ping() As Boolean Implements IWorkflowActivityService.Ping
        Return True
    End Function

    ''' <summary>
    ''' Unlike DeleteActivity, the aborted task stays in _tasks, so its state remains queryable.
    ''' </summary>
    Public Function AbortActivity(taskId As Guid) As Boolean Implements IWorkflowActivityService.AbortActivity
        Dim task As RunActivityTask = GetTask(taskId)
        If task IsNot Nothing Then
            task.Abort()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The local event is raised synchronously; the broadcast is an Async Sub that returns at its
    ''' first Await, so remote clients are notified after this method returns.
    ''' </summary>
    Public Sub OnActivityStarted(id As Guid)
        RaiseEvent ProcessingActivityStarted(Me, New ProcessingActivityEventArgs(id))
        Trace.TraceInformation($"Broadcasting message: OnActivityStarted({id})", Me.GetType.Name)
        BroadcastMessage(Sub(c) c.OnActivityStarted(id))
    End Sub

    Public Sub OnActivityProgress(id As Guid, message As String)
        RaiseEvent ProcessingActivityProgress(Me, New ProcessingActivityProgressEventArgs(id, message))
        Trace.TraceInformation($"Broadcasting message: OnActivityProgress({id})", Me.GetType.Name)
        BroadcastMessage(Sub(c) c.OnActivityProgress(id, message))
    End Sub

    Public Sub OnActivityAborted(id As Guid)
        RaiseEvent ProcessingActivityAborted(Me, New ProcessingActivityEventArgs(id))
        Trace.TraceInformation($"Broadcasting message: OnActivityAborted({id})", Me.GetType.Name)
        BroadcastMessage(Sub(c) c.OnActivityAborted(id))
    End Sub

    ''' <summary>
    ''' Only remote callbacks receive the result, message and variables; the local event carries
    ''' just the id.
    ''' </summary>
    Public Sub OnActivityCompleted(id As Guid, result As Boolean, message As String, variables As Dictionary(Of String, String))
        RaiseEvent ProcessingActivityCompleted(Me, New ProcessingActivityEventArgs(id))
        Trace.TraceInformation($"Broadcasting message: OnActivityCompleted({id})", Me.GetType.Name)
        BroadcastMessage(Sub(c) c.OnActivityCompleted(id, result, message, variables))
    End Sub

    ''' <summary>
    ''' Traced as an error, unlike the other notifications, which are traced as information.
    ''' </summary>
    Public Sub OnActivityException(id As Guid, exceptionMessage As String)
        RaiseEvent ProcessingActivityFailed(Me, New ProcessingActivityFailedEventArgs(id, exceptionMessage))
        Trace.TraceError($"Broadcasting message: OnActivityException({id})", Me.GetType.Name)
        BroadcastMessage(Sub(c) c.OnActivityException(id, exceptionMessage))
    End Sub

    ''' <summary>
    ''' Worker loop: each thread owns one AppDomain and a RunRemoteActivityTask created inside it,
    ''' preloads assemblies before waiting for work, and after each task replaces both so that
    ''' nothing a task loaded carries over to the next one.
    ''' </summary>
    Private Sub ProcessActivities()
        Trace.TraceInformation($"Thread {Thread.CurrentThread.Name} Starting to process activities...", Me.GetType.Name)

        Dim evidence As System.Security.Policy.Evidence
        ' New domains get evidence copied from the current domain, so tasks run with the same
        ' evidence as the service.
        evidence = New System.Security.Policy.Evidence(System.AppDomain.CurrentDomain.Evidence)

        Dim dom As AppDomain = AppDomain.CreateDomain("App domain for " + Thread.CurrentThread.Name, evidence)
        Dim t As RunRemoteActivityTask = CType(dom.CreateInstanceAndUnwrap(Me.GetType.Assembly.FullName, GetType(RunRemoteActivityTask).FullName), RunRemoteActivityTask)

        t.PreLoadAssemblies()

        ' Cancellation is checked once per iteration, so a running task is not interrupted here;
        ' it only sees the token passed to Run.
        While _cts.IsCancellationRequested = False
            Dim task As RunActivityTask = Nothing
            If _taskQueue.TryTake(task, 100) Then
                Trace.TraceInformation($"Thread {Thread.CurrentThread.Name} starting to process activity {task.Id}.", Me.GetType.Name)

                Try
                    ' Run receives the worker's domain and the remote object created in it, along
                    ' with the cancellation token.
                    task.Run(_cts.Token, dom, t)
                Catch ex As Exception
                    ' Clients receive a failure followed by an abort for the same id, in that
                    ' order.
                    Trace.TraceError($"Unhandled exception occured in {Thread.CurrentThread.Name} while processing task {task.Id}: {ex.Message}.", Me.GetType.Name)
                    OnActivityException(task.Id, ex.Message)
                    OnActivityAborted(task.Id)
                End Try

                Trace.TraceInformation($"Thread {Thread.CurrentThread.Name} finished processing activity {task.Id}.", Me.GetType.Name)

                ' Flush the app domain each time a task is finished
                Try
                    ' A domain that cannot be unloaded is only logged and left behind; a fresh
                    ' domain is created below either way.
                    AppDomain.Unload(dom)
                Catch ex As CannotUnloadAppDomainException
                    Trace.TraceError($"Thread {Thread.CurrentThread.Name} failed to unload application domain.", Me.GetType.Name)
                End Try

                ' Rebuilt right away, including the preload, so the next task does not pay that
                ' cost when it is taken.
                dom = AppDomain.CreateDomain("App domain for " + Thread.CurrentThread.Name, evidence)
                t = CType(dom.CreateInstanceAndUnwrap(Me.GetType.Assembly.FullName, GetType(RunRemoteActivityTask).FullName), RunRemoteActivityTask)

                t.PreLoadAssemblies()
            End If
        End While

        ' Unload the application domain
        AppDomain.Unload(dom)

        Trace.TraceInformation($"Thread {Thread.CurrentThread.Name} Finished processing activities.", Me.GetType.Name)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Terminate already disposes _cts and sets it to Nothing, so the check that follows finds
        ' nothing left to dispose.
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
                Terminate()
                If _cts IsNot Nothing Then
                    _cts.Dispose()
                    _cts = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Async Sub, so callers never wait for delivery or see its errors. Clients are notified one at
    ''' a time, each call run on the thread pool and awaited, so a slow client delays the rest, and
    ''' separate broadcasts can interleave, so a client may see notifications out of order.
    ''' </summary>
    Private Async Sub BroadcastMessage(messageFunc As Action(Of ICallback))
        ' Loop through each client and try to send them a notification message
        Dim inactiveClients As New List(Of Guid)

        For Each client In _callbacks
            Try
                Await Task.Run(Sub() messageFunc(client.Value))
            Catch ex As Exception
                Trace.TraceError($"Failed to broadcast message to client {ex.Message}: ", Me.GetType.Name)
                inactiveClients.Add(client.Key)
            End Try
        Next

        ' Failed clients are removed after the loop rather than during it; TryRemove fails if an
        ' UnregisterListener call or another broadcast already removed the same id.
        For Each id In inactiveClients
            Trace.TraceInformation($"Removing inactive callback {id}", Me.GetType.Name)
            Dim callback As ICallback = Nothing
            If Not _callbacks.TryRemove(id, callback) Then
                Trace.TraceError($"Failed to unregister inactive callback {id}", Me.GetType.Name)
            End If
        Next
    End Sub

End Class
End Namespace
