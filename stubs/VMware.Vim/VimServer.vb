' Stand-in for a vSphere management server, not rebuilt: its inventory loads from inventory.json
' beside this assembly, and its state (sessions, power states, events) lasts for the process.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions

Public Class VimServer
    Friend Shared ReadOnly Json As New JsonSerializerOptions With {.IncludeFields = True, .PropertyNameCaseInsensitive = True}
    Private Shared _current As VimServer

    ' Read from inventory.json.
    Public Name As String
    Public Users As Dictionary(Of String, String)
    Public Datacenters As List(Of Datacenter)
    Public Folders As List(Of Folder)
    Public Clusters As List(Of ClusterComputeResource)
    Public Hosts As List(Of HostSystem)
    Public Datastores As List(Of Datastore)
    Public VirtualMachines As List(Of VirtualMachine)
    Public Events As List(Of [Event])
    Public Counters As List(Of PerfCounterInfo)
    Public Samples As List(Of PerfSample)

    Private ReadOnly _sessions As New Dictionary(Of String, String)
    Friend ReadOnly Collectors As New Dictionary(Of String, Integer)
    Private _collectorCount As Integer

    Shared Sub New()
        Json.Converters.Add(New JsonStringEnumConverter())
    End Sub

    ''' <summary>The server of this process, loaded from the inventory on first use.</summary>
    Public Shared ReadOnly Property Current As VimServer
        Get
            If _current Is Nothing Then Reset()
            Return _current
        End Get
    End Property

    ''' <summary>Starts the server afresh from inventory.json.</summary>
    Public Shared Sub Reset()
        Dim file As String = Path.Combine(Path.GetDirectoryName(GetType(VimServer).Assembly.Location), "inventory.json")
        _current = JsonSerializer.Deserialize(Of VimServer)(System.IO.File.ReadAllText(file), Json)
    End Sub

    Friend Function Login(userName As String, password As String) As UserSession
        If userName Is Nothing OrElse Not Users.ContainsKey(userName) OrElse Users(userName) <> password Then
            Throw New VimException("Cannot complete login due to an incorrect user name or password.")
        End If
        Dim session As New UserSession With {.Key = Guid.NewGuid().ToString}
        _sessions.Add(session.Key, userName)
        AddEvent("User " & userName & " logged in")
        Return session
    End Function

    Friend Function HasSession(key As String) As Boolean
        Return key IsNot Nothing AndAlso _sessions.ContainsKey(key)
    End Function

    Friend Function SessionIsActive(key As String, userName As String) As Boolean
        Return HasSession(key) AndAlso String.Equals(_sessions(key), userName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Ends a session, as an administrator or a time-out does; its client's calls then fail.</summary>
    Public Sub EndSession(key As String)
        _sessions.Remove(key)
    End Sub

    Private Sub AddEvent(message As String)
        Events.Add(New [Event] With {.FullFormattedMessage = message})
    End Sub

    Friend Function Entity(moRef As ManagedObjectReference) As EntityViewBase
        Return FindEntities(GetType(EntityViewBase), Nothing).First(Function(e) e.MoRef.Value = moRef.Value)
    End Function

    ''' <summary>
    ''' The entities of viewType whose property at each filter key, a dotted path such as
    ''' "Summary.Vm" matched ignoring case, holds a match of that entry's regular expression,
    ''' ignoring case; a reference reads as its Value, an enum as its name.
    ''' </summary>
    Friend Function FindEntities(viewType As Type, filter As NameValueCollection) As List(Of EntityViewBase)
        Dim all As IEnumerable(Of EntityViewBase) = Datacenters.Cast(Of EntityViewBase).Concat(Folders).Concat(Clusters).Concat(Hosts).Concat(Datastores).Concat(VirtualMachines)
        Return all.Where(Function(e) viewType.IsInstanceOfType(e) AndAlso (filter Is Nothing OrElse filter.AllKeys.All(Function(key) Matches(e, key, filter(key))))).ToList
    End Function

    Private Shared Function Matches(entity As Object, path As String, text As String) As Boolean
        Dim value As Object = entity
        For Each name As String In path.Split("."c)
            If value Is Nothing Then Return False
            value = value.GetType().GetField(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)?.GetValue(value)
        Next
        If TypeOf value Is ManagedObjectReference Then value = DirectCast(value, ManagedObjectReference).Value
        Return value IsNot Nothing AndAlso Regex.IsMatch(value.ToString, text, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>Moves the VM into state when it is in one of the states from, and logs it; else refuses.</summary>
    Friend Sub ChangePowerState(vm As ManagedObjectReference, done As String, state As VirtualMachinePowerState, ParamArray from As VirtualMachinePowerState())
        Dim entity As VirtualMachine = DirectCast(Me.Entity(vm), VirtualMachine)
        If Not from.Contains(entity.Runtime.PowerState) Then
            Throw New VimException("The attempted operation cannot be performed in the current state (" & entity.Runtime.PowerState.ToString & ").")
        End If
        entity.Runtime.PowerState = state
        AddEvent(entity.Name & " " & done)
    End Sub

    Friend Function CreateCollector() As ManagedObjectReference
        _collectorCount += 1
        Dim collector As New ManagedObjectReference("EventHistoryCollector", "collector-" & _collectorCount)
        Collectors.Add(collector.Value, 10)
        Return collector
    End Function
End Class

''' <summary>The samples of one metric of one entity, oldest first.</summary>
Public Class PerfSample
    Public Entity As String
    Public CounterId As Integer
    Public Instance As String
    Public Values As Long()
End Class
