Imports System.Runtime.Serialization
Imports SolbeLia.CustomWorks.Activities.Api
Namespace SolbeLia.CustomWorks.ActivityService.Interfaces

    ''' <summary>
    ''' One variable that a command hands to its workflow. It is also Serializable, since it crosses
    ''' into the worker's application domain.
    ''' </summary>
    <DataContract, Serializable>
    Public Class CommandData
        Implements IEpdmCommandArgument

        ''' <summary>
        ''' Gets or sets what the value stands for.
        ''' </summary>
        <DataMember>
        Public Property VariableType As CommandVariableType

        ''' <summary>
        ''' Gets or sets the value of the variable.
        ''' </summary>
        <DataMember>
        Public Property Value As String Implements IEpdmCommandArgument.Value

        Private ReadOnly Property Name As String Implements IEpdmCommandArgument.Name
            Get
                Return VariableType.ToString()
            End Get
        End Property

    End Class

End Namespace
