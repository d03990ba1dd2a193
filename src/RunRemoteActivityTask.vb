' Runs a named workflow activity from a profile and reports its start, progress, completion, abort
' and errors through an ActivityTaskCallback. The class derives from MarshalByRefObject so a
' caller in another application domain can drive it. DoWork sets up the usage proxy and hands off
' to RunWorkflowActivity. That method builds an Application hosted by this object, forwards its
' feeds as progress, checks the profile and activity, and runs the workflow. Abort cancels one
' shared token, which is checked between setup steps and also passed to the workflow. Host
' services are built in InitializeServices before the application initializes and torn down in
' TerminateServices afterwards, and PreLoadAssemblies runs that same cycle without a workflow.
Imports System.Threading
Imports System.Reactive.Linq
Imports SolbeLia.CustomWorks.ActivityService.Interfaces
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library.Application
Imports RemoteInterfaces = SolbeLia.CustomWorks.ActivityService.Interfaces
Namespace SolbeLia.CustomWorks.ActivityService
Public Class RunRemoteActivityTask
    Inherits MarshalByRefObject
    Implements IApplicationHost
#Region "Fields"
    ''' <summary>
    ''' Receives every notification for the current run; it is replaced on each DoWork call.
    ''' </summary>
    Private _callback As ActivityTaskCallback
    Private _application As Application
    ''' <summary>
    ''' Created once per instance and never reset, so after Abort any later DoWork on the same
    ''' object reports OnAborted at once.
    ''' </summary>
    Private ReadOnly _internalCancellationToken As New CancellationTokenSource
    ''' <summary>
    ''' Kept here so RunWorkflowActivity can wrap it as the "CommandArguments" entry in args.
    ''' </summary>
    Private _data As IEnumerable(Of RemoteInterfaces.CommandData)
    Private _taskVariableDictionary As Activities.Api.TaskVariableDictionary
    Private _modeFactory As ModeFactory
    Private _sequencerFactory As ApplicationSequencerFactory
    Private _services As Services
#End Region

#Region "Methods"
    ''' <summary>
    ''' Only signals the token; the effect depends on whether setup is still running or the workflow
    ''' has already received the token.
    ''' </summary>
    Public Sub Abort()
        _internalCancellationToken.Cancel()
    End Sub

    ''' <summary>
    ''' Returning Nothing gives the remoted object an infinite lease, so it stays alive while the
    ''' caller holds its proxy.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' The args dictionary is changed in place. Any exception from RunWorkflowActivity, including
    ''' UserFriendlyException, reaches the caller only as its message through OnError.
    ''' </summary>
    Public Sub DoWork(ByVal callback As ActivityTaskCallback,
                      ByVal profilePath As String,
                      ByVal activityRef As String,
                      ByVal args As Dictionary(Of String, Object),
                      ByVal data As IEnumerable(Of CommandData),
                      ByVal taskVariables As Dictionary(Of String, String))
        _callback = callback
        _data = data
        If taskVariables IsNot Nothing Then
            ' The workflow reads and writes this wrapper, and its contents are copied back out
            ' when the workflow completes.
            _taskVariableDictionary = New Activities.Api.TaskVariableDictionary(taskVariables)
        Else
            ' Cleared so variables from an earlier call on the same instance do not carry into
            ' this run.
            _taskVariableDictionary = Nothing
        End If
        Trace.TraceInformation($"Doing work in appdomain {AppDomain.CurrentDomain.FriendlyName}", NameOf(RunRemoteActivityTask))
        ' A cancel that arrives before this point gives OnAborted without OnStarted.
        If _internalCancellationToken.IsCancellationRequested Then
            _callback.OnAborted()
            Exit Sub
        End If
        _callback.OnStarted()
        Try
            ' The product name is the last dotted part of the assembly name, for example
            ' "SolbeLia.CustomWorks.ActivityService" gives "ActivityService".
            UsageProxy.Application.InitializeUsageProxy(Me.GetType().Assembly.GetName.Name.Split("."c).Last(), My.Application.Info.Version)
            Using New UsageProxy.CustomWorks6.ActivityServiceTask($"Profile: {profilePath}, activityRef: {activityRef}")
                RunWorkflowActivity(profilePath, activityRef, args)
            End Using
        Catch ex As Exception
            _callback.OnError(ex.Message)
        Finally
            ' Runs on success, error or abort, so the proxy opened above is always terminated.
            UsageProxy.Application.TerminateUsageProxy()
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same initialize and teardown sequence as a real run, but with no feed subscription,
    ''' no profile and no workflow.
    ''' </summary>
    Public Sub PreLoadAssemblies()
        UsageProxy.Application.InitializeUsageProxy(Me.GetType().Assembly.GetName.Name.Split("."c).Last(), My.Application.Info.Version)
        _application = New Application(Me)
        Me.InitializeServices()
        _application.InitializeApplication()
        Me.TerminateServices()
        _application.Dispose()
        _application = Nothing
        UsageProxy.Application.TerminateUsageProxy()
    End Sub

    Private Sub RunWorkflowActivity(ByVal profilePath As String,
                                    ByVal activityRef As String,
                                    ByVal args As Dictionary(Of String, Object))

        _application = New Application(Me)
        ' Only feeds whose level is at or below Verbose become progress messages. The subscription
        ' is disposed after the Finally block below has run.
        Using _application.Where(Function(f) f.Level <= FeedLevel.Verbose).Subscribe(
                Sub(feed)
                    _callback.OnProgress(feed.Message)
                End Sub)
            Try
                Me.InitializeServices()
                _application.InitializeApplication()
                ' Keys the caller already put in args win. For example, a caller-supplied
                ' "TaskVariables" entry is kept, and the stored dictionary is not used.
                If Not args.ContainsKey("TaskVariables") And _taskVariableDictionary IsNot Nothing Then
                    args.Add("TaskVariables", _taskVariableDictionary)
                End If
                If Not args.ContainsKey("CommandArguments") And _data IsNot Nothing Then
                    Dim commandArgs As New EpdmAddinCommandArguments(_data)
                    args.Add("CommandArguments", commandArgs)
                End If
                ' A cancel between setup steps ends the run here and reports OnAborted.
                If _internalCancellationToken.IsCancellationRequested Then
                    _callback.OnAborted()
                    Exit Sub
                End If
                _callback.OnProgress("Starting to run application workflow")
                Dim activeProfile As String
                ' An empty or null path falls back to the profile named in the application
                ' settings.
                If String.IsNullOrEmpty(profilePath) Then
                    _callback.OnProgress($"Using current profile: {_application.ApplicationSettings.ActiveProfile}")
                    _application.ActivateProfile(_application.ApplicationSettings.ActiveProfile, False, False)
                Else
                    If Not IO.File.Exists(profilePath) Then
                        Throw New UserFriendlyException($"Failed to start application workflow, profile not found: {profilePath}")
                    End If
                    _callback.OnProgress($"Loading profile: {profilePath}")
                    ' Activating a file changes the active-profile setting, so the old value is
                    ' saved and written back. If settings say "A" and profilePath is "B", B is
                    ' loaded but settings still read "A" afterwards.
                    activeProfile = _application.ApplicationSettings.ActiveProfile
                    _application.ActivateProfile(profilePath, False, False)
                    _application.ApplicationSettings.ActiveProfile = activeProfile
                End If
                If _internalCancellationToken.IsCancellationRequested Then
                    _callback.OnAborted()
                    Exit Sub
                End If
                ' The profile must have at least one child under its activities section before the
                ' named activity is looked up.
                If CType(_application.Profile.Root.Modes.Properties.Activities, ProfileSection).Children.Count = 0 Then
                    Throw New UserFriendlyException("Failed to run command line activity: profile contains no command line activities.")
                End If

                ' activityRef must name a node somewhere in the profile tree, otherwise the run
                ' fails with a user-facing message.
                If _application.Profile.Root.FindChild(activityRef, False) Is Nothing Then
                    Dim msg As New System.Text.StringBuilder
                    msg.Append("Activity not found: ")
                    msg.AppendLine(activityRef)
                    Throw New UserFriendlyException(msg.ToString)
                End If
                If _internalCancellationToken.IsCancellationRequested Then
                    _callback.OnAborted()
                    Exit Sub
                End If
                ' The token is passed on so Abort during the run reaches the workflow. The
                ' completion handler copies task variables into a fresh dictionary, or sends an
                ' empty one when there are none.
                _application.RunApplicationWorkflow(activityRef,
                                                    args,
                                                        Sub()
                                                        End Sub,
                                                        Sub(result, message, returnValue)
                                                            Dim outValues As Dictionary(Of String, String) = New Dictionary(Of String, String)
                                                            If _taskVariableDictionary IsNot Nothing Then
                                                                _taskVariableDictionary.CopyTo(outValues)
                                                            End If
                                                            Trace.TraceInformation("Workflow was completed.", NameOf(RunRemoteActivityTask))
                                                            _callback.OnCompleted(result, message, outValues)
                                                        End Sub,
                                                        Sub()
                                                            Trace.TraceInformation("Workflow was aborted.", NameOf(RunRemoteActivityTask))
                                                            _callback.OnAborted()
                                                        End Sub,
                                                        Sub(ex)
                                                            Trace.TraceInformation($"Unhandled exception occured: {ex.Message}", NameOf(RunRemoteActivityTask))
                                                            _callback.OnError("Unhandled exception occured: " & vbCrLf & ex.Message)
                                                        End Sub,
                                                    _internalCancellationToken)
            Catch
                ' Rethrows the exception unchanged so DoWork can report it through OnError.
                Throw
            Finally
                ' Services are torn down and the application disposed even when profile or
                ' activity checks throw or a cancel ends the run early.
                Me.TerminateServices()
                _application.Dispose()
            End Try
        End Using
    End Sub
#End Region

#Region "Interfaces"
#Region "Interface IApplicationHost"
    ''' <summary>
    ''' Application services come first, then the mode factory, the sequencer factory and a Services
    ''' instance with CAD session and file system enabled. GetService relies on _modeFactory and
    ''' _services being set here.
    ''' </summary>
    Private Sub InitializeServices() Implements IApplicationHost.InitializeServices
        _application.InitializeServices()
        _modeFactory = New CallingAssemblyModeFactory(_application)
        _modeFactory.Initialize(NameOf(RunRemoteActivityTask))
        _sequencerFactory = New ApplicationSequencerFactory(_application)
        _sequencerFactory.Initialize()
        Dim options As New ServiceOptions With {.UseCadSession = True, .UseFileSystem = True}
        _services = New Services(_application, options)
    End Sub

    ''' <summary>
    ''' Runs after every initialization in this class, before the application is disposed.
    ''' </summary>
    Private Sub TerminateServices() Implements IApplicationHost.TerminateServices
        _modeFactory = Nothing
        _services.Dispose()
        _services = Nothing
    End Sub
#End Region

    Public Sub Close() Implements IApplicationHost.Close
    End Sub

    Public Event Closing As EventHandler Implements IApplicationHost.Closing

    ''' <summary>
    ''' Zero, because this host owns no window.
    ''' </summary>
    Public ReadOnly Property HWnd As Integer Implements IApplicationHost.HWnd
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property HostType As ApplicationHostType Implements IApplicationHost.HostType
        Get
            ' Marks the host as a service rather than an interactive application.
            Return ApplicationHostType.ApplicationService
        End Get
    End Property

    Sub OnCompleted()
    End Sub
    ''' <summary>
    ''' Forwards only the exception message, not the exception itself.
    ''' </summary>
    Sub OnError(ex As Exception)
        _callback.OnError(ex.Message)
    End Sub

    Sub OnNext(value As IFeed)
        _callback.OnProgress(value.Message)
    End Sub

    ''' <summary>
    ''' Checks this host first, then the mode factory, and only then falls back to Services. For
    ''' example, asking for IApplicationHost returns this object.
    ''' </summary>
    Function GetService(Of T As Class)() As T Implements IApplicationHost.GetService
        For Each obj In {Me, _modeFactory}
            If GetType(T).IsAssignableFrom(obj.GetType()) Then
                Return obj
            End If
        Next
        Return _services.GetService(Of T)()
    End Function

    Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean Implements IApplicationHost.CanActivateMode
        ' Any mode descriptor is accepted.
        Return True
    End Function

#End Region
End Class
End Namespace
