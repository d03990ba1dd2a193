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
    ''' Records one task's use from its creation until it is disposed.
    ''' </summary>
    Public Class ActivityServiceTask
        Implements IDisposable

        Private ReadOnly _description As String
        Private ReadOnly _watch As Stopwatch = Stopwatch.StartNew()

        Public Sub New(description As String)
            _description = description
            Trace.TraceInformation($"Usage: task started: {description}")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Trace.TraceInformation($"Usage: task ended after {_watch.ElapsedMilliseconds} ms: {_description}")
        End Sub

    End Class

End Namespace
