' Wraps a sequence of CommandData as a command argument list that can be enumerated; both
' enumerators hand back the wrapped sequence's own enumerator, so iteration follows that sequence
' directly.
Imports SolbeLia.CustomWorks.Activities.Api
Imports SolbeLia.CustomWorks.ActivityService.Interfaces

Namespace SolbeLia.CustomWorks.ActivityService

    ''' <summary>
    ''' Establishes a set of arguments used for EPDM Add-In operations.
    ''' </summary>
    Public Class EpdmAddinCommandArguments
        Implements IEpdmCommandArgumentList

        Private _arguments As IEnumerable(Of CommandData)


        ''' <summary>
        ''' Only code in the same assembly can create instances; the sequence reference is kept as
        ''' given, with no copy or null check.
        ''' </summary>
        Friend Sub New(arguments As IEnumerable(Of CommandData))
            _arguments = arguments
        End Sub


        Public ReadOnly Property Arguments As IEnumerable(Of CommandData)
            Get
                Return _arguments
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of IEpdmCommandArgument) Implements IEnumerable(Of IEpdmCommandArgument).GetEnumerator
            Return _arguments.GetEnumerator
        End Function

        ''' <summary>
        ''' The non-generic enumerator returns the same wrapped enumerator as the generic one.
        ''' </summary>
        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _arguments.GetEnumerator
        End Function
    End Class


End Namespace
