Imports System.Runtime.Serialization
Namespace SolbeLia.CustomWorks.ActivityService.Interfaces

    ''' <summary>
    ''' Describes a loaded profile: its path and the activities it offers.
    ''' </summary>
    <DataContract>
    Public Class Profile

        <DataMember>
        Public Property Path As String

        ''' <summary>
        ''' Gets or sets the ids of the sections under Modes.Properties.Activities.
        ''' </summary>
        <DataMember>
        Public Property Activities As List(Of String)

    End Class

End Namespace
