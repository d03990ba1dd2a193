Namespace SolbeLia.CustomWorks.ActivityService

    ''' <summary>
    ''' The path is stored exactly as received, with no existence or format check, so it may be
    ''' Nothing, empty or relative.
    ''' </summary>
    Public Class ProfileLoadedEventArgs

        Inherits EventArgs

#Region "Constants and Member Variables"

        Private _path As String

#End Region 'Constants and Member Variables

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the ProfileLoadedEventArgs class.
        ''' </summary>
        Public Sub New(path As String)
            _path = path
        End Sub

#End Region 'Constructors

#Region "Properties"

        ''' <summary>
        ''' Gets the path to the profile that has been loaded.
        ''' </summary>
        Public ReadOnly Property Path As String
            Get
                Return _path
            End Get
        End Property

#End Region 'Properties

    End Class

End Namespace
