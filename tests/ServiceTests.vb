''' <summary>
''' Drives the started program through its endpoint, as its clients do.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of ServiceFixture)
    Private ReadOnly _fixture As ServiceFixture
    Private ReadOnly _service As IWorkflowActivityService
    Private ReadOnly _received As Lines
    ''' <summary>
    ''' Written once for the class to a temporary file; sections are found by id, and each child
    ''' element of a section is one step. Sleep waits 30 seconds so abort tests catch it mid-run,
    ''' Broken holds an unknown step, and the Debug message lets a test check that it is not
    ''' reported.
    ''' </summary>
    Private Shared ReadOnly ProfilePath As String = WriteProfile("profile.xml",
        <Profile>
            <Modes><Properties><Activities>
                <Activity id="Greet"><Message text="Hello"/><Message text="Detail" level="Debug"/></Activity>
                <Activity id="Sleep"><Wait milliseconds="30000"/><Message text="Woke up"/></Activity>
                <Activity id="Broken"><Explode/></Activity>
            </Activities></Properties></Modes>
            <Commands><Command id="Cmd"><Message text="Command ran"/></Command></Commands>
            <Hooks><Hook id="Hook"><Message text="Hook ran"/></Hook></Hooks>
            <Tasks>
                <Task id="Launch"><Message text="Task launched"/></Task>
                <Task id="Count"><SetVariable name="Count" value="2"/></Task>
            </Tasks>
            <CardButtons><CardButton id="Button"><Message text="Button pressed"/></CardButton></CardButtons>
        </Profile>)
    ''' <summary>
    ''' No activities under Activities, but another element with the id Greet, for the Empty case of
    ''' the failed-run theory.
    ''' </summary>
    Private Shared ReadOnly EmptyProfilePath As String = WriteProfile("empty.xml",
        <Profile><Modes><Properties><Activities/></Properties></Modes><Other id="Greet"/></Profile>)
    ''' <summary>
    ''' One FileName argument; a workflow publishes it as FileName: a.txt, since an argument's Name
    ''' is its VariableType's text.
    ''' </summary>
    Private Shared ReadOnly FileName As CommandData() = {New CommandData With {.VariableType = CommandVariableType.FileName, .Value = "a.txt"}}

    ''' <summary>
    ''' The fixture and its listener are shared by every test in the class, so received lines pile
    ''' up across tests; each test therefore matches only on its own task ids.
    ''' </summary>
    Public Sub New(fixture As ServiceFixture)
        _fixture = fixture
        _service = fixture.Client
        _received = fixture.Listener.Received
    End Sub

    Private Shared Function WriteProfile(name As String, profile As XElement) As String
        ' A fresh Guid in the name keeps these files apart in the shared temporary folder.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), $"activity-service-{Guid.NewGuid()}-{name}")
        profile.Save(path)
        Return path
    End Function

    <Fact>
    Public Sub Ping_AnswersTrue()
        Assert.True(_service.Ping())
    End Sub

    <Fact>
    Public Sub RegisterListener_ReceivesRuns_UnregisterListenerKnowsItsIds()
        ' A second client with its own listener, so registration is checked apart from the
        ' fixture's.
        Dim second As New Listener
        Dim client = _fixture.Connect(second)
        Dim id = client.RegisterListener()
        Assert.NotEqual(Guid.Empty, id)

        Dim task = _service.EnqueueActivity(ProfilePath, "Greet", Nothing)
        second.Received.WaitFor($"Completed {task.Id}")

        ' The first unregister finds the id and the second no longer does.
        Assert.True(client.UnregisterListener(id))
        Assert.False(client.UnregisterListener(id))
    End Sub

    <Fact>
    Public Sub Broadcast_DropsAListenerWhoseCallbackFails()
        ' Aborting the channel leaves a registered listener whose callbacks can't be delivered.
        Dim gone = _fixture.Connect(New Listener)
        Dim id = gone.RegisterListener()
        CType(gone, ICommunicationObject).Abort()

        ' Each completed run is also broadcast to the dead listener; afterwards the test expects
        ' its id to be gone.
        For i = 1 To 2
            _received.WaitFor($"Completed {_service.EnqueueActivity(ProfilePath, "Greet", Nothing).Id}")
        Next
        Assert.False(_service.UnregisterListener(id))
    End Sub

    <Fact>
    Public Sub LoadProfile_ListsActivities_MissingFileGivesNothing()
        Dim profile = _service.LoadProfile(ProfilePath)

        Assert.Equal(ProfilePath, profile.Path)
        ' Only the ids directly under Modes.Properties.Activities are listed, in file order, not
        ' those of commands, hooks or tasks.
        Assert.Equal({"Greet", "Sleep", "Broken"}, profile.Activities)
        ' A file that can't be loaded is expected to give Nothing rather than a fault.
        Assert.Null(_service.LoadProfile(ProfilePath & ".missing"))
    End Sub

    <Fact>
    Public Sub EnqueueActivity_ReportsStartedProgressAndCompleted()
        Dim task = _service.EnqueueActivity(ProfilePath, "Greet", New Dictionary(Of String, String) From {{"Customer", "Acme"}})

        _received.WaitFor($"Started {task.Id}")
        ' Each argument is published as a progress line "key: value" before the steps run.
        _received.WaitFor($"Progress {task.Id} Customer: Acme")
        _received.WaitFor($"Progress {task.Id} Hello")
        Assert.Contains("Activity Greet completed.", _received.WaitFor($"Completed {task.Id}"))
        ' The Debug-level message is expected not to reach listeners, while the Information one
        ' does.
        Assert.False(_received.Has($"Progress {task.Id} Detail"))
        Assert.Equal(ActivityState.Completed, _service.GetTaskState(task.Id))
    End Sub

    <Fact>
    Public Sub EnqueueActivity_WithoutProfilePath_RunsTheActiveProfile()
        ' An empty path runs the host's active profile; the test expects it to hold a section
        ' Hello that publishes this message.
        Dim task = _service.EnqueueActivity("", "Hello", Nothing)

        _received.WaitFor($"Progress {task.Id} Hello from the active profile")
        _received.WaitFor($"Completed {task.Id}")
    End Sub

    <Fact>
    Public Sub EnqueueCommands_RunTheirSectionWithTheCommandData()
        Dim runs = {
            (_service.EnqueueCommand(ProfilePath, "Cmd", FileName), "Command ran"),
            (_service.EnqueueHook(ProfilePath, "Hook", FileName), "Hook ran"),
            (_service.EnqueueTaskLaunch(ProfilePath, "Launch", FileName), "Task launched"),
            (_service.EnqueueCardButton(ProfilePath, "Button", FileName), "Button pressed")}

        For Each run In runs
            _received.WaitFor($"Progress {run.Item1.Id} FileName: a.txt")
            _received.WaitFor($"Progress {run.Item1.Id} {run.Item2}")
            _received.WaitFor($"Completed {run.Item1.Id}")
        Next
        ' Only the card button run carries IsCardButton in its args.
        _received.WaitFor($"Progress {runs(3).Item1.Id} IsCardButton: True")
    End Sub

    <Fact>
    Public Sub EnqueueTaskRun_ReturnsTheVariablesAsTheRunLeftThem()
        Dim task = _service.EnqueueTaskRun(ProfilePath, "Count", FileName, New Dictionary(Of String, String) From {{"Count", "1"}, {"Owner", "me"}})

        ' The SetVariable step replaces Count=1 with 2 and Owner passes through unchanged, so the
        ' line ends Count=2,Owner=me.
        Assert.EndsWith(" Count=2,Owner=me", _received.WaitFor($"Completed {task.Id}"))
    End Sub

    <Fact>
    Public Sub AbortActivity_EndsARunningTask()
        Dim task = _service.EnqueueActivity(ProfilePath, "Sleep", Nothing)
        ' Waiting for the Wait step's message ensures the task is running, not queued, when it is
        ' aborted.
        _received.WaitFor($"Progress {task.Id} Waiting")

        Assert.True(_service.AbortActivity(task.Id))
        _received.WaitFor($"Aborted {task.Id}")
        Assert.Equal(ActivityState.Aborted, _service.GetTaskState(task.Id))
        ' The cancelled wait ends the run before the next step, so Woke up never appears.
        Assert.False(_received.Has($"Woke up"))
        Assert.False(_service.AbortActivity(Guid.NewGuid()))
    End Sub

    <Fact>
    Public Sub AbortActivity_OfAWaitingTask_ReportsAbortedWithoutStarted()
        ' With the default of two worker threads, two Sleep runs keep Greet queued while it is
        ' aborted.
        Dim busy = {_service.EnqueueActivity(ProfilePath, "Sleep", Nothing), _service.EnqueueActivity(ProfilePath, "Sleep", Nothing)}
        Dim waiting = _service.EnqueueActivity(ProfilePath, "Greet", Nothing)

        Assert.True(_service.AbortActivity(waiting.Id))
        ' Aborting the busy runs frees the workers, so the queued task is taken and reports its
        ' abort.
        For Each task In busy
            _service.AbortActivity(task.Id)
        Next
        _received.WaitFor($"Aborted {waiting.Id}")
        Assert.False(_received.Has($"Started {waiting.Id}"))
    End Sub

    <Fact>
    Public Sub DeleteActivity_RemovesTheTask()
        Dim task = _service.EnqueueActivity(ProfilePath, "Greet", Nothing)
        _received.WaitFor($"Completed {task.Id}")

        ' Deleted after completion; the state then reads NotFound and a second delete gives False.
        Assert.True(_service.DeleteActivity(task.Id))
        Assert.Equal(ActivityState.NotFound, _service.GetTaskState(task.Id))
        Assert.DoesNotContain(task.Id, _service.GetTasks().Select(Function(t) t.Id))
        Assert.False(_service.DeleteActivity(task.Id))
    End Sub

    <Fact>
    Public Sub GetTasks_ListsTheEnqueuedTasks()
        Dim first = _service.EnqueueActivity(ProfilePath, "Greet", Nothing)
        Dim second = _service.EnqueueCommand(ProfilePath, "Cmd", Nothing)

        ' Both are expected in the list right after enqueueing, whether or not they have run yet.
        Dim ids = _service.GetTasks().Select(Function(t) t.Id).ToList()
        Assert.Contains(first.Id, ids)
        Assert.Contains(second.Id, ids)
    End Sub

    <Fact>
    Public Sub Program_WritesALineForEachEvent()
        _service.LoadProfile(ProfilePath)
        Dim done = _service.EnqueueActivity(ProfilePath, "Greet", Nothing)
        Dim failed = _service.EnqueueActivity(ProfilePath, "Missing", Nothing)
        Dim aborted = _service.EnqueueActivity(ProfilePath, "Sleep", Nothing)
        ' Aborting only once Sleep is waiting makes its console line read aborted rather than
        ' completed.
        _received.WaitFor($"Progress {aborted.Id} Waiting")
        _service.AbortActivity(aborted.Id)

        ' These are the lines Main writes for each service event; the failed run carries the
        ' message for its missing section.
        For Each line In {$"Profile loaded: {ProfilePath}", $"Activity enqueued: {done.Id}", $"Activity started: {done.Id}",
                          $"Activity progress: {done.Id}: Hello", $"Activity completed: {done.Id}",
                          $"Activity failed: {failed.Id}: Activity not found: Missing", $"Activity aborted: {aborted.Id}"}
            _fixture.Output.WaitFor(line)
        Next
    End Sub

    <Fact>
    Public Sub IsRunning_BeforeStart_IsFalse()
        ' A service made in the test process and never started.
        Using service As New SolbeLia.CustomWorks.ActivityService.WorkflowActivityService()
            Assert.False(service.IsRunning)
        End Using
    End Sub

    <Theory>
    <InlineData("Missing", "Activity not found: Missing")>
    <InlineData("Broken", "Unhandled exception occured: ")>
    <InlineData("Empty", "profile contains no command line activities")>
    Public Sub FailedRun_ReportsTheExceptionAndFaults(activityRef As String, message As String)
        ' Missing has no section with that id, Broken holds an unknown step, and Empty runs
        ' against a profile with no activities.
        Dim task = _service.EnqueueActivity(If(activityRef = "Empty", EmptyProfilePath, ProfilePath), activityRef, Nothing)

        Assert.Contains(message, _received.WaitFor($"Exception {task.Id}"))
        Assert.Equal(ActivityState.Faulted, _service.GetTaskState(task.Id))
    End Sub

    <Fact>
    Public Sub Enqueue_WithAMissingProfile_GivesNothing()
        ' A missing profile file is expected to make enqueueing give Nothing, since ProfileProxy
        ' loads the file before it makes a task.
        Assert.Null(_service.EnqueueActivity(ProfilePath & ".missing", "Greet", Nothing))
        Assert.Null(_service.EnqueueTaskRun(ProfilePath & ".missing", "Count", FileName, Nothing))
    End Sub
End Class
