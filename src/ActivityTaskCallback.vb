Imports SolbeLia.CustomWorks.ActivityService.Interfaces
Namespace SolbeLia.CustomWorks.ActivityService
''' <summary>
''' Receives the reports of one task's run from the worker's domain, keeps the task's state and
''' hands each report on to the service.
''' </summary>
Public Class ActivityTaskCallback
    Inherits MarshalByRefObject
    Private ReadOnly _task As RunActivityTask
    Private ReadOnly _service As WorkflowActivityService

    Public Sub New(task As RunActivityTask, service As WorkflowActivityService)
        _task = task
        _service = service
    End Sub

    ''' <summary>
    ''' An unlimited lease, like RunRemoteActivityTask's, so the worker can report back however long
    ''' the workflow runs.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub OnStarted()
        _task.State = ActivityState.InProgress
        _service.OnActivityStarted(_task.Id)
    End Sub

    Public Sub OnProgress(message As String)
        _service.OnActivityProgress(_task.Id, message)
    End Sub

    Public Sub OnCompleted(result As Boolean, message As String, variables As Dictionary(Of String, String))
        _task.State = ActivityState.Completed
        _service.OnActivityCompleted(_task.Id, result, message, variables)
    End Sub

    Public Sub OnAborted()
        _task.State = ActivityState.Aborted
        _service.OnActivityAborted(_task.Id)
    End Sub

    Public Sub OnError(message As String)
        _task.State = ActivityState.Faulted
        _service.OnActivityException(_task.Id, message)
    End Sub
End Class
End Namespace
