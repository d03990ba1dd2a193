Imports SolbeLia.CustomWorks.ActivityService.Interfaces
Imports SolbeLia.Library.Application
Namespace SolbeLia.CustomWorks.ActivityService
''' <summary>
''' Creates the service's tasks for one profile and describes that profile. An empty path stands
''' for the host's active profile, which the worker loads when the task runs; any other path is
''' loaded first, so a profile that can't be loaded throws before a task is made.
''' </summary>
Public Class ProfileProxy
    Private ReadOnly _service As WorkflowActivityService
    Private ReadOnly _profilePath As String

    Public Sub New(service As WorkflowActivityService, profilePath As String)
        _service = service
        _profilePath = profilePath
    End Sub

    Public Function CreateTask(activityRef As String, args As Dictionary(Of String, String)) As RunActivityTask
        Dim taskArgs = If(args, New Dictionary(Of String, String)).ToDictionary(Function(a) a.Key, Function(a) CObj(a.Value))
        Return NewTask(activityRef, taskArgs, Nothing, Nothing)
    End Function

    Public Function CreateCommandTask(commandId As String, data As IEnumerable(Of CommandData)) As RunActivityTask
        Return NewTask(commandId, New Dictionary(Of String, Object), data, Nothing)
    End Function

    Public Function CreateHookTask(hookId As String, data As IEnumerable(Of CommandData)) As RunActivityTask
        Return NewTask(hookId, New Dictionary(Of String, Object), data, Nothing)
    End Function

    Public Function CreateTaskLaunchTask(taskId As String, data As IEnumerable(Of CommandData)) As RunActivityTask
        Return NewTask(taskId, New Dictionary(Of String, Object), data, Nothing)
    End Function

    ''' <summary>
    ''' The workflow of a card button finds IsCardButton set in its args.
    ''' </summary>
    Public Function CreateCardButtonTask(cardButtonId As String, data As IEnumerable(Of CommandData)) As RunActivityTask
        Return NewTask(cardButtonId, New Dictionary(Of String, Object) From {{"IsCardButton", True}}, data, Nothing)
    End Function

    Public Function CreateTaskRunTask(taskId As String, data As IEnumerable(Of CommandData), variables As Dictionary(Of String, String)) As RunActivityTask
        Return NewTask(taskId, New Dictionary(Of String, Object), data, variables)
    End Function

    Public Function LoadProfile() As Profile
        Dim activities As ProfileSection = ApplicationProfile.Load(_profilePath).Root.Modes.Properties.Activities
        Return New Profile With {.Path = _profilePath, .Activities = activities.Children.Select(Function(a) a.Id).ToList()}
    End Function

    Private Function NewTask(activityRef As String, args As Dictionary(Of String, Object), data As IEnumerable(Of CommandData), variables As Dictionary(Of String, String)) As RunActivityTask
        If Not String.IsNullOrEmpty(_profilePath) Then ApplicationProfile.Load(_profilePath)
        Return New RunActivityTask(_service, _profilePath, activityRef, args, data, variables)
    End Function
End Class
End Namespace
