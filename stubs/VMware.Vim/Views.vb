' Stand-in for VMware's client library VMware.Vim: the views of the server's managed objects and
' the data they carry, with only the members that nsvmware uses. A view found through
' FindEntityViews is a copy of the server's entity; its methods act on the server.

Public Class ViewBase
    Friend Client As VimClientImpl
    Public MoRef As ManagedObjectReference

    Public Sub New()
    End Sub

    Public Sub New(client As VimClientImpl, moRef As ManagedObjectReference)
        Me.Client = client
        Me.MoRef = moRef
    End Sub
End Class

Public Class EntityViewBase
    Inherits ViewBase
    Public Name As String
End Class

Public Class Datacenter
    Inherits EntityViewBase
    Public HostFolder As ManagedObjectReference
    Public VmFolder As ManagedObjectReference
End Class

Public Class Folder
    Inherits EntityViewBase
End Class

Public Class ClusterComputeResource
    Inherits EntityViewBase
    Public Summary As ClusterComputeResourceSummary
End Class

''' <summary>CPU in MHz, TotalMemory in bytes, EffectiveMemory in MB.</summary>
Public Class ClusterComputeResourceSummary
    Public TotalCpu As Integer
    Public TotalMemory As Long
    Public EffectiveCpu As Integer
    Public EffectiveMemory As Long
    Public NumEffectiveHosts As Integer
End Class

Public Class Datastore
    Inherits EntityViewBase
    Public Summary As DatastoreSummary

    ''' <summary>
    ''' This stub also copies the server's fresh summary into this view; in VMware.Vim the call only
    ''' asks the server to refresh, and the view's own Summary stays as it was until the view is
    ''' updated.
    ''' </summary>
    Public Sub RefreshDatastore()
        Summary = VimClientImpl.Copy(DirectCast(Client.Server.Entity(MoRef), Datastore).Summary)
    End Sub
End Class

''' <summary>Sizes in bytes.</summary>
Public Class DatastoreSummary
    Public Datastore As ManagedObjectReference
    Public Capacity As Long
    Public FreeSpace As Long
End Class

Public Class HostSystem
    Inherits EntityViewBase
    Public Summary As HostListSummary
    Public Hardware As HostHardwareInfo
    Public ConfigManager As HostConfigManager
    Public Config As HostConfigInfo
End Class

Public Class HostListSummary
    Public Host As ManagedObjectReference
    Public Hardware As HostHardwareSummary
    Public QuickStats As HostListSummaryQuickStats
End Class

Public Class HostHardwareSummary
    Public Uuid As String
End Class

''' <summary>CPU use in MHz, memory use in MB.</summary>
Public Class HostListSummaryQuickStats
    Public OverallCpuUsage As Integer
    Public OverallMemoryUsage As Integer
End Class

''' <summary>MemorySize in bytes.</summary>
Public Class HostHardwareInfo
    Public MemorySize As Long
    Public CpuInfo As HostCpuInfo
End Class

''' <summary>Hz is the speed of one core.</summary>
Public Class HostCpuInfo
    Public NumCpuCores As Integer
    Public NumCpuPackages As Integer
    Public Hz As Long
End Class

Public Class HostConfigManager
    Public NetworkSystem As ManagedObjectReference
End Class

Public Class HostConfigInfo
    Public Network As HostNetworkInfo
End Class

Public Class HostNetworkInfo
    Public Pnic As PhysicalNic()
End Class

Public Class PhysicalNic
    Public Device As String
    Public Mac As String
    Public LinkSpeed As PhysicalNicLinkInfo
End Class

Public Class PhysicalNicLinkInfo
    Public SpeedMb As Integer
End Class

Public Class HostNetworkSystem
    Inherits ViewBase

    Public Sub New(client As VimClientImpl, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    ''' <summary>One hint for each of the devices that the host has.</summary>
    Public Function QueryNetworkHint(device As String()) As PhysicalNicHintInfo()
        Dim host As HostSystem = Client.Server.Hosts.First(Function(h) h.ConfigManager.NetworkSystem.Value = MoRef.Value)
        Return device.Where(Function(d) host.Config.Network.Pnic.Any(Function(p) p.Device = d)).Select(Function(d) New PhysicalNicHintInfo With {.Device = d}).ToArray
    End Function
End Class

Public Class PhysicalNicHintInfo
    Public Device As String
End Class

Public Class VirtualMachine
    Inherits EntityViewBase
    Public Summary As VirtualMachineSummary
    Public Config As VirtualMachineConfigInfo
    Public Runtime As VirtualMachineRuntimeInfo
    Public Guest As GuestInfo
    Public Snapshot As VirtualMachineSnapshotInfo

    ''' <summary>
    ''' The host argument is ignored here, while VMware.Vim passes it to the server, which powers
    ''' the VM on on that host.
    ''' </summary>
    Public Sub PowerOnVM(host As ManagedObjectReference)
        Client.Server.ChangePowerState(MoRef, "is powered on", VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.poweredOff, VirtualMachinePowerState.suspended)
    End Sub

    Public Sub PowerOffVM()
        Client.Server.ChangePowerState(MoRef, "is powered off", VirtualMachinePowerState.poweredOff, VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.suspended)
    End Sub

    ''' <summary>
    ''' The power state changes at once in this stub and needs no guest tools; the real call only
    ''' asks the guest operating system to act and returns before it has done so.
    ''' </summary>
    Public Sub ShutdownGuest()
        Client.Server.ChangePowerState(MoRef, "guest is shut down", VirtualMachinePowerState.poweredOff, VirtualMachinePowerState.poweredOn)
    End Sub

    Public Sub StandbyGuest()
        Client.Server.ChangePowerState(MoRef, "guest is put on standby", VirtualMachinePowerState.suspended, VirtualMachinePowerState.poweredOn)
    End Sub

    Public Sub RebootGuest()
        Client.Server.ChangePowerState(MoRef, "guest is rebooted", VirtualMachinePowerState.poweredOn, VirtualMachinePowerState.poweredOn)
    End Sub
End Class

Public Enum VirtualMachinePowerState
    poweredOff
    poweredOn
    suspended
End Enum

Public Class VirtualMachineSummary
    Public Vm As ManagedObjectReference
    Public Config As VirtualMachineConfigSummary
End Class

Public Class VirtualMachineConfigSummary
    Public Uuid As String
    Public InstanceUuid As String
    Public VmPathName As String
End Class

Public Class VirtualMachineConfigInfo
    Public InstanceUuid As String
End Class

Public Class VirtualMachineRuntimeInfo
    Public Host As ManagedObjectReference
    Public PowerState As VirtualMachinePowerState
End Class

Public Class GuestInfo
    Public HostName As String
    Public Net As GuestNicInfo()
End Class

Public Class GuestNicInfo
    Public IpAddress As String()
End Class

Public Class VirtualMachineSnapshotInfo
    Public CurrentSnapshot As ManagedObjectReference
    Public RootSnapshotList As VirtualMachineSnapshotTree()
End Class

Public Class VirtualMachineSnapshotTree
    Public Snapshot As ManagedObjectReference
    Public ChildSnapshotList As VirtualMachineSnapshotTree()
End Class

Public Class SessionManager
    Inherits ViewBase

    Public Sub New(client As VimClientImpl, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Function SessionIsActive(sessionID As String, userName As String) As Boolean
        Return Client.Server.SessionIsActive(sessionID, userName)
    End Function
End Class

Public Class ServiceInstance
    Inherits ViewBase

    Public Sub New(client As VimClientImpl, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    ''' <summary>The server runs on this machine, so its time is this machine's.</summary>
    Public Function CurrentTime() As DateTime
        Client.Server()
        Return DateTime.Now
    End Function
End Class

Public Class EventManager
    Inherits ViewBase

    Public Sub New(client As VimClientImpl, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    ''' <summary>
    ''' The filter is ignored, so every collector pages over all of the server's events, unlike
    ''' VMware.Vim, where the spec selects the events.
    ''' </summary>
    Public Function CreateCollectorForEvents(filter As EventFilterSpec) As ManagedObjectReference
        Return Client.Server.CreateCollector()
    End Function
End Class

Public Class EventFilterSpec
End Class

Public Class EventHistoryCollector
    Inherits ViewBase

    Public Sub New(client As VimClientImpl, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Sub SetCollectorPageSize(maxCount As Integer)
        Client.Server.Collectors(MoRef.Value) = maxCount
    End Sub

    Public Sub DestroyCollector()
        Client.Server.Collectors.Remove(MoRef.Value)
    End Sub

    ''' <summary>The newest events first, as many as the page size.</summary>
    Public ReadOnly Property LatestPage As [Event]()
        Get
            Dim server As VimServer = Client.Server
            Return Enumerable.Reverse(server.Events).Take(server.Collectors(MoRef.Value)).ToArray
        End Get
    End Property
End Class

Public Class [Event]
    Public FullFormattedMessage As String
End Class

Public Class PerformanceManager
    Inherits ViewBase

    Public Sub New(client As VimClientImpl, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    ''' <summary>The metrics that the server has samples of for the entity.</summary>
    Public Function QueryAvailablePerfMetric(entity As ManagedObjectReference, beginTime As DateTime?, endTime As DateTime?, intervalId As Integer?) As PerfMetricId()
        ' The time range and interval are ignored here; the real server narrows the metrics by
        ' them.
        Return Client.Server.Samples.Where(Function(s) s.Entity = entity.Value).Select(Function(s) New PerfMetricId With {.CounterId = s.CounterId, .Instance = s.Instance}).ToArray
    End Function

    Public Function QueryPerfCounter(counterId As Integer()) As PerfCounterInfo()
        Return Client.Server.Counters.Where(Function(c) counterId.Contains(c.Key)).ToArray
    End Function

    ''' <summary>For each spec, the newest MaxSample samples of each of its metrics.</summary>
    Public Function QueryPerf(querySpec As PerfQuerySpec()) As PerfEntityMetricBase()
        Dim server As VimServer = Client.Server
        ' StartTime, EndTime, IntervalId and Format are ignored in this stub, which keeps only the
        ' newest MaxSample values; the real server applies them.
        Return querySpec.Select(Function(spec) New PerfEntityMetric With {
            .Value = spec.MetricId.Select(Function(id) New PerfMetricIntSeries With {
                .Value = server.Samples.Where(Function(s) s.Entity = spec.Entity.Value AndAlso s.CounterId = id.CounterId AndAlso s.Instance = id.Instance).SelectMany(Function(s) s.Values).TakeLast(spec.MaxSample).ToArray}).ToArray}).ToArray
    End Function
End Class

Public Class PerfMetricId
    Public CounterId As Integer
    Public Instance As String
End Class

Public Class PerfCounterInfo
    Public Key As Integer
    Public NameInfo As ElementDescription
    Public GroupInfo As ElementDescription
    Public UnitInfo As ElementDescription
    Public RollupType As PerfSummaryType
    Public StatsType As String
    Public Level As Integer
End Class

Public Class ElementDescription
    Public Key As String
    Public Label As String
    Public Summary As String
End Class

Public Enum PerfSummaryType
    average
    summation
End Enum

Public Class PerfQuerySpec
    Public Entity As ManagedObjectReference
    Public MetricId As PerfMetricId()
    Public MaxSample As Integer
    Public StartTime As DateTime
    Public EndTime As DateTime
    Public IntervalId As Integer
    Public Format As String
End Class

Public Class PerfEntityMetricBase
End Class

Public Class PerfEntityMetric
    Inherits PerfEntityMetricBase
    Public Value As PerfMetricSeries()
End Class

Public Class PerfMetricSeries
End Class

Public Class PerfMetricIntSeries
    Inherits PerfMetricSeries
    Public Value As Long()
End Class
