Imports FGGeneral
Imports nsvmware
Imports VMware.Vim
Imports Xunit

' One class, so the tests run one after another; each starts the stand-in server afresh and logs in.
Public Class VMwareAgentTests
    Private ReadOnly Credential As New DeviceCredential With {.Username = "monitor", .Password = "Monitor#1"}
    Private ReadOnly Agent As New VMwareAgent

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a reloaded inventory, fresh
    ''' sessions and power states, and an agent that is already logged in.
    ''' </summary>
    Public Sub New()
        VimServer.Reset()
        Assert.True(Agent.Login("localhost", Credential))
    End Sub

    <Fact>
    Public Sub LoginGivesFalseWithTheReasonForEachMistake()
        Dim agent As New VMwareAgent
        Dim reasons As New List(Of String)
        AddHandler agent.ErrorMessage, Sub(message) reasons.Add(message)

        ' Each mistake gives False rather than an exception, and StatusMessage names the failing
        ' step.
        Assert.False(agent.Login("", Credential))
        Assert.StartsWith("No Servername", agent.StatusMessage)
        Assert.False(agent.Login("localhost", Nothing))
        Assert.StartsWith("No Credentials", agent.StatusMessage)
        Assert.False(agent.Login("localhost", New DeviceCredential With {.Username = "monitor", .Password = "wrong"}))
        Assert.Equal("Failed to connect to localhost", agent.StatusMessage)
        ' The ErrorMessage event carries the server's reason: this text comes from the exception
        ' that VimServer.Login throws for a wrong password.
        Assert.Contains("incorrect user name or password", reasons.Last)
        Assert.False(agent.Login("vc.example", Credential))
        Assert.Equal("Failed to connect to vc.example", agent.StatusMessage)
        ' This reason comes from Connect, which refuses any name other than the inventory's server
        ' name.
        Assert.Contains("could not be resolved", reasons.Last)

        Assert.True(agent.Login("localhost", Credential))
        ' A successful login also raises ErrorMessage, with a success text.
        Assert.Equal("Connected to localhost", reasons.Last)
    End Sub

    <Fact>
    Public Sub IsConnectedKeepsALiveSession()
        Assert.True(Agent.isConnected())
        ' The status message ends with the live session's key.
        Assert.Equal("SessionerManager Connected " & Agent.vmUserSession.Key, Agent.StatusMessage)
    End Sub

    <Fact>
    Public Sub IsConnectedLogsInAgainWhenTheServerEndedTheSession()
        ' An agent that never logged in gives False rather than throwing.
        Assert.False(New VMwareAgent().isConnected())

        Dim oldKey As String = Agent.vmUserSession.Key
        ' Removing the key makes every later client call throw VimException, so isConnected must
        ' log in again; the new session gets a new Guid key.
        VimServer.Current.EndSession(oldKey)
        Assert.True(Agent.isConnected())
        Assert.NotEqual(oldKey, Agent.vmUserSession.Key)
        Assert.Equal("Reconnect Success " & Agent.vmUserSession.Key, Agent.StatusMessage)
    End Sub

    <Fact>
    Public Sub GetDataStoresListsTheSpace()
        Dim store As vmDatastore = Agent.getDataStores().Single(Function(s) s.Name = "datastore1")
        Assert.Equal("datastore-12", store.vmID)
        Assert.Equal(536870912000, store.TotalStorage)
        Assert.Equal(128849018880, store.FreeStorage)
        Assert.Equal(408021893120, store.UsedStorage)
    End Sub

    <Fact>
    Public Sub GetDatastoreDataGivesTheFiguresOrLoss100()
        Dim data As StorageData = Agent.getDatastoreData("datastore-13")
        Assert.Equal(0, data.Loss)
        Assert.Equal(1099511627776 - 824633720832, data.usedstorage)
        Assert.Equal(100, Agent.getDatastoreData("datastore-99").Loss)
        Assert.Equal(100, Agent.getDatastoreData("datastore-1").Loss)
    End Sub

    <Fact>
    Public Sub PowerActionsChangeTheStateOrGiveFalse()
        ' Each call queries the server again, so it sees the power states as they are at that
        ' moment.
        Dim names = Function(state As String) Agent.getAllVMs(state).Select(Function(vm) vm.Name).ToList

        ' Traced: db01 is not powered on at the start, and power-on accepts a VM that is off or
        ' suspended; standby then needs it on, power-off accepts suspended, restart keeps web01
        ' on, and shutdown turns it off.
        Assert.True(Agent.PowerOnGuest("vm-19"))
        Assert.Contains("db01", names("poweredOn"))
        Assert.True(Agent.StandbyGuest("vm-19"))
        Assert.Equal({"db01"}, names("suspended"))
        Assert.True(Agent.PowerOffGuest("vm-19"))
        Assert.True(Agent.RestartGuest("vm-18"))
        Assert.True(Agent.ShutdownGuest("vm-18"))
        ' The order follows the inventory, which the stub's search keeps: vm-18 (web01) comes
        ' before vm-19 (db01).
        Assert.Equal({"web01", "db01"}, names("poweredOff"))

        ' web01 is already off and db01 is not on, so the server refuses both and the agent
        ' returns False.
        Assert.False(Agent.ShutdownGuest("vm-18"))
        Assert.False(Agent.RestartGuest("vm-19"))
        Assert.False(Agent.PowerOnGuest("vm-99"))
        ' vm-1 is a prefix of vm-18 and vm-19; the stub's filter is a case-insensitive regular
        ' expression that also matches substrings, so the agent itself must refuse a partial
        ' match.
        Assert.False(Agent.PowerOnGuest("vm-1"))
    End Sub

    <Fact>
    Public Sub FindsAVMByReferenceAndByInstanceUUID()
        Assert.Equal("web01", Agent.getVMByMoRef("vm-18").Name)
        Assert.Equal("vm-19", Agent.getVMByInstanceUUID("5010c3d4-5e6f-7a8b-9c0d-1e2f3a4b5c6d").MoRef.Value)
        Assert.Null(Agent.getVMByMoRef("vm-99"))
        ' This is only the first part of db01's instance UUID, so it must not match.
        Assert.Null(Agent.getVMByInstanceUUID("5010c3d4"))
    End Sub

    <Fact>
    Public Sub GetAllVMsByStateKeepsIPv4AndTheSnapshotFlag()
        Dim running As List(Of vmGuest) = Agent.getAllVMs("poweredOn")
        Assert.Equal({"web01", "app01"}, running.Select(Function(vm) vm.Name))
        ' Only the IPv4 addresses are expected, in the order the guest reports them.
        Assert.Equal({"192.0.2.21", "198.51.100.21"}, running(0).IPAddresses)
        Assert.True(running(0).vmSnapshot)
        ' A VM without addresses gives an empty list, not Nothing.
        Assert.Empty(running(1).IPAddresses)
        Assert.False(running(1).vmSnapshot)
        ' An empty state gives all three VMs.
        Assert.Equal(3, Agent.getAllVMs("").Count)
    End Sub

    <Fact>
    Public Sub GetAllSnapshotsGivesEveryVMWithItsFlag()
        ' Only web01 has a snapshot, which agrees with the flags at 816 and 818 and with the tree
        ' lookup at 885.
        Assert.Equal({"vm-18"}, Agent.getAllSnapshots().Where(Function(vm) vm.vmSnapshot).Select(Function(vm) vm.vmMoref))
    End Sub

    <Fact>
    Public Sub HostMemoryAndCPUInPercentOrLoss100()
        Dim memory As MemoryData = Agent.getHostMemPerf("4c4c4544-0031-3510-8052-b4c04f4d3532")
        ' 4294967296 is a quarter of 17179869184, which gives the 25 percent used and the 75
        ' percent free.
        Assert.Equal(4294967296, memory.usedmemory)
        Assert.Equal(25, memory.usedmemoryPercent)
        Assert.Equal(75, memory.freememoryPercent)
        Assert.Equal(50, Agent.getHostCPUPerf("4c4c4544-0042-4b10-8031-c2c04f4d3632").avgval)
        Assert.Equal(100, Agent.getHostMemPerf("no-such-host").Loss)
        Assert.Equal(100, Agent.getHostCPUPerf("no-such-host").Loss)
        ' This prefix of a real host UUID must give Loss 100, the same as an unknown host.
        Assert.Equal(100, Agent.getHostMemPerf("4c4c4544").Loss)
    End Sub

    <Fact>
    Public Sub GetAllHostsListsTheHosts()
        Dim host As vmHost = Agent.getAllHosts().Single(Function(h) h.vmMoref = "host-11")
        Assert.Equal("esx02.lab.local", host.Name)
        Assert.Equal("4c4c4544-0042-4b10-8031-c2c04f4d3632", host.vmUUID)
    End Sub

    <Fact>
    Public Sub PhysicalNicsBecomeInterfaceRecords()
        Dim nics As List(Of SNMP_Interface_status) = Agent.getPhysicalNicsFromHostByMoRef("host-10")
        Assert.Equal({"vmnic0", "vmnic1", "vmnic2"}, nics.Select(Function(n) n.IfDescr))
        ' The IfSpeed expected here is 10000000.
        Assert.Equal(10000000, nics(0).IfSpeed)
        ' A NIC whose IfSpeed comes out as 0 is reported Down.
        Assert.Equal(0, nics(1).IfSpeed)
        Assert.Equal(InterfaceOperationalStatus.Down, nics(1).IfOperStatus)
        ' host-1 is a prefix of host-10 and host-11, yet it gives an empty list, not Nothing.
        Assert.Empty(Agent.getPhysicalNicsFromHostByMoRef("host-1"))
        Assert.Equal("00:50:56:a1:00:01", nics(0).IfPhysAddress)
        Assert.Equal(InterfaceTypeList.ethernetCsmacd, nics(0).IfType)
    End Sub

    <Fact>
    Public Sub ListsAndFindsDatacenters()
        Dim datacenter As vmDatacenter = Agent.getAllDatacenters().Single
        Assert.Equal("DC-Main", datacenter.Name)
        ' The folder is written with ManagedObjectReference.ToString, which gives Type, a hyphen
        ' and Value.
        Assert.Equal("Folder-group-v3", datacenter.VMFolder)
        ' The lookup ignores case: dc-main finds DC-Main.
        Assert.Equal(datacenter.vmMoref, Agent.getDatacenterByName("dc-main").vmMoref)
        Assert.Null(Agent.getDatacenterByName("DC-Other"))
        Assert.Null(Agent.getDatacenterByName("DC"))
    End Sub

    <Fact>
    Public Sub ListsClustersWithCPUAndMemory()
        Dim cluster As vmCluster = Agent.getAllClusterComputeRessources().Single
        Assert.Equal("Cluster-01", cluster.Name)
        ' Cluster CPU stays in MHz, the unit the summary uses.
        Assert.Equal(51200, cluster.TotalCPU)
        ' The summary gives EffectiveMemory in MB, and 46080 MB × 1048576 is 48318382080 bytes.
        Assert.Equal(48318382080, cluster.EffectiveMemory)
        Assert.Equal(2, cluster.EffectiveHosts)
    End Sub

    <Fact>
    Public Sub APowerChangeShowsInTheLatestEvents()
        Assert.True(Agent.PowerOffGuest("vm-20"))
        ' The latest page lists the newest event first, so the power-off just made is at index 0;
        ' its text is the VM's name followed by the action.
        Assert.Equal("app01 is powered off", Agent.getLatestEvents()(0))
    End Sub

    <Fact>
    Public Sub GetCurrentSnapShotFindsTheCurrentEntryOfTheTree()
        ' getCurrentSnapShot returns Object, which is cast to the tree entry whose snapshot is the
        ' VM's current one; db01 has none, so it gives Nothing.
        Assert.Equal("snapshot-31", CType(Agent.getCurrentSnapShot("vm-18"), VirtualMachineSnapshotTree).Snapshot.Value)
        Assert.Null(Agent.getCurrentSnapShot("vm-19"))
    End Sub

    <Fact>
    Public Sub ListsFoldersAndFindsOneById()
        Assert.Equal(3, Agent.getAllFolders().Count)
        Assert.Equal("vm", CType(Agent.getFolderByFolderID("group-v3"), List(Of EntityViewBase)).Single.Name)
        ' group-v is only a prefix of group-v3, so it finds nothing.
        Assert.Null(Agent.getFolderByFolderID("group-v"))
    End Sub

    <Fact>
    Public Sub GetClustersGivesTheCluster()
        Assert.Equal("Cluster-01", CType(Agent.getClusters(), List(Of vmCluster)).Single.Name)
    End Sub

    <Fact>
    Public Sub GetIPAddressesFromVMJoinsTheIPv4Addresses()
        ' The IPv4 addresses are joined with a comma and a space.
        Assert.Equal("192.0.2.21, 198.51.100.21", Agent.getIPAddressesFromVM(Agent.getVMByMoRef("vm-18")))
    End Sub

    <Fact>
    Public Sub GetPerfWritesTheCPUUsage()
        Dim output As New DebugLines
        Trace.Listeners.Add(output)
        Try
            ' The Finally removes the listener even when getPerf throws, so it is never left in
            ' the shared Trace.Listeners for other tests.
            Agent.getPerf()
        Finally
            Trace.Listeners.Remove(output)
        End Try
        ' Both sides format with the current culture, so 2345 / 100 compares as 23.45 or as its
        ' local form.
        Assert.Equal((2345 / 100).ToString, output.Written.Last)
    End Sub

    Private Class DebugLines
        Inherits TraceListener
        Public ReadOnly Written As New List(Of String)

        ''' <summary>
        ''' Partial writes are dropped; only whole lines count.
        ''' </summary>
        Public Overrides Sub Write(message As String)
        End Sub

        Public Overrides Sub WriteLine(message As String)
            Written.Add(message)
        End Sub
    End Class
End Class
