Namespace SolbeLia.CustomWorks.ActivityService

    ''' <summary>
    ''' Base for the activity event arguments. The id is set once in the constructor and never
    ''' changes afterwards, so handlers can use it as a key for the task.
    ''' </summary>
    Public Class ProcessingActivityEventArgs

        Inherits EventArgs

#Region "Constants and Member Variables"

        Private _id As Guid

#End Region 'Constants and Member Variables

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the ProcessingActivityEventArgs class.
        ''' </summary>
        Public Sub New(id As Guid)
            _id = id
        End Sub

#End Region 'Constructors

#Region "Properties"

        ''' <summary>
        ''' Gets the unique identifier to the activity task.
        ''' </summary>
        Public ReadOnly Property Id As Guid
            Get
                Return _id
            End Get
        End Property

#End Region 'Properties

    End Class

End Namespace
