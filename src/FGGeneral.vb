' The records that VMwareAgent fills and hands to its caller.
Namespace Global.FGGeneral

    Public Class DeviceCredential
        Public Username As String
        Public Password As String
    End Class

    ''' <summary>Sizes in bytes.</summary>
    Public Class vmDatastore
        Public Name As String
        Public vmID As String
        Public FreeStorage As Long
        Public TotalStorage As Long
        Public UsedStorage As Long
    End Class

    ''' <summary>Sizes in bytes; Loss is 100 when the datastore was not found, response in ms.</summary>
    Public Class StorageData
        Public freestorage As Long
        Public totalstorage As Long
        Public usedstorage As Long
        Public Loss As Integer
        Public response As Long
    End Class

    Public Class vmGuest
        Public vmMoref As String
        Public vmUUID As String
        Public vmInstanceUUID As String
        Public vmPath As String
        Public Name As String
        Public Hostname As String
        Public IPAddresses As List(Of String)
        Public vmSnapshot As Boolean
    End Class

    Public Class vmHost
        Public vmMoref As String
        Public vmUUID As String
        Public Name As String
        Public Hostname As String
    End Class

    Public Class vmDatacenter
        Public vmMoref As String
        Public Name As String
        Public HostFolder As String
        Public VMFolder As String
    End Class

    ''' <summary>CPU in MHz, memory in bytes.</summary>
    Public Class vmCluster
        Public vmMoRef As String
        Public Name As String
        Public TotalCPU As Integer
        Public TotalMemory As Long
        Public EffectiveCPU As Integer
        Public EffectiveMemory As Long
        Public EffectiveHosts As Integer
    End Class

    ''' <summary>Memory in bytes and percent; Loss is 100 when no figures could be read.</summary>
    Public Class MemoryData
        Public freememory As Long
        Public totalmemory As Long
        Public usedmemory As Long
        Public usedmemoryPercent As Integer
        Public freememoryPercent As Integer
        Public LastCheck As Integer
        Public Loss As Integer
    End Class

    ''' <summary>avgval is the used CPU in percent; Loss is 100 when the host was not found.</summary>
    Public Class CPUData
        Public avgval As Integer
        Public Loss As Integer
    End Class

    ''' <summary>One interface as the IF-MIB describes it.</summary>
    Public Class SNMP_Interface_status
        Public IfDescr As String
        Public NodeIfName As String
        Public IfSpeed As Long
        Public IfOperStatus As InterfaceOperationalStatus
        Public IfAdminStatus As InterfaceAdminStatus
        Public IfType As InterfaceTypeList
        Public IfPhysAddress As String
    End Class

    Public Enum InterfaceOperationalStatus
        Up = 1
        Down = 2
    End Enum

    Public Enum InterfaceAdminStatus
        Up = 1
    End Enum

    Public Enum InterfaceTypeList
        ethernetCsmacd = 6
    End Enum

End Namespace
