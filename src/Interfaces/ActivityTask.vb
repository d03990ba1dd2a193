Imports System.Runtime.Serialization
Namespace SolbeLia.CustomWorks.ActivityService.Interfaces

    ''' <summary>
    ''' What a client gets for a queued activity: the id it passes to GetTaskState, AbortActivity
    ''' and DeleteActivity.
    ''' </summary>
    <DataContract>
    Public Class ActivityTask

        ''' <summary>
        ''' Initializes a new instance of the ActivityTask class for a queued run.
        ''' </summary>
        Public Sub New(task As RunActivityTask)
            Id = task.Id
        End Sub

        ''' <summary>
        ''' Gets the identifier of the activity task.
        ''' </summary>
        <DataMember>
        Public Property Id As Guid

    End Class

End Namespace
