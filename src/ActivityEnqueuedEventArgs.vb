Imports SolbeLia.CustomWorks.ActivityService.Interfaces

Namespace SolbeLia.CustomWorks.ActivityService

    Public Class ActivityEnqueuedEventArgs

        Inherits ProcessingActivityEventArgs

#Region "Constants and Member Variables"

        Private _task As ActivityTask

#End Region 'Constants and Member Variables

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the ActivityEnqueuedEventArgs class.
        ''' </summary>
        Public Sub New(task As ActivityTask)
            ' task.Id is read before the task is stored, so a Nothing task throws here. The base
            ' Id is a copy taken at construction, since Guid is a value type.
            MyBase.New(task.Id)
            _task = task
        End Sub

#End Region 'Constructors

#Region "Properties"

        ''' <summary>
        ''' Gets the enqueued task.
        ''' </summary>
        Public ReadOnly Property Task As ActivityTask
            Get
                Return _task
            End Get
        End Property

#End Region 'Properties


    End Class

End Namespace
