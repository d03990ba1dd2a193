' Exposes activity restoration as a WCF service whose single instance handles every call.
' RestoreActivity turns the string id into a Guid and passes it to ActivityHost. Any failure is
' reported through ServiceHost and the call returns Nothing.
Imports System.ServiceModel
Imports System.Threading
Imports SolbeLia.CustomWorks.ActivityService.Interfaces
Imports SolbeLia.CustomWorks.Application.ActivityHost

Namespace SolbeLia.CustomWorks.ActivityService
    ''' <summary>
    ''' Single means one instance serves all clients, so any state it holds is shared across calls.
    ''' </summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
    Public Class WorkflowActivityService
        Implements IWorkflowActivityService
        Implements IDisposable

        ' ReSharper disable once MemberCanBePrivate.Global
        Public Shared DataPath As String

        ' ReSharper disable once MemberCanBePrivate.Global
        Public Shared SynchronizationContext As SynchronizationContext

        Private Function RestoreActivity(id As String) As Object Implements IWorkflowActivityService.RestoreActivity
            Try
                ' Convert the string GUID to a GUID
                Dim activityId As Guid
                ' An id such as "abc" fails parsing, throws, and ends up in the Catch below.
                If Not Guid.TryParse(id, activityId) Then
                    Throw New ArgumentException("The id is not a valid GUID.", NameOf(id))
                End If
                Return ActivityHost.RestoreActivity(activityId)
            Catch ex As Exception
                ServiceHost.ReportErrorToClients(ex)
            End Try
            ' Reached only after an exception, which is reported but not rethrown.
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ReleaseUnmanagedResources()
            ' Dispose has already cleaned up, so the finalizer is skipped.
            GC.SuppressFinalize(Me)
        End Sub

        Private Sub ReleaseUnmanagedResources()
        End Sub

        Protected Overrides Sub Finalize()
            ReleaseUnmanagedResources()
        End Sub
    End Class
End Namespace
