''' <summary>
''' Lines that arrive from another thread, with a bounded wait for the one a test needs.
''' </summary>
Public Class Lines
    ''' <summary>
    ''' Guarded by locking the list itself, which is also the monitor that WaitFor waits on and Add
    ''' pulses.
    ''' </summary>
    Private ReadOnly _lines As New List(Of String)

    Public Sub Add(line As String)
        SyncLock _lines
            _lines.Add(line)
            ' Wakes every WaitFor blocked on the list, so it rechecks at once instead of at its
            ' next one-second timeout.
            Monitor.PulseAll(_lines)
        End SyncLock
    End Sub

    Public Function Has(text As String) As Boolean
        SyncLock _lines
            Return _lines.Any(Function(l) l.Contains(text))
        End SyncLock
    End Function

    ''' <summary>
    ''' Matches any line that contains text, including one that arrived before the call, and returns
    ''' the first such line; a line is never consumed, so later calls can match it again.
    ''' </summary>
    Public Function WaitFor(text As String) As String
        Dim deadline = DateTime.UtcNow.AddSeconds(60)
        SyncLock _lines
            Do
                Dim found = _lines.FirstOrDefault(Function(l) l.Contains(text))
                If found IsNot Nothing Then Return found
                If DateTime.UtcNow > deadline Then Throw New TimeoutException($"Nothing arrived with: {text}")
                ' Wait releases the lock so Add can get in, and the one-second limit makes the
                ' deadline get checked even without a pulse; with no matching line, the loop
                ' throws after about 60 to 61 seconds.
                Monitor.Wait(_lines, 1000)
            Loop
        End SyncLock
    End Function
End Class

''' <summary>
''' A client's listener: each callback becomes a line "Kind id text".
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Public Class Listener
    Implements ICallback
    Public ReadOnly Received As New Lines

    Public Sub OnActivityStarted(id As Guid) Implements ICallback.OnActivityStarted
        Received.Add($"Started {id}")
    End Sub

    Public Sub OnActivityProgress(id As Guid, message As String) Implements ICallback.OnActivityProgress
        Received.Add($"Progress {id} {message}")
    End Sub

    Public Sub OnActivityCompleted(id As Guid, isMarkedAsCancelled As Boolean, message As String, taskVariables As Dictionary(Of String, String)) Implements ICallback.OnActivityCompleted
        ' Variables are sorted by key and joined as key=value with commas, so the line is the same
        ' whatever the dictionary's order; Owner=me and Count=2 give Count=2,Owner=me.
        Received.Add($"Completed {id} {message} {String.Join(",", taskVariables.OrderBy(Function(v) v.Key).Select(Function(v) $"{v.Key}={v.Value}"))}")
    End Sub

    Public Sub OnActivityAborted(id As Guid) Implements ICallback.OnActivityAborted
        Received.Add($"Aborted {id}")
    End Sub

    Public Sub OnActivityException(id As Guid, exceptionMessage As String) Implements ICallback.OnActivityException
        Received.Add($"Exception {id} {exceptionMessage}")
    End Sub
End Class

''' <summary>
''' Starts the built program once, as its own process, and connects one registered listener to its
''' configured endpoint. Enter on its standard input stops it.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable
    Public ReadOnly Output As New Lines
    Public ReadOnly Listener As New Listener
    Public ReadOnly Client As IWorkflowActivityService
    Private ReadOnly _process As Process

    Public Sub New()
        ' The program is found through the assembly that holds the service contract.
        Dim exe = New Uri(GetType(IWorkflowActivityService).Assembly.CodeBase).LocalPath
        _process = Process.Start(New ProcessStartInfo("mono", $"-O=-gshared ""{exe}""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        ' A null Data marks the end of the output stream and is not added.
        AddHandler _process.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then Output.Add(e.Data)
        _process.BeginOutputReadLine()
        ' Blocks until the program reports its host open, so the connect and register calls below
        ' don't race its start.
        Output.WaitFor("Service host opened.")
        Client = Connect(Listener)
        ' Registration makes this listener receive the reports of every run, which the tests read
        ' through Listener.Received.
        Client.RegisterListener()
    End Sub

    Public Function Connect(callback As ICallback) As IWorkflowActivityService
        ' Each call makes its own factory and channel around the given callback, so a test can add
        ' listeners beside the fixture's.
        Dim factory As New DuplexChannelFactory(Of IWorkflowActivityService)(New InstanceContext(callback), New NetTcpBinding(SecurityMode.None), "net.tcp://localhost:8523/WorkflowActivityService")
        Return factory.CreateChannel()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The empty line ends Console.ReadLine in Main, and the program then terminates its
        ' service; after a minute it is killed.
        _process.StandardInput.WriteLine()
        If Not _process.WaitForExit(60000) Then _process.Kill()
    End Sub
End Class
