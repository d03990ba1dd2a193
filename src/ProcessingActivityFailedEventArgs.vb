Namespace SolbeLia.CustomWorks.ActivityService

    ''' <summary>
    ''' Carries the failure text alongside the task id. The message is stored exactly as passed,
    ''' without checks, so handlers should allow for Nothing or empty text.
    ''' </summary>
    Public Class ProcessingActivityFailedEventArgs

        Inherits ProcessingActivityEventArgs

#Region "Constants and Member Variables"

        Private _message As String

#End Region 'Constants and Member Variables

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the ProcessingActivityFailedEventArgs class.
        ''' </summary>
        Public Sub New(id As Guid, message As String)
            MyBase.New(id)
            _message = message
        End Sub

#End Region 'Constructors

#Region "Properties"

        ''' <summary>
        ''' Gets the failure message.
        ''' </summary>
        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

#End Region 'Properties

    End Class

End Namespace
