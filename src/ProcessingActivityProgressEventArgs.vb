Namespace SolbeLia.CustomWorks.ActivityService

    ''' <summary>
    ''' Same shape as the failure arguments, but for progress reports. The message is kept exactly
    ''' as given and may be Nothing or empty.
    ''' </summary>
    Public Class ProcessingActivityProgressEventArgs

        Inherits ProcessingActivityEventArgs

#Region "Constants and Member Variables"

        Private _message As String

#End Region 'Constants and Member Variables

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the ProcessingActivityProgressEventArgs class.
        ''' </summary>
        Public Sub New(id As Guid, message As String)
            MyBase.New(id)
            _message = message
        End Sub

#End Region 'Constructors

#Region "Properties"

        ''' <summary>
        ''' Gets the progress completion message.
        ''' </summary>
        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

#End Region 'Properties

    End Class

End Namespace
