' Plain stand-in for the usage recorder, which can't be had: it records usage as trace lines.
Namespace UsageProxy

    Public Class Application

        Public Shared Sub InitializeUsageProxy(product As String, version As Version)
            Trace.TraceInformation($"Usage recording started for {product} {version}.")
        End Sub

        Public Shared Sub TerminateUsageProxy()
            Trace.TraceInformation("Usage recording stopped.")
        End Sub

    End Class

End Namespace

Namespace UsageProxy.CustomWorks6

    ''' <summary>
    ''' Records the start and end of one task's use.
    ''' </summary>
    Public Class ActivityServiceTask
        Implements IDisposable

        Private ReadOnly _description As String

        Public Sub New(description As String)
            _description = description
            Trace.TraceInformation($"Usage: task started: {description}")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Trace.TraceInformation($"Usage: task ended: {_description}")
        End Sub

    End Class

End Namespace
