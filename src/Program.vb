Namespace SolbeLia.CustomWorks.ActivityService
''' <summary>
''' Runs the service, writing one line for each of its events, until Enter is pressed.
''' </summary>
Module Program
    ''' <summary>
    ''' Handlers are attached before Start, so each event the running service raises becomes one
    ''' console line; the test fixture reads these lines from the program's standard output and
    ''' waits for them.
    ''' </summary>
    Sub Main()
        Using service As New WorkflowActivityService()
            AddHandler service.ProfileLoaded, Sub(sender, e) Console.WriteLine($"Profile loaded: {e.Path}")
            AddHandler service.ActivityEnqueued, Sub(sender, e) Console.WriteLine($"Activity enqueued: {e.Id}")
            AddHandler service.ProcessingActivityStarted, Sub(sender, e) Console.WriteLine($"Activity started: {e.Id}")
            AddHandler service.ProcessingActivityProgress, Sub(sender, e) Console.WriteLine($"Activity progress: {e.Id}: {e.Message}")
            AddHandler service.ProcessingActivityCompleted, Sub(sender, e) Console.WriteLine($"Activity completed: {e.Id}")
            AddHandler service.ProcessingActivityAborted, Sub(sender, e) Console.WriteLine($"Activity aborted: {e.Id}")
            AddHandler service.ProcessingActivityFailed, Sub(sender, e) Console.WriteLine($"Activity failed: {e.Id}: {e.Message}")
            service.Start()
            ' ReadLine blocks until a line arrives on standard input, which is how the fixture's
            ' Dispose stops the program by writing an empty line.
            Console.ReadLine()
            ' Terminate runs before End Using disposes the service.
            service.Terminate()
        End Using
    End Sub
End Module
End Namespace
