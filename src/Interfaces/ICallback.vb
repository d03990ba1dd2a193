Imports System.ServiceModel
Namespace SolbeLia.CustomWorks.ActivityService.Interfaces

    ''' <summary>
    ''' Defines the Callback Contract for the WCF Services Contracts.
    ''' </summary>
    Public Interface ICallback

#Region "Methods"
        ''' <summary>
        ''' Called to signify that an activity has started.
        ''' </summary>
        ''' <param name="id">Identifier of the activity task being executed.</param>
        <OperationContract(IsOneWay:=True)> _
        Sub OnActivityStarted(id As Guid)

        ''' <summary>
        ''' Called to publish progress information to the client.
        ''' </summary>
        ''' <param name="id">Identifier of the activity task being executed.</param>
        ''' <param name="message">The message to be published.</param>
        <OperationContract(IsOneWay:=True)> _
        Sub OnActivityProgress(id As Guid, message As String)

        ''' <summary>
        ''' Called to signify that an activity has completed.
        ''' </summary>
        ''' <param name="id">Identifier of the activity task being executed.</param>
        ''' <param name="isMarkedAsCancelled"></param>
        ''' <param name="message">The message to be published.</param>
        ''' <param name="taskVariables"></param>
        <OperationContract(IsOneWay:=True)> _
        Sub OnActivityCompleted(id As Guid, isMarkedAsCancelled As Boolean, message As String, ByVal taskVariables As System.Collections.Generic.Dictionary(Of String, String))

        ''' <summary>
        ''' Called to signify that the activity has aborted.
        ''' </summary>
        ''' <param name="id">Identifier of the activity task being executed.</param>
        <OperationContract(IsOneWay:=True)> _
        Sub OnActivityAborted(id As Guid)

        ''' <summary>
        ''' Called to signify that an unhandled exception has occured.
        ''' </summary>
        ''' <param name="id">Identifier of the activity task being executed.</param>
        ''' <param name="exceptionMessage">Detailed information to publish to the client.</param>
        <OperationContract(IsOneWay:=True)> _
        Sub OnActivityException(id As Guid, exceptionMessage As String)

#End Region 'Methods

    End Interface ' ICallback

End Namespace
