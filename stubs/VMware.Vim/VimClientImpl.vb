' Stand-in for VMware's client library VMware.Vim: the client and the plain types that it hands
' out. Every call goes to the stand-in server in VimServer.vb instead of a management server.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Text.Json

Public Class VimClientImpl
    Public ServiceContent As ServiceContent
    Private _server As VimServer
    Private _sessionKey As String

    ''' <summary>Only the server that the inventory names answers.</summary>
    Public Function Connect(serverName As String, protocol As CommunicationProtocol, port As Integer) As ServiceContent
        If Not String.Equals(serverName, VimServer.Current.Name, StringComparison.OrdinalIgnoreCase) Then
            Throw New WebException("The remote name could not be resolved: '" & serverName & "'")
        End If
        _server = VimServer.Current
        ServiceContent = New ServiceContent With {
            .SessionManager = New ManagedObjectReference("SessionManager", "SessionManager"),
            .EventManager = New ManagedObjectReference("EventManager", "EventManager"),
            .PerfManager = New ManagedObjectReference("PerformanceManager", "PerfMgr")}
        Return ServiceContent
    End Function

    Public Function Login(userName As String, password As String) As UserSession
        Dim session As UserSession = _server.Login(userName, password)
        _sessionKey = session.Key
        Return session
    End Function

    ''' <summary>Every call after Login goes through here and fails once the server has ended the session.</summary>
    Friend Function Server() As VimServer
        If _server Is Nothing OrElse Not _server.HasSession(_sessionKey) Then
            Throw New VimException("The session is not authenticated.")
        End If
        Return _server
    End Function

    ''' <summary>
    ''' Copies of the server's entities of viewType whose properties match every filter entry, or
    ''' Nothing when none does.
    ''' </summary>
    Public Function FindEntityViews(viewType As Type, beginEntity As ManagedObjectReference, filter As NameValueCollection, properties As String()) As List(Of EntityViewBase)
        Dim views As New List(Of EntityViewBase)
        For Each entity As EntityViewBase In Server.FindEntities(viewType, filter)
            Dim view As EntityViewBase = Copy(entity)
            view.Client = Me
            views.Add(view)
        Next
        Return If(views.Count = 0, Nothing, views)
    End Function

    Friend Shared Function Copy(Of T)(value As T) As T
        Return JsonSerializer.Deserialize(JsonSerializer.Serialize(value, value.GetType, VimServer.Json), value.GetType, VimServer.Json)
    End Function
End Class

Public Enum CommunicationProtocol
    HTTPS
End Enum

Public Class VimException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ServiceContent
    Public SessionManager As ManagedObjectReference
    Public EventManager As ManagedObjectReference
    Public PerfManager As ManagedObjectReference
End Class

Public Class UserSession
    Public Key As String
End Class

Public Class ManagedObjectReference
    Public Type As String
    Public Value As String

    Public Sub New()
    End Sub

    Public Sub New(type As String, value As String)
        Me.Type = type
        Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
        Return Type & "-" & Value
    End Function
End Class
