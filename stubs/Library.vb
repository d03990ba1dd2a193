' Plain stand-in for the library of the host application framework, which can't be had: profile
' files, settings, services and the factories a host initializes.
Imports System.Configuration
Imports System.Dynamic
Imports HostApplication = SolbeLia.CustomWorks.Application

Namespace SolbeLia.Library.Application

    ''' <summary>
    ''' The host's stored settings. The active profile starts from the program's config, a path
    ''' relative to the program's folder, and a change lasts as long as this object.
    ''' </summary>
    Public Class ApplicationSettings

        Public Property ActiveProfile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(ConfigurationManager.AppSettings("ActiveProfile"), ""))

    End Class

    ''' <summary>
    ''' A profile file: an XML document whose elements are the profile's sections.
    ''' </summary>
    Public Class ApplicationProfile

        Private Sub New(root As ProfileSection)
            Me.Root = root
        End Sub

        ''' <summary>
        ''' The root section, whose child sections are reached late-bound by their element names.
        ''' </summary>
        Public ReadOnly Property Root As Object

        Public Shared Function Load(path As String) As ApplicationProfile
            Return New ApplicationProfile(New ProfileSection(XDocument.Load(path).Root))
        End Function

    End Class

    ''' <summary>
    ''' One element of a profile file, identified by its id attribute.
    ''' </summary>
    Public Class ProfileSection
        Inherits DynamicObject

        Private ReadOnly _element As XElement

        Public Sub New(element As XElement)
            _element = element
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return _element.@id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _element.Name.LocalName
            End Get
        End Property

        Public ReadOnly Property Children As List(Of ProfileSection)
            Get
                Return _element.Elements().Select(Function(e) New ProfileSection(e)).ToList()
            End Get
        End Property

        Public Function GetAttribute(name As String) As String
            Return _element.Attribute(name)?.Value
        End Function

        ''' <summary>
        ''' Finds the section with the given id anywhere below this one, or Nothing.
        ''' </summary>
        Public Function FindChild(id As String, ignoreCase As Boolean) As ProfileSection
            Dim comparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim found = _element.Descendants().FirstOrDefault(Function(e) String.Equals(e.@id, id, comparison))
            Return If(found Is Nothing, Nothing, New ProfileSection(found))
        End Function

        ''' <summary>
        ''' A member name reaches the child element of that name.
        ''' </summary>
        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            Dim child = _element.Element(binder.Name)
            result = If(child Is Nothing, Nothing, New ProfileSection(child))
            Return child IsNot Nothing
        End Function

    End Class

    Public Class UserFriendlyException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class

    Public Class ServiceOptions
        Public Property UseCadSession As Boolean
        Public Property UseFileSystem As Boolean
    End Class

    ''' <summary>
    ''' The services an application run can ask for: the application and its options.
    ''' </summary>
    Public Class Services
        Implements IDisposable

        Private ReadOnly _services As New List(Of Object)

        Public Sub New(app As HostApplication, options As ServiceOptions)
            _services.Add(app)
            _services.Add(options)
        End Sub

        Public Function GetService(Of T)() As T
            Return _services.OfType(Of T)().FirstOrDefault()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _services.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' A service has no modes to offer, so initializing only names the host.
    ''' </summary>
    Public MustInherit Class ModeFactory

        Public Sub Initialize(hostName As String)
            Trace.TraceInformation($"Mode factory initialized for {hostName}.")
        End Sub

    End Class

    Public Class CallingAssemblyModeFactory
        Inherits ModeFactory

        Public Sub New(app As HostApplication)
        End Sub

    End Class

    ''' <summary>
    ''' The application runs its workflow steps itself, so there is no sequencer to set up.
    ''' </summary>
    Public Class ApplicationSequencerFactory

        Public Sub New(app As HostApplication)
        End Sub

        Public Sub Initialize()
            Trace.TraceInformation("Sequencer factory initialized.")
        End Sub

    End Class

End Namespace
