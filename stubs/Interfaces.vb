' Plain stand-in for the interfaces that the host application framework shares with its hosts,
' which can't be had.
Namespace SolbeLia.Interfaces.Application

    Public Enum ApplicationHostType
        ApplicationService
    End Enum

    Public Interface IApplicationModeDescriptor
    End Interface

    Public Interface IApplicationHost
        Sub InitializeServices()
        Sub TerminateServices()
        Sub Close()
        Event Closing As EventHandler
        ReadOnly Property HWnd As Integer
        ReadOnly Property HostType As ApplicationHostType
        Function GetService(Of T As Class)() As T
        Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean
    End Interface

    ''' <summary>
    ''' Levels from the most to the least important, so a subscriber keeps those at or below a level.
    ''' </summary>
    Public Enum FeedLevel
        [Error]
        Warning
        Information
        Verbose
        Debug
    End Enum

    ''' <summary>
    ''' One message that the application publishes to its subscribers.
    ''' </summary>
    Public Interface IFeed
        ReadOnly Property Message As String
        ReadOnly Property Level As FeedLevel
    End Interface

End Namespace
