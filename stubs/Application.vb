' Plain stand-in for the host application framework's Application class, which can't be had. It
' loads a profile file and runs one of its sections step by step, publishing each step as a feed.
Imports System.Reactive.Subjects
Imports System.Threading
Imports SolbeLia.CustomWorks.Activities.Api
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library.Application

Namespace SolbeLia.CustomWorks

    Public Class Application
        Implements IObservable(Of IFeed), IDisposable

        Private ReadOnly _feeds As New Subject(Of IFeed)

        ''' <summary>
        ''' The stand-in asks nothing of its host.
        ''' </summary>
        Public Sub New(host As IApplicationHost)
        End Sub

        Public ReadOnly Property ApplicationSettings As New ApplicationSettings

        Public ReadOnly Property Profile As ApplicationProfile

        Public Sub InitializeServices()
            Trace.TraceInformation("Application services initialized.")
        End Sub

        Public Sub InitializeApplication()
            Trace.TraceInformation("Application initialized.")
        End Sub

        ''' <summary>
        ''' Loads the profile file and makes it the active profile. The stand-in has no interface
        ''' and no profile events, so the two flags change nothing here.
        ''' </summary>
        Public Sub ActivateProfile(path As String, interactive As Boolean, raiseEvents As Boolean)
            _Profile = ApplicationProfile.Load(path)
            ApplicationSettings.ActiveProfile = path
        End Sub

        ''' <summary>
        ''' Runs the steps of the section activityRef in order. Each child element is a step:
        ''' Message (text, and an optional level), SetVariable (name, value) in the task variables,
        ''' or Wait (milliseconds). Cancellation ends the run with aborted between steps and during a
        ''' wait.
        ''' </summary>
        Public Sub RunApplicationWorkflow(activityRef As String,
                                          args As Dictionary(Of String, Object),
                                          started As Action,
                                          completed As Action(Of Boolean, String, Object),
                                          aborted As Action,
                                          faulted As Action(Of Exception),
                                          cancellation As CancellationTokenSource)
            Try
                started()
                For Each pair In args
                    If TypeOf pair.Value Is IEpdmCommandArgumentList Then
                        For Each argument As IEpdmCommandArgument In pair.Value
                            Publish($"{argument.Name}: {argument.Value}", FeedLevel.Information)
                        Next
                    ElseIf Not TypeOf pair.Value Is TaskVariableDictionary Then
                        Publish($"{pair.Key}: {pair.Value}", FeedLevel.Information)
                    End If
                Next
                For Each stepSection In Profile.Root.FindChild(activityRef, False).Children
                    If cancellation.IsCancellationRequested Then Exit For
                    RunStep(stepSection, args, cancellation.Token)
                Next
                If cancellation.IsCancellationRequested Then
                    aborted()
                Else
                    completed(False, $"Activity {activityRef} completed.", Nothing)
                End If
            Catch ex As Exception
                faulted(ex)
            End Try
        End Sub

        Private Sub RunStep(stepSection As ProfileSection, args As Dictionary(Of String, Object), token As CancellationToken)
            Select Case stepSection.Name
                Case "Message"
                    Publish(stepSection.GetAttribute("text"), [Enum].Parse(GetType(FeedLevel), If(stepSection.GetAttribute("level"), "Information")))
                Case "SetVariable"
                    CType(args("TaskVariables"), TaskVariableDictionary)(stepSection.GetAttribute("name")) = stepSection.GetAttribute("value")
                    Publish($"Set {stepSection.GetAttribute("name")} to {stepSection.GetAttribute("value")}", FeedLevel.Information)
                Case "Wait"
                    Publish($"Waiting {stepSection.GetAttribute("milliseconds")} ms", FeedLevel.Information)
                    token.WaitHandle.WaitOne(CInt(stepSection.GetAttribute("milliseconds")))
                Case Else
                    Throw New NotSupportedException($"Unknown workflow step: {stepSection.Name}")
            End Select
        End Sub

        Private Sub Publish(message As String, level As FeedLevel)
            _feeds.OnNext(New Feed With {.Message = message, .Level = level})
        End Sub

        Public Function Subscribe(observer As IObserver(Of IFeed)) As IDisposable Implements IObservable(Of IFeed).Subscribe
            Return _feeds.Subscribe(observer)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _feeds.OnCompleted()
        End Sub

        Private Class Feed
            Implements IFeed
            Public Property Message As String Implements IFeed.Message
            Public Property Level As FeedLevel Implements IFeed.Level
        End Class

    End Class

End Namespace
