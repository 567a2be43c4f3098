' Logs in to a management server and prints its hosts, VMs and datastores.
' Usage: dotnet run --project example -- SERVER USER PASSWORD
Imports FGGeneral
Imports nsvmware

''' <summary>
''' Logs in with the server name, user and password from the command line, printing the agent's
''' status message and returning 1 if that fails. Otherwise it prints each host's memory and CPU use
''' looked up by the host's UUID, then the VMs of each of three power states with their addresses,
''' then each datastore's free and total bytes, and returns 0.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim agent As New VMwareAgent
        If Not agent.Login(args(0), New DeviceCredential With {.Username = args(1), .Password = args(2)}) Then
            Console.WriteLine(agent.StatusMessage)
            Return 1
        End If
        For Each host As vmHost In agent.getAllHosts()
            Console.WriteLine("Host " & host.Name & ": memory " & agent.getHostMemPerf(host.vmUUID).usedmemoryPercent & "% used, CPU " & agent.getHostCPUPerf(host.vmUUID).avgval & "% used")
        Next
        For Each state As String In {"poweredOn", "poweredOff", "suspended"}
            For Each vm As vmGuest In agent.getAllVMs(state)
                Console.WriteLine("VM " & vm.Name & ": " & state & " " & String.Join(", ", vm.IPAddresses))
            Next
        Next
        For Each store As vmDatastore In agent.getDataStores()
            Console.WriteLine("Datastore " & store.Name & ": " & store.FreeStorage & " of " & store.TotalStorage & " bytes free")
        Next
        Return 0
    End Function
End Module
