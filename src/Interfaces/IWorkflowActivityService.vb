Imports System.ServiceModel
Namespace SolbeLia.CustomWorks.ActivityService.Interfaces

    ''' <summary>
    ''' Defines the WCF Service contract for asyncrhonous activity management.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(ICallback))> _
    Public Interface IWorkflowActivityService

#Region "Methods"

        ''' <summary>
        ''' Determines whether the service is ON.
        ''' Called by the Service Manager. No real use except as a connection sanity check.
        ''' When the workflow profile contains a task for which the workflow batch processor is assigned,
        ''' this connection will NOT take place unless explicitly requested.
        ''' </summary>
        ''' <returns>
        ''' True if the service can be accessed; otherwise false.
        ''' </returns>
        <OperationContract()> _
        Function Ping() As Boolean

        ''' <summary>
        ''' Creates and registers a unique client ID against which call-back events can be pushed to.
        ''' </summary>
        ''' <returns>An ID for a given call back.</returns>
        <OperationContract()> _
        Function RegisterListener() As Guid

        ''' <summary>
        ''' Removes the registered listener from the collection.
        ''' </summary>
        ''' <param name="id">An ID generated from the Register call.</param>
        <OperationContract()> _
        Function UnregisterListener(id As Guid) As Boolean

        ''' <summary>
        ''' To facilitate Service Manager endpoint discovery.
        ''' </summary>
        ''' <param name="profilePath"></param>
        ''' <returns></returns>
        <OperationContract()> _
        Function LoadProfile(profilePath As String) As Profile

        ''' <summary>
        ''' Adds the activity request to the queue.
        ''' </summary>
        ''' <param name="profilePath">Path to the profile.</param>
        ''' <param name="activityRef">The activity name.</param>
        ''' <param name="args">Optional arguments to the method.</param>
        ''' <returns>An identifer to the requested activity.</returns>
        <OperationContract()> _
        Function EnqueueActivity(profilePath As String, activityRef As String, args As Dictionary(Of String, String)) As ActivityTask

        ''' <summary>
        ''' Stops an activity from further execution.
        ''' </summary>
        ''' <param name="taskId">Identifier of the activity to abort.</param>
        ''' <returns>True if the activity has stopped successfully; otherwise False.</returns>
        <OperationContract()> _
        Function AbortActivity(taskId As Guid) As Boolean

        ''' <summary>
        ''' Removes the specifed task from the collection.
        ''' </summary>
        ''' <param name="activityId">The identifier of the activity to delete.</param>
        ''' <returns>True if the task has been removed; otherwise False.</returns>
        <OperationContract()> _
        Function DeleteActivity(activityId As Guid) As Boolean

        ''' <summary>
        ''' Gets a read-only list of activity tasks taht have been requested.
        ''' </summary>
        ''' <returns>
        ''' A list of tasks defined on the service.
        ''' </returns>
        <OperationContract()> _
        Function GetTasks() As IEnumerable(Of ActivityTask)

        ''' <summary>
        ''' Gets the execution state fo the given task.
        ''' </summary>
        ''' <param name="taskId"></param>
        ''' <returns></returns>
        <OperationContract()> _
        Function GetTaskState(taskId As Guid) As ActivityState

        ''' <summary>
        ''' Executes a CommandHook from a profile
        ''' </summary>
        ''' <param name="profilePath">Path to the profiler</param>
        ''' <param name="hookId">Id of the hook which contains a command to be executed.</param>
        ''' <param name="data"></param>
        ''' <returns>An identifier to the requested activity.</returns>
        <OperationContract()> _
        Function EnqueueHook(profilePath As String, hookId As String, data As IEnumerable(Of CommandData)) As ActivityTask

        ''' <summary>
        ''' Executes a Command whichis referenced somewhere in a profile
        ''' </summary>
        ''' <param name="profilePath">Path to the profiler</param>
        ''' <param name="commandId">Id of a command to be executed.</param>
        ''' <param name="data"></param>
        ''' <returns>An identifier to the requested command.</returns>
        <OperationContract()> _
        Function EnqueueCommand(profilePath As String, commandId As String, data As IEnumerable(Of CommandData)) As ActivityTask

        ''' <summary>
        ''' Executes a Command whichis referenced somewhere in a profile
        ''' </summary>
        ''' <param name="profilePath">Path to the profiler</param>
        ''' <param name="taskId">Id of a command to be executed.</param>
        ''' <param name="data"></param>
        ''' <returns>An identifier to the requested command.</returns>
        <OperationContract()> _
        Function EnqueueTaskLaunch(profilePath As String, taskId As String, data As IEnumerable(Of CommandData)) As ActivityTask

        ''' <summary>
        ''' Enqueues a task run command
        ''' </summary>
        ''' <param name="profilePath">Path to the profiler</param>
        ''' <param name="taskId">Id of the task to be run.</param>
        ''' <param name="data">additional data</param>
        ''' <param name="variables">Task-level variables an possible new values</param>
        ''' <returns>An identifier to the requested command.</returns>
        <OperationContract()> _
                Function EnqueueTaskRun(profilePath As String, taskId As String, data As IEnumerable(Of CommandData), ByVal variables As System.Collections.Generic.Dictionary(Of String, String)) As ActivityTask

        ''' <summary>
        ''' Enqueues a command card button into the activity queue for processing and marks it as a card button activity.
        ''' </summary>
        ''' <param name="profilePath">Path to the profiler</param>
        ''' <param name="commandId">The command card button id.</param>
        ''' <param name="data">The various CommandData used to construct the workflow batch.</param>
        ''' <returns>An identifier to the requested activity.</returns>
        ''' <remarks></remarks>
        <OperationContract()> _
                Function EnqueueCardButton(profilePath As String, commandId As String, data As IEnumerable(Of CommandData)) As ActivityTask

#End Region 'Methods

    End Interface ' IService

End Namespace
