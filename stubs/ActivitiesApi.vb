' Plain stand-in for the activities API of the host application framework, which can't be had.
Namespace SolbeLia.CustomWorks.Activities.Api

    ''' <summary>
    ''' One argument that an add-in command hands to a workflow.
    ''' </summary>
    Public Interface IEpdmCommandArgument
        ReadOnly Property Name As String
        ReadOnly Property Value As String
    End Interface

    Public Interface IEpdmCommandArgumentList
        Inherits IEnumerable(Of IEpdmCommandArgument)
    End Interface

    ''' <summary>
    ''' The task variables a workflow reads and sets, kept apart from the caller's dictionary.
    ''' </summary>
    Public Class TaskVariableDictionary

        Private ReadOnly _values As Dictionary(Of String, String)

        Public Sub New(values As Dictionary(Of String, String))
            _values = New Dictionary(Of String, String)(values)
        End Sub

        Default Public WriteOnly Property Item(name As String) As String
            Set(value As String)
                _values(name) = value
            End Set
        End Property

        Public Sub CopyTo(target As Dictionary(Of String, String))
            For Each pair In _values
                target(pair.Key) = pair.Value
            Next
        End Sub

    End Class

End Namespace
