' Wraps a vSphere connection made with the VMware.Vim client library. It turns inventory queries,
' performance readings, power operations and server events into the program's own result types.
' Login must run first: it connects over HTTPS on port 443, opens a session and keeps the server,
' credential and session key, which isConnected later uses to check the session and log in again.
' Most lookups call FindEntityViews on the shared vmClient, filter on a property with an escaped,
' anchored pattern, and take the first view returned. Most failures become Nothing, False or a
' Loss of 100, and connection status text goes to StatusMessage and the ErrorMessage event.
Imports VMware.Vim
Imports System.Net.Mail
Imports FGGeneral
Imports System.Net
''' <summary>
''' One instance holds one connection, and every query goes through vmClient. Calling a query before
''' LoginVMware has run makes it throw inside its own Try, so it returns that method's failure
''' value.
''' </summary>
Public Class VMwareAgent
    ''' <summary>
    ''' Created by the first LoginVMware call and reused by later logins; every inventory query and
    ''' view constructor in the class goes through it.
    ''' </summary>
    Public vmClient As VimClientImpl
    ''' <summary>
    ''' Service content returned by the last Connect; getLatestEvents reads its EventManager
    ''' reference from here.
    ''' </summary>
    Public vmContent As ServiceContent
    Public vmUserSession As UserSession
    ''' <summary>
    ''' Replaced on every login attempt that gets past Connect; isConnected checks session activity
    ''' through it and treats Nothing as having no session manager.
    ''' </summary>
    Public vmSessionMgr As VMware.Vim.SessionManager
    ''' <summary>
    ''' Set only by Login and isConnected, so it describes the last connect or session check, not
    ''' the outcome of later queries.
    ''' </summary>
    Public StatusMessage As String
    ''' <summary>
    ''' Server, credential and session key from the latest Login call; isConnected reuses the first
    ''' two to log in again and puts the third in its messages.
    ''' </summary>
    Private _vmCredential As DeviceCredential
    Private _SessionID As String
    Private _Server As String


    ''' <summary>
    ''' Raised for success and failure text alike, e.g. "Connected to ..." as well as exception
    ''' messages from LoginVMware and isConnected.
    ''' </summary>
    Public Event ErrorMessage(Message As String)

    ''' <summary>
    ''' Validates the input, then stores the server and credential before LoginVMware runs, so they
    ''' stay set even when the attempt fails. Returns True only when a UserSession comes back. An
    ''' empty server or a Nothing credential returns False without touching the stored state.
    ''' </summary>
    Public Function Login(Server As String, VMCredential As DeviceCredential) As Boolean

        Try

            If String.IsNullOrEmpty(Server) = False Then
                If IsNothing(VMCredential) = False Then
                    _vmCredential = VMCredential
                    _Server = Server
                    ' LoginVMware catches its own errors. It signals failure by returning Nothing,
                    ' after raising ErrorMessage with the cause.
                    vmUserSession = LoginVMware(Server, VMCredential.Username, VMCredential.Password)
                    If IsNothing(vmUserSession) = False Then
                        ' This key is what isConnected passes to SessionIsActive together with the
                        ' stored username.
                        _SessionID = vmUserSession.Key
                        StatusMessage = "Connected to " & _Server
                        RaiseEvent ErrorMessage(StatusMessage)
                        Return True
                    Else
                        StatusMessage = "Failed to connect to " & _Server
                        Return False
                    End If
                Else
                    StatusMessage = "No Credentials submitted, please submit Credentials"
                    Return False
                End If
            Else
                StatusMessage = "No Servername submitted, please submit an IP Address or Hostname"
                Return False
            End If

        Catch ex As Exception
            ' Unlike the other failure paths, this message appends the exception text to the
            ' server name.
            StatusMessage = "Failed to connect to " & _Server & " " & ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Connects or reconnects the shared client to the server over HTTPS port 443, then logs in
    ''' with the given user and password. The SessionManager wrapper is rebuilt on each call. Any
    ''' exception is reported through ErrorMessage and turned into Nothing.
    ''' </summary>
    Private Function LoginVMware(Server As String, Username As String, Password As String) As UserSession

        Try
            ' Only the first call creates the client; later calls, including re-logins from
            ' isConnected, reuse the same instance.
            If IsNothing(vmClient) Then
                vmClient = New VimClientImpl()
            End If

            vmContent = vmClient.Connect(Server, CommunicationProtocol.HTTPS, 443)
            ' Built from the service content of this connection, so after a re-login isConnected
            ' checks sessions through the new connection's session manager.
            vmSessionMgr = New VMware.Vim.SessionManager(vmClient, vmClient.ServiceContent.SessionManager)

            If IsNothing(vmSessionMgr) = False Then
                Return vmClient.Login(Username, Password)
            Else
                Return Nothing
            End If
        Catch ex As VimException
            ' VimException and other exceptions are handled the same way; the caller sees only the
            ' event text and a Nothing result.
            RaiseEvent ErrorMessage(ex.Message)
            Return Nothing
        Catch ex As Exception
            RaiseEvent ErrorMessage(ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks the stored session with SessionIsActive. When the server reports it inactive or
    ''' throws a VimException, it logs in once more with the stored server and credential. A
    ''' WebException is reported but not retried, so it returns False. Returns False with no event
    ''' when no client exists, which is the case until LoginVMware has run once.
    ''' </summary>
    Public Function isConnected() As Boolean
        Try
            If IsNothing(vmClient) = False Then
                If IsNothing(vmSessionMgr) = False Then
                    Try
                        ' _SessionID and _vmCredential come from the last Login call; Login
                        ' stores the credential before it tries to connect.
                        If vmSessionMgr.SessionIsActive(_SessionID, _vmCredential.Username) = True Then
                            StatusMessage = "SessionerManager Connected " & _SessionID
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return True
                        Else
                            ' A successful Login replaces vmSessionMgr and _SessionID, so the
                            ' message below shows the new key.
                            If Login(_Server, _vmCredential) = False Then
                                StatusMessage = "Reconnect Failed"
                                RaiseEvent ErrorMessage(StatusMessage)
                                Return False
                            Else
                                StatusMessage = "Reconnect Success " & _SessionID
                                RaiseEvent ErrorMessage(StatusMessage)
                                Return True
                            End If

                        End If
                    Catch ex As VimException
                        ' A VimException from SessionIsActive is handled like an inactive session:
                        ' one re-login attempt with the stored server and credential.
                        If Login(_Server, _vmCredential) = False Then
                            StatusMessage = "Reconnect Failed"
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return False
                        Else
                            StatusMessage = "Reconnect Success " & _SessionID
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return True
                        End If

                    Catch ex As WebException
                        ' The session key in this message is the stored one; this path makes no
                        ' new connection attempt.
                        StatusMessage = ex.Message & " " & _SessionID
                        RaiseEvent ErrorMessage(StatusMessage)
                        Return False
                    End Try

                Else
                    StatusMessage = "No SessionManager"
                    RaiseEvent ErrorMessage(StatusMessage)
                    Return False
                End If
            Else

                ' No event is raised here, so a class that never reached LoginVMware reports
                ' not-connected silently.
                Return False
            End If
        Catch ex As Exception
            ' Exceptions other than VimException and WebException from the inner block end up here
            ' and return False with their message.
            StatusMessage = ex.Message
            RaiseEvent ErrorMessage(StatusMessage)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists every datastore in the inventory as vmDatastore items with capacity, free space and
    ''' used space taken from each Summary. UsedStorage is Capacity minus FreeSpace: 500 GB capacity
    ''' with 120 GB free gives 380 GB used. Any exception, including one for a single datastore,
    ''' discards the whole list and returns Nothing.
    ''' </summary>
    Public Function getDataStores() As List(Of vmDatastore)
        Dim datastores As New List(Of VMware.Vim.EntityViewBase)
        Dim datastoreslist As New List(Of vmDatastore)
        Try
            ' Passing Nothing for the search root, filter and property list returns every
            ' datastore with all of its properties loaded.
            datastores = vmClient.FindEntityViews(GetType(VMware.Vim.Datastore), Nothing, Nothing, Nothing)

            If IsNothing(datastores) = False Then
                For Each dsEntityView As Datastore In datastores
                    ' Costs one extra server round trip per datastore.
                    dsEntityView.RefreshDatastore()
                    Dim newDS As New vmDatastore
                    newDS.Name = dsEntityView.Name
                    ' vmID is the datastore's managed object id, the kind of value
                    ' getDatastoreData takes as its filter.
                    newDS.vmID = dsEntityView.Summary.Datastore.Value
                    newDS.FreeStorage = dsEntityView.Summary.FreeSpace
                    newDS.TotalStorage = dsEntityView.Summary.Capacity
                    newDS.UsedStorage = newDS.TotalStorage - newDS.FreeStorage
                    datastoreslist.Add(newDS)
                Next
            End If

            Return datastoreslist

        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally runs after the Return value has been taken, so setting datastoreslist to
            ' Nothing here does not affect the list already handed to the caller.
            If IsNothing(datastores) = False Then
                datastores.Clear()
            End If
            datastores = Nothing
            datastoreslist = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one datastore by managed object id and returns its storage figures plus the lookup
    ''' time. The Stopwatch covers only the FindEntityViews call, so response is the query round
    ''' trip in milliseconds and excludes the refresh. Loss is 0 when the datastore is found and 100
    ''' when the query returns Nothing. An empty list falls through and returns Nothing, as does any
    ''' exception.
    ''' </summary>
    Public Function getDatastoreData(DataStore As String) As StorageData
        Dim Filter As New Specialized.NameValueCollection
        Try
            Dim watch As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
            ' The id is escaped and wrapped in ^...$ so it matches only the whole value:
            ' "datastore-12" does not also match "datastore-123".
            Filter.Add("Summary.Datastore", "^" & Text.RegularExpressions.Regex.Escape(DataStore) & "$")
            Dim datastores As List(Of VMware.Vim.EntityViewBase) = vmClient.FindEntityViews(GetType(VMware.Vim.Datastore), Nothing, Filter, Nothing)
            watch.Stop()
            If IsNothing(datastores) = False Then
                For Each dsEntityView As Datastore In datastores
                    dsEntityView.RefreshDatastore()
                    Dim newDS As New StorageData
                    newDS.freestorage = dsEntityView.Summary.FreeSpace
                    newDS.totalstorage = dsEntityView.Summary.Capacity
                    newDS.usedstorage = newDS.totalstorage - newDS.freestorage
                    newDS.Loss = 0
                    newDS.response = watch.ElapsedMilliseconds
                    ' Returns inside the loop, so only the first match is used.
                    Return newDS
                Next

            Else
                Dim newDS As New StorageData
                newDS.response = watch.ElapsedMilliseconds
                newDS.Loss = 100
                Return newDS
            End If

            Return Nothing

        Catch ex As Exception
            Return Nothing
        Finally
            ' Clearing the ByVal parameter has no effect on the caller.
            DataStore = Nothing
            Filter = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Resolves the VM by managed object id and passes its current Runtime.Host to PowerOnVM, so
    ''' the VM starts on the host it is registered to. Returns False when the VM is not found or the
    ''' call throws.
    ''' </summary>
    Public Function PowerOnGuest(vmId As String, Optional HostId As String = "") As Boolean
        Dim VM As VirtualMachine
        Try
            VM = getVMByMoRef(vmId)
            If IsNothing(VM) = False Then
                Return StartVM(VM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            VM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only means PowerOnVM returned without throwing.
    ''' </summary>
    Private Function StartVM(vm As VirtualMachine) As Boolean
        Try
            vm.PowerOnVM(vm.Runtime.Host)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hard power-off of the VM found by managed object id. The function has no declared return
    ''' type, so callers receive an Object holding the Boolean from PowerOffVM, or False.
    ''' </summary>
    Public Function PowerOffGuest(vmid As String)
        Dim VM As VirtualMachine
        Try
            VM = getVMByMoRef(vmid)
            If IsNothing(VM) = False Then
                Return PowerOffVM(VM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            VM = Nothing
        End Try
    End Function

    Private Function PowerOffVM(vm As VirtualMachine) As Boolean
        Try
            vm.PowerOffVM()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requests a guest operating system shutdown through ShutdownGuest, unlike the immediate
    ''' power-off in PowerOffGuest. It returns an Object holding True when the request call did not
    ''' throw.
    ''' </summary>
    Public Function ShutdownGuest(vmid As String)
        Dim VM As VirtualMachine
        Try
            VM = getVMByMoRef(vmid)
            If IsNothing(VM) = False Then
                Return ShutDownVM(VM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            VM = Nothing
        End Try
    End Function

    Private Function ShutDownVM(vm As VirtualMachine) As Boolean
        Try
            vm.ShutdownGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Puts the guest into standby. It uses the same lookup and failure rules as the other power
    ''' helpers but has a declared Boolean result.
    ''' </summary>
    Public Function StandbyGuest(vmId As String) As Boolean
        Try
            Dim VM As VirtualMachine = getVMByMoRef(vmId)
            If IsNothing(VM) = False Then
                Return StandbyVM(VM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Function StandbyVM(vm As VirtualMachine) As Boolean
        Try
            vm.StandbyGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reboots the guest by managed object id. Like PowerOffGuest, it has no declared return type
    ''' and yields an Object holding a Boolean.
    ''' </summary>
    Public Function RestartGuest(vmId As String)
        Try
            Dim VM As VirtualMachine = getVMByMoRef(vmId)
            If IsNothing(VM) = False Then
                Return RestartVM(VM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function RestartVM(vm As VirtualMachine) As Boolean
        Try
            vm.RebootGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the VM whose Summary.Vm matches the id exactly and returns the first view. An empty
    ''' result makes directvm(0) throw, which the Catch turns into Nothing, so callers need only a
    ''' Nothing check. The Finally clears the list after the element has been taken for the Return,
    ''' so the returned view survives.
    ''' </summary>
    Public Function getVMByMoRef(vmID As String) As VirtualMachine
        Dim directvm As New List(Of VMware.Vim.EntityViewBase)
        Dim Filter As New Specialized.NameValueCollection
        Try
            Filter.Add("Summary.Vm", "^" & Text.RegularExpressions.Regex.Escape(vmID) & "$")
            directvm = vmClient.FindEntityViews(GetType(VMware.Vim.VirtualMachine), Nothing, Filter, Nothing)
            If IsNothing(directvm) = False Then
                Return directvm(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(directvm) = False Then
                directvm.Clear()
                directvm = Nothing
            End If
            Filter = Nothing
        End Try
    End Function

    Public Function getIPAddressesFromVM(VM As VirtualMachine) As String
        Try

            If IsNothing(VM) = False Then
                Return String.Join(", ", returnGuestNicIPAddressFromVM(VM))
            End If

        Catch ex As Exception
            Debug.WriteLine("")
        End Try
    End Function

    ''' <summary>
    ''' Same exact-match lookup as getVMByMoRef, but keyed on the instance UUID from the VM's
    ''' configuration summary.
    ''' </summary>
    Public Function getVMByInstanceUUID(vmInstaunceUUID As String) As VirtualMachine
        Dim directvm As New List(Of VMware.Vim.EntityViewBase)
        Dim Filter As New Specialized.NameValueCollection
        Try
            Filter.Add("Summary.Config.InstanceUuid", "^" & Text.RegularExpressions.Regex.Escape(vmInstaunceUUID) & "$")
            directvm = vmClient.FindEntityViews(GetType(VMware.Vim.VirtualMachine), Nothing, Filter, Nothing)
            If IsNothing(directvm) = False Then
                Return directvm(0)
            Else

                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(directvm) = False Then
                directvm.Clear()
                directvm = Nothing
            End If
            Filter = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Builds a vmGuest for every VM, optionally restricted to one power state. Each entry holds
    ''' the ids, path, names, IPv4 addresses and a snapshot flag. An empty or Nothing VMState
    ''' removes the filter, so all VMs are returned. Any exception while reading one VM drops the
    ''' whole result and returns Nothing.
    ''' </summary>
    Public Function getAllVMs(VMState As String) As List(Of vmGuest)
        Dim allVMs As New List(Of VMware.Vim.EntityViewBase)
        Dim allVMslist As New List(Of vmGuest)
        Dim Filter As New Specialized.NameValueCollection
        Try
            If String.IsNullOrEmpty(VMState) = False Then
                ' Unlike the id lookups, the state value is passed without escaping or anchors,
                ' e.g. "poweredOn".
                Filter.Add("Runtime.PowerState", VMState)
            Else
                ' FindEntityViews then gets Nothing as the filter, the same form the unfiltered
                ' calls elsewhere in the class use.
                Filter = Nothing
            End If
            allVMs = vmClient.FindEntityViews(GetType(VMware.Vim.VirtualMachine), Nothing, Filter, Nothing)

            If IsNothing(allVMs) = False Then
                For Each vm As VirtualMachine In allVMs
                    Debug.WriteLine("Name : " & vm.Name & ", Moref : " & vm.Summary.Vm.Value & ", InstanceUuid : " & vm.Config.InstanceUuid & " ,VMPath " & vm.Summary.Config.VmPathName)
                    Dim newVM As New vmGuest
                    newVM.vmMoref = vm.Summary.Vm.Value
                    newVM.vmUUID = vm.Summary.Config.Uuid
                    newVM.vmInstanceUUID = vm.Summary.Config.InstanceUuid
                    newVM.vmPath = vm.Summary.Config.VmPathName
                    newVM.Name = vm.Name
                    ' Hostname and IPAddresses come from the guest information reported by VMware
                    ' Tools, so they can be empty for a VM whose tools are not running.
                    newVM.Hostname = vm.Guest.HostName
                    newVM.IPAddresses = returnGuestNicIPAddressFromVM(vm)

                    ' vmSnapshot keeps its default unless the VM has snapshot info;
                    ' getAllSnapshots uses this flag to choose which VMs to look up.
                    If IsNothing(vm.Snapshot) = False Then
                        Debug.WriteLine(" has snapshot")
                        newVM.vmSnapshot = True
                    End If
                    allVMslist.Add(newVM)
                Next
            End If

            Return allVMslist
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(allVMs) = False Then
                allVMs.Clear()
                allVMs = Nothing
            End If
            Filter = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Reads a host's physical memory size and current usage, then returns bytes and whole
    ''' percentages. Example: 64 GiB (68,719,476,736 bytes) with 16,384 MB in use gives
    ''' 17,179,869,184 bytes used, 25 percent used and 75 percent free. A missing host, zero
    ''' readings or an exception give Loss 100.
    ''' </summary>
    Public Function getHostMemPerf(UUID As String) As MemoryData

        Dim host As HostSystem
        Dim newperf As New MemoryData

        Try
            host = getHostByUUID(UUID)

            If IsNothing(host) = False Then
                ' MemorySize is in bytes and OverallMemoryUsage in megabytes, so usage is
                ' multiplied by 1024 twice before the two are compared.
                Dim commandMemoryCapacity As Long = host.Hardware.MemorySize
                Dim commandMemoryUsage As Long = host.Summary.QuickStats.OverallMemoryUsage * 1024

                ' Both readings must be positive; And evaluates both sides, which is harmless here
                ' since they are plain comparisons.
                If (commandMemoryCapacity > 0 And commandMemoryUsage > 0) Then
                    commandMemoryUsage = commandMemoryUsage * 1024
                    Dim commandMemoryFree As Long = commandMemoryCapacity - commandMemoryUsage

                    newperf.freememory = commandMemoryFree
                    newperf.totalmemory = commandMemoryCapacity
                    newperf.usedmemory = commandMemoryUsage
                    ' Assigning the Double quotient to an Integer rounds to the nearest whole
                    ' number, with halves going to the even number.
                    Dim keyvalue As Integer = commandMemoryUsage / commandMemoryCapacity * 100
                    Dim ErgebnisFree As Integer = commandMemoryFree / commandMemoryCapacity * 100
                    newperf.usedmemoryPercent = keyvalue
                    newperf.freememoryPercent = ErgebnisFree
                    ' LastCheck carries the used percentage, the same value as usedmemoryPercent.
                    newperf.LastCheck = keyvalue
                    newperf.Loss = 0
                Else
                    newperf.totalmemory = 0
                    newperf.freememory = 0
                    newperf.usedmemory = 0
                    newperf.usedmemoryPercent = 0
                    newperf.freememoryPercent = 0
                    newperf.Loss = 100
                    newperf.LastCheck = 0
                End If

                Return newperf
            Else
                newperf.Loss = 100
                Return newperf
            End If





        Catch ex As Exception
            newperf.Loss = 100
            Return newperf
        Finally
            host = Nothing
        End Try
    End Function

    Public Function returnGuestNicIPAddressFromVM(VM As VirtualMachine) As List(Of String)
        Dim IPAddresses As New List(Of String)
        Try
            If IsNothing(VM) = False Then
                If IsNothing(VM.Guest.Net) = False Then
                    For i As Integer = 0 To VM.Guest.Net.Count - 1
                        Dim nic As GuestNicInfo = VM.Guest.Net(i)
                        If IsNothing(nic) = False Then
                            If IsNothing(nic.IpAddress) = False Then
                                For d As Integer = 0 To nic.IpAddress.Count - 1
                                    If nic.IpAddress(d).Contains(".") Then
                                        IPAddresses.Add(nic.IpAddress(d))
                                    End If

                                Next
                            End If
                        End If
                    Next


                End If
            End If

            Return IPAddresses
        Catch ex As Exception
            Debug.WriteLine("Error in returnGuestNicIPAddressFromVM " & ex.Message)
            Return IPAddresses
        End Try
    End Function

    ''' <summary>
    ''' Estimates host CPU use as a percentage of total core capacity. Example: 8 cores at
    ''' 2,500,000,000 Hz with 5,000 MHz in use gives 5,000,000,000 / 20,000,000,000 * 100 = 25. Only
    ''' avgval and Loss are filled; a missing host or an exception gives Loss 100.
    ''' </summary>
    Public Function getHostCPUPerf(UUID As String) As CPUData


        Dim host As HostSystem
        Dim newcpuData As New CPUData
        Try
            host = getHostByUUID(UUID)
            If IsNothing(host) = False Then
                Dim NumberOfCores As Integer = host.Hardware.CpuInfo.NumCpuCores
                Dim NumberOfPackages As Integer = host.Hardware.CpuInfo.NumCpuPackages
                Dim cpuspeed As Long = host.Hardware.CpuInfo.Hz
                ' OverallCpuUsage is in MHz; the two factors of 1000 bring it to Hz, the per-core
                ' unit of CpuInfo.Hz.
                Dim cpuperfmetric As Long = host.Summary.QuickStats.OverallCpuUsage * 1000

                cpuperfmetric = cpuperfmetric * 1000
                Dim ErgebnisFree As Long = cpuspeed - cpuperfmetric

                ' NumberOfCores times cpuspeed is computed as a Long. The division yields a
                ' Double, which is rounded into the Integer.
                Dim usedcpuperc As Integer = cpuperfmetric / (NumberOfCores * cpuspeed) * 100
                Dim FreeCPU As Integer = (100 - usedcpuperc)
                newcpuData.avgval = usedcpuperc
                newcpuData.Loss = 0

                Return newcpuData
            Else
                newcpuData.Loss = 100
                Return newcpuData
            End If

        Catch ex As Exception
            newcpuData.Loss = 100
            Return newcpuData
        Finally
            host = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Diagnostic routine that prints performance information for the VM with managed object id
    ''' "vm-18" to the debug output and returns Nothing. It reads the server's current time, lists
    ''' the metrics available for that VM, and prints CPU, memory and network counter descriptions.
    ''' It then queries one sample of counter id 143 and prints it divided by 100. Any exception,
    ''' including a missing VM, ends it silently.
    ''' </summary>
    Public Function getPerf()

        Try

            Dim VM = getVMByMoRef("vm-18")
            ' The ServiceInstance view is built from the fixed reference whose type and value are
            ' both "ServiceInstance". Its CurrentTime gives the server time, so the query windows
            ' below do not depend on the local clock.
            Dim serviceInstanceMoRef As New ManagedObjectReference()
            serviceInstanceMoRef.Type = "ServiceInstance"
            serviceInstanceMoRef.Value = "ServiceInstance"
            Dim siEntityView As New ServiceInstance(vmClient, serviceInstanceMoRef)

            Dim CurrentTime As DateTime = (siEntityView.CurrentTime())
            Dim perfMgrMoRef As ManagedObjectReference = Me.vmClient.ServiceContent.PerfManager
            Dim perfMgrEntityView As New PerformanceManager(vmClient, perfMgrMoRef)

            Dim QueryPerfAvailable As List(Of PerfMetricId) = New List(Of PerfMetricId)
            ' Asks for the metrics available over the last 8 minutes of server time at the
            ' 300-second interval. The counter ids found here feed both the counter-info query and
            ' the final metric lookup.
            QueryPerfAvailable = perfMgrEntityView.QueryAvailablePerfMetric(VM.MoRef, CurrentTime.AddMinutes(-8), CurrentTime, 300).ToList

            For Each AvailableMetric As PerfMetricId In QueryPerfAvailable
                If AvailableMetric.CounterId = 143 Then
                    Debug.WriteLine("Instance : " & AvailableMetric.Instance.ToString)
                End If
            Next

            ' Collects the counter ids so QueryPerfCounter can return their names, groups, units
            ' and rollup types.
            Dim PerfCounters As List(Of Integer) = QueryPerfAvailable.Select(Function(o) o.CounterId).ToList


            Dim QueryPerfCounter As List(Of PerfCounterInfo) = New List(Of PerfCounterInfo)
            QueryPerfCounter = perfMgrEntityView.QueryPerfCounter(PerfCounters.ToArray).ToList

            Debug.WriteLine("CPU")
            For Each PerfCounter As PerfCounterInfo In QueryPerfCounter
                ' This first block prints only the cpu.usage counters with average rollup; the mem
                ' and net blocks print every counter in their group.
                If PerfCounter.GroupInfo.Key = "cpu" And PerfCounter.NameInfo.Key = "usage" And PerfCounter.RollupType = PerfSummaryType.average Then
                    Debug.WriteLine("Perf.: " & PerfCounter.Key & " " & PerfCounter.GroupInfo.Key & "." & PerfCounter.NameInfo.Key & "." & PerfCounter.UnitInfo.Key & " " & PerfCounter.RollupType.ToString)
                End If
            Next

            Debug.WriteLine("Mem")
            For Each PerfCounter As PerfCounterInfo In QueryPerfCounter
                If PerfCounter.GroupInfo.Key = "mem" Then
                    Debug.WriteLine("Perf.: " & PerfCounter.Key & " " & PerfCounter.GroupInfo.Key & "." & PerfCounter.NameInfo.Key & "." & PerfCounter.UnitInfo.Key & " " & PerfCounter.RollupType.ToString)
                End If
            Next

            Debug.WriteLine("Net")
            For Each PerfCounter As PerfCounterInfo In QueryPerfCounter
                If PerfCounter.GroupInfo.Key = "net" Then
                    Debug.WriteLine("Perf.: " & PerfCounter.Key & " " & PerfCounter.GroupInfo.Key & "." & PerfCounter.NameInfo.Key & "." & PerfCounter.UnitInfo.Key & " " & PerfCounter.RollupType.ToString)
                End If
            Next


            Dim CPUEntries As List(Of PerfCounterInfo) = QueryPerfCounter.Where(Function(p) p.GroupInfo.Label = "CPU").ToList
            For Each r In CPUEntries

            Next

            Dim orderedCPUEntries As Object = QueryPerfCounter.Where(Function(p) p.GroupInfo.Label = "CPU").Select(Function(p) New With {.Key = p.Key, .Label = p.NameInfo.Label, .Summary = p.UnitInfo.Summary, .Level = p.Level, .RollupType = p.RollupType, .StatsType = p.StatsType}).OrderBy(Function(o) o.Key).ToList

            Debug.WriteLine("")
            For Each CPUEntry In orderedCPUEntries
                Try

                Catch ex As Exception
                    Debug.WriteLine("")
                End Try

            Next

            ' Takes the first available metric with counter id 143, including its Instance value,
            ' from the list fetched above.
            Dim PerfMetricCPUUSage = returnMetricIDFromList(QueryPerfAvailable, 143)
            Dim spec As PerfQuerySpec() = New PerfQuerySpec() {New PerfQuerySpec()}
            spec(0).Entity = VM.MoRef
            spec(0).MetricId = New PerfMetricId() {PerfMetricCPUUSage}
            ' MaxSample 1 asks for only the newest sample within the last hour at a 20-second
            ' interval, in the normal format.
            spec(0).MaxSample = 1
            spec(0).StartTime = CurrentTime.AddHours(-1)
            spec(0).EndTime = CurrentTime
            spec(0).IntervalId = 20
            spec(0).Format = "normal"
            Dim perfResults As PerfEntityMetricBase() = perfMgrEntityView.QueryPerf(spec)
            For Each perfData As PerfEntityMetricBase In perfResults
            Next
            ' Reads the first series of the first entity result as integer values and prints the
            ' first value divided by 100.
            Dim perfMetric As PerfMetricIntSeries = CType(CType(perfResults(0), PerfEntityMetric).Value(0), PerfMetricIntSeries)
            Debug.WriteLine(perfMetric.Value(0) / 100)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns the first entry whose CounterId equals CounterID. It returns Nothing when there is
    ''' no match, and also when the list is Nothing, because the resulting exception is swallowed.
    ''' </summary>
    Public Function returnMetricIDFromList(PerfCounters As List(Of PerfMetricId), CounterID As Integer) As PerfMetricId
        Try
            For Each PerfCounter As PerfMetricId In PerfCounters
                If PerfCounter.CounterId = CounterID Then
                    Return PerfCounter
                End If
            Next


        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Exact-match lookup of a host by the managed object id in Summary.Host. An empty result
    ''' throws on index 0 and becomes Nothing.
    ''' </summary>
    Private Function getHostByMoRef(HostID As String) As HostSystem
        Dim directhost As New List(Of VMware.Vim.EntityViewBase)
        Dim filter As New Specialized.NameValueCollection
        Try
            filter.Add("Summary.Host", "^" & Text.RegularExpressions.Regex.Escape(HostID) & "$")
            directhost = vmClient.FindEntityViews(GetType(VMware.Vim.HostSystem), Nothing, filter, Nothing)

            If IsNothing(directhost) = False Then
                Return directhost(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(directhost) = False Then
                directhost.Clear()
            End If
            directhost = Nothing
            filter = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same pattern, keyed on the hardware UUID from the host summary; getHostMemPerf and
    ''' getHostCPUPerf find their host through it.
    ''' </summary>
    Private Function getHostByUUID(UUID As String) As HostSystem
        Dim directhost As New List(Of VMware.Vim.EntityViewBase)
        Dim filter As New Specialized.NameValueCollection
        Try
            filter.Add("Summary.Hardware.Uuid", "^" & Text.RegularExpressions.Regex.Escape(UUID) & "$")
            directhost = vmClient.FindEntityViews(GetType(VMware.Vim.HostSystem), Nothing, filter, Nothing)

            If IsNothing(directhost) = False Then
                Return directhost(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(directhost) = False Then
                directhost.Clear()
            End If
            directhost = Nothing
            filter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first HostSystem view from the unfiltered query, or Nothing when there is none.
    ''' </summary>
    Private Function getHostDirect(HostID As String) As HostSystem
        Dim directhost As New List(Of VMware.Vim.EntityViewBase)
        Dim filter As New Specialized.NameValueCollection
        Try

            directhost = vmClient.FindEntityViews(GetType(VMware.Vim.HostSystem), Nothing, Nothing, Nothing)

            If IsNothing(directhost) = False Then
                Return directhost(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(directhost) = False Then
                directhost.Clear()
            End If
            directhost = Nothing
            filter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every host as a vmHost with its managed object id, hardware UUID and name; Name and
    ''' Hostname both get the inventory name. Returns Nothing on any exception.
    ''' </summary>
    Public Function getAllHosts() As List(Of vmHost)
        Dim allHosts As New List(Of VMware.Vim.EntityViewBase)
        Dim AllHostslist As New List(Of vmHost)
        Try
            allHosts = vmClient.FindEntityViews(GetType(VMware.Vim.HostSystem), Nothing, Nothing, Nothing)

            If IsNothing(allHosts) = False Then
                For Each host As HostSystem In allHosts
                    Debug.WriteLine("Name " & host.Name & " " & host.Summary.Hardware.Uuid)

                    Dim newHost As New vmHost
                    ' vmMoref is the key getPhysicalNicsFromHostByMoRef takes, and vmUUID the key
                    ' the host performance readers take.
                    newHost.vmMoref = host.Summary.Host.Value
                    newHost.vmUUID = host.Summary.Hardware.Uuid
                    newHost.Name = host.Name
                    newHost.Hostname = host.Name
                    AllHostslist.Add(newHost)
                Next
            End If

            Return AllHostslist
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(allHosts) = False Then
                allHosts.Clear()
            End If
            allHosts = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Describes a host's physical NICs as interface status rows shaped like an SNMP interface
    ''' table. The host is found by managed object id, and a missing host gives an empty list. An
    ''' exception returns the rows built before it.
    ''' </summary>
    Public Function getPhysicalNicsFromHostByMoRef(HostID As String) As List(Of SNMP_Interface_status)
        Dim ifcpTableList As New List(Of SNMP_Interface_status)
        Dim host As HostSystem
        Try

            host = getHostByMoRef(HostID)

            If IsNothing(host) = False Then

                ' A HostNetworkSystem view is built from the host's configuration manager and
                ' queried once per NIC for its network hint.
                Dim hostConfigManager As HostConfigManager = host.ConfigManager
                Dim hostNetworkSystemMoRef As ManagedObjectReference = hostConfigManager.NetworkSystem
                Dim hostNetworkSystemEntityView As New HostNetworkSystem(vmClient, hostNetworkSystemMoRef)


                ' Pnic lists the host's physical adapters; a host without any leaves the list
                ' empty.
                If IsNothing(host.Config.Network.Pnic) = False Then
                    For Each pNic As PhysicalNic In host.Config.Network.Pnic
                        Dim pNicHintArray(0) As String
                        pNicHintArray(0) = pNic.Device.ToString
                        Dim queryPNicHintResult As PhysicalNicHintInfo() = hostNetworkSystemEntityView.QueryNetworkHint(pNicHintArray)

                        Dim newIFCP As New SNMP_Interface_status

                        newIFCP.IfDescr = pNic.Device
                        newIFCP.NodeIfName = pNic.Device
                        ' SpeedMb times 1000, e.g. a 10000 Mb link gives 10,000,000; a NIC whose
                        ' link is down has no LinkSpeed, so it gets speed 0 and is Down.
                        newIFCP.IfSpeed = If(IsNothing(pNic.LinkSpeed), 0, pNic.LinkSpeed.SpeedMb * 1000)
                        ' Admin status is always set Up.
                        newIFCP.IfOperStatus = If(IsNothing(pNic.LinkSpeed), InterfaceOperationalStatus.Down, InterfaceOperationalStatus.Up)
                        newIFCP.IfAdminStatus = InterfaceAdminStatus.Up
                        newIFCP.IfType = InterfaceTypeList.ethernetCsmacd
                        ' The MAC text is used as the host reports it, without reformatting.
                        newIFCP.IfPhysAddress = pNic.Mac.ToString
                        ifcpTableList.Add(newIFCP)
                    Next
                End If


            End If


            Return ifcpTableList
        Catch ex As Exception
            Debug.WriteLine("Error in getPhysicalNicsFromHost " & ex.Message)
            Return ifcpTableList
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the formatted messages of the newest page of server events. The empty
    ''' EventFilterSpec places no restriction on which events are collected. Each call creates its
    ''' own collector and removes it right after reading the page, before the messages are built.
    ''' Returns Nothing on any exception.
    ''' </summary>
    Public Function getLatestEvents() As List(Of String)
        Try
            ' Create the EventFilterSpec to
            ' filter out unwanted events
            Dim eventFilter As VMware.Vim.EventFilterSpec = New EventFilterSpec()

            ' Create an EventHistoryCollector
            ' to get the latest page of events.
            Dim eventManagerMoRef As VMware.Vim.ManagedObjectReference = Me.vmContent.EventManager
            Dim eventManagerEntityView As VMware.Vim.EventManager = New EventManager(vmClient, eventManagerMoRef)
            ' The collector is created on the server for this filter and is removed again once the
            ' page has been read.
            Dim eventCollectorMoRef As VMware.Vim.ManagedObjectReference = eventManagerEntityView.CreateCollectorForEvents(eventFilter)


            Dim eventCollectorEntityView As VMware.Vim.EventHistoryCollector = New EventHistoryCollector(vmClient, eventCollectorMoRef)
            ' Must run before LatestPage is read, because the page size decides how many events
            ' the latest page returns, here up to 1000.
            eventCollectorEntityView.SetCollectorPageSize(1000)
            ' Read in the latest page of events.
            Dim events As VMware.Vim.Event() = eventCollectorEntityView.LatestPage
            ' The page is already held in the local array, so the collector is no longer needed.
            eventCollectorEntityView.DestroyCollector()

            Dim messages As New List(Of String)
            For Each e As VMware.Vim.Event In events
                messages.Add(e.FullFormattedMessage)
            Next
            Return messages

        Catch ex As Exception
            Debug.WriteLine("")
        End Try


    End Function

    ''' <summary>
    ''' Fetches all VMs through getAllVMs with no state filter, then looks up the current snapshot
    ''' of each VM flagged as having snapshots. It returns the vmGuest list from getAllVMs. If
    ''' getAllVMs returns Nothing, the loop throws and the result is Nothing.
    ''' </summary>
    Public Function getAllSnapshots() As List(Of vmGuest)
        Dim allsnapshots As New List(Of VMware.Vim.EntityViewBase)
        Dim allVMlist As New List(Of vmGuest)
        Try
            allVMlist = getAllVMs("")


            For Each VM As vmGuest In allVMlist
                If VM.vmSnapshot = True Then
                    ' Each call makes another server lookup of the VM by managed object id.
                    getCurrentSnapShot(VM.vmMoref.ToString)
                End If
            Next

            Return allVMlist

        Catch ex As Exception
            Return Nothing
        Finally
            allVMlist = Nothing
            allsnapshots.Clear()
            allsnapshots = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the snapshot tree node that is the VM's current snapshot by comparing snapshot managed
    ''' object ids. Example: root A has children B and C, and B has child D; for current D, the
    ''' levels [A], [B, C] and [D] are checked and D's node is returned. Returns Nothing when the VM
    ''' or its snapshot info is missing, no node matches, or an exception occurs.
    ''' </summary>
    Public Function getCurrentSnapShot(vmID As String)
        Try
            Dim VM As VirtualMachine = getVMByMoRef(vmID)

            If IsNothing(VM) = False Then
                If IsNothing(VM.Snapshot) = False Then
                    Dim snapInfo As VirtualMachineSnapshotInfo = VM.Snapshot

                    Dim children As VirtualMachineSnapshotTree() = snapInfo.RootSnapshotList

                    ' Searched one level at a time; each entry's ChildSnapshotList holds the level below it.
                    Do While children.Length > 0
                        Dim current As VirtualMachineSnapshotTree = children.FirstOrDefault(Function(c) c.Snapshot.Value = snapInfo.CurrentSnapshot.Value)
                        If IsNothing(current) = False Then
                            Return current
                        End If
                        ' Moves to the next level by flattening the children of every node at this
                        ' level. Nodes without a child list are skipped, so SelectMany never gets
                        ' Nothing, and the loop ends when a level is empty.
                        children = children.Where(Function(c) IsNothing(c.ChildSnapshotList) = False).SelectMany(Function(c) c.ChildSnapshotList).ToArray
                    Loop
                End If
            End If


        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Lists every datacenter with its name and the ToString text of its own reference, its host
    ''' folder and its VM folder. Returns Nothing on any exception.
    ''' </summary>
    Public Function getAllDatacenters() As List(Of vmDatacenter)

        Dim Datacenters As New List(Of VMware.Vim.EntityViewBase)
        Dim alldatacenterList As New List(Of vmDatacenter)
        Try
            Datacenters = vmClient.FindEntityViews(GetType(VMware.Vim.Datacenter), Nothing, Nothing, Nothing)
            If IsNothing(Datacenters) = False Then
                For Each Datacenter As Datacenter In Datacenters
                    Debug.WriteLine("Name " & Datacenter.Name & " " & Datacenter.MoRef.Value.ToString)

                    Dim newdatacenter As New vmDatacenter
                    ' vmMoref takes the whole reference's ToString text, while the debug line
                    ' above prints only MoRef.Value.
                    newdatacenter.vmMoref = Datacenter.MoRef.ToString
                    newdatacenter.Name = Datacenter.Name
                    newdatacenter.HostFolder = Datacenter.HostFolder.ToString
                    newdatacenter.VMFolder = Datacenter.VmFolder.ToString
                    alldatacenterList.Add(newdatacenter)
                Next

            End If

            Return alldatacenterList
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(Datacenters) = False Then
                Datacenters.Clear()
            End If
            Datacenters = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists every cluster with its totals and effective capacity. EffectiveMemory is multiplied by
    ''' 1024 twice to turn megabytes into bytes, so 65,536 becomes 68,719,476,736; the other figures
    ''' are copied as the summary gives them. On an exception the function ends without a Return and
    ''' yields Nothing.
    ''' </summary>
    Public Function getAllClusterComputeRessources() As List(Of vmCluster)
        Dim ClusterComputes As New List(Of VMware.Vim.EntityViewBase)
        Dim allClusterComputeList As New List(Of vmCluster)
        Try
            ClusterComputes = vmClient.FindEntityViews(GetType(VMware.Vim.ClusterComputeResource), Nothing, Nothing, Nothing)

            If IsNothing(ClusterComputes) = False Then
                For Each ClusterCompute As ClusterComputeResource In ClusterComputes
                    Debug.WriteLine("Name " & ClusterCompute.Name & " " & ClusterCompute.MoRef.Value.ToString)

                    Dim newClusterCompute As New vmCluster

                    newClusterCompute.vmMoRef = ClusterCompute.MoRef.ToString
                    newClusterCompute.Name = ClusterCompute.Name
                    newClusterCompute.TotalCPU = ClusterCompute.Summary.TotalCpu
                    newClusterCompute.TotalMemory = ClusterCompute.Summary.TotalMemory
                    newClusterCompute.EffectiveCPU = ClusterCompute.Summary.EffectiveCpu
                    newClusterCompute.EffectiveMemory = ClusterCompute.Summary.EffectiveMemory * 1024 * 1024
                    newClusterCompute.EffectiveHosts = ClusterCompute.Summary.NumEffectiveHosts

                    allClusterComputeList.Add(newClusterCompute)
                Next
            End If

            Return allClusterComputeList
        Catch ex As Exception
            Debug.WriteLine("")
        Finally
            If IsNothing(ClusterComputes) = False Then
                ClusterComputes.Clear()
            End If
            ClusterComputes = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw Folder views from an unfiltered query as an Object, without mapping them to
    ''' program types; Nothing on an exception.
    ''' </summary>
    Public Function getAllFolders()
        Dim vmFolder As VMware.Vim.Folder

        Dim Filter As New Specialized.NameValueCollection
        Dim Folders As New List(Of VMware.Vim.EntityViewBase)
        Try
            Folders = vmClient.FindEntityViews(GetType(VMware.Vim.Folder), Nothing, Nothing, Nothing)

            Return Folders
        Catch ex As Exception
            Debug.WriteLine("")

        End Try
    End Function

    ''' <summary>
    ''' Returns the Folder views whose MoRef.Value matches FolderID exactly, as an Object; the list
    ''' can be empty.
    ''' </summary>
    Public Function getFolderByFolderID(FolderID As String)
        Dim Folders As New List(Of VMware.Vim.EntityViewBase)
        Dim Filter As New Specialized.NameValueCollection
        Try
            Filter.Add("MoRef.Value", "^" & Text.RegularExpressions.Regex.Escape(FolderID) & "$")
            Folders = vmClient.FindEntityViews(GetType(VMware.Vim.Folder), Nothing, Filter, Nothing)
            Return Folders

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Finds datacenters whose name matches exactly and returns the first as a vmDatacenter. Every
    ''' match is converted before index 0 is taken. No match makes the index throw, and the function
    ''' returns Nothing.
    ''' </summary>
    Public Function getDatacenterByName(Name As String) As vmDatacenter
        Dim Datacenters As New List(Of VMware.Vim.EntityViewBase)
        Dim allDatacenterList As New List(Of vmDatacenter)
        Dim Filter As New Specialized.NameValueCollection
        Try
            Filter.Add("name", "^" & Text.RegularExpressions.Regex.Escape(Name) & "$")
            Datacenters = vmClient.FindEntityViews(GetType(VMware.Vim.Datacenter), Nothing, Filter, Nothing)
            If IsNothing(Datacenters) = False Then
                For Each Datacenter As Datacenter In Datacenters
                    Debug.WriteLine("Name " & Datacenter.Name & " " & Datacenter.MoRef.Value.ToString)

                    Dim newdatacenter As New vmDatacenter
                    newdatacenter.vmMoref = Datacenter.MoRef.ToString
                    newdatacenter.Name = Datacenter.Name
                    newdatacenter.HostFolder = Datacenter.HostFolder.ToString
                    newdatacenter.VMFolder = Datacenter.VmFolder.ToString
                    allDatacenterList.Add(newdatacenter)
                Next

            End If

            Return allDatacenterList(0)
        Catch ex As Exception
            Return Nothing
        Finally
            If IsNothing(Datacenters) = False Then
                Datacenters.Clear()
            End If
            Datacenters = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Object-typed wrapper around getAllClusterComputeRessources, returning its list or Nothing.
    ''' </summary>
    Public Function getClusters()
        Try
            Return getAllClusterComputeRessources()

        Catch ex As Exception

        End Try
    End Function
End Class
