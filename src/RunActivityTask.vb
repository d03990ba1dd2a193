Imports System.Threading
Imports SolbeLia.CustomWorks.ActivityService.Interfaces
Namespace SolbeLia.CustomWorks.ActivityService
''' <summary>
''' One queued run of a profile section, kept by the service until DeleteActivity removes it.
''' </summary>
Public Class RunActivityTask
    Private ReadOnly _service As WorkflowActivityService
    Private ReadOnly _profilePath As String
    Private ReadOnly _activityRef As String
    Private ReadOnly _args As Dictionary(Of String, Object)
    Private ReadOnly _data As IEnumerable(Of CommandData)
    Private ReadOnly _taskVariables As Dictionary(Of String, String)
    ''' <summary>
    ''' The remote run while it runs, and whether Abort was called, guarded together so an abort
    ''' reaches a run that starts at the same time.
    ''' </summary>
    Private ReadOnly _lock As New Object
    Private _remote As RunRemoteActivityTask
    Private _aborted As Boolean

    Public Sub New(service As WorkflowActivityService,
                   profilePath As String,
                   activityRef As String,
                   args As Dictionary(Of String, Object),
                   data As IEnumerable(Of CommandData),
                   taskVariables As Dictionary(Of String, String))
        _service = service
        _profilePath = profilePath
        _activityRef = activityRef
        _args = args
        _data = data
        _taskVariables = taskVariables
    End Sub

    Public ReadOnly Property Id As Guid = Guid.NewGuid()

    Public Property State As ActivityState = ActivityState.Pending

    ''' <summary>
    ''' Runs the task through the RunRemoteActivityTask in the worker's domain and returns when it
    ''' has finished. Cancelling the token aborts the run.
    ''' </summary>
    Public Sub Run(token As CancellationToken, dom As AppDomain, remote As RunRemoteActivityTask)
        SyncLock _lock
            _remote = remote
            ' A task aborted while it waited makes the run report OnAborted without OnStarted.
            If _aborted Then remote.Abort()
        End SyncLock
        Try
            Using token.Register(AddressOf Abort)
                remote.DoWork(New ActivityTaskCallback(Me, _service), _profilePath, _activityRef, _args, _data, _taskVariables)
            End Using
        Finally
            SyncLock _lock
                _remote = Nothing
            End SyncLock
        End Try
    End Sub

    Public Sub Abort()
        SyncLock _lock
            _aborted = True
            If _remote IsNot Nothing Then _remote.Abort()
        End SyncLock
    End Sub
End Class
End Namespace
