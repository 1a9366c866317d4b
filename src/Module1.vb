' Connects to a remote server through .NET Remoting over TCP, then runs one chosen inventory or
' maintenance action against the Windows devices that server manages, and exits. Main connects
' with ConnectToServerWithChannel, which sets ActiveManager. Every report reads devices and data
' through ActiveManager, so a failed connection leaves the reports with nothing to call. Most menu
' actions filter getDeviceSettingsByDeviceType(Windows) to active devices, print the host name or
' else the IP address, then read live WMI or PowerShell results or stored asset data. The Asset_
' functions turn WMI rows into asset objects, and RunServerList joins one HTML fragment per device
' into a single page.
Imports FGGeneral
Imports System.Linq
Imports System.Threading.Tasks
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp


Module Module1
    Public LocalDeviceSettingsCollection As New DeviceSettingsCollection
    Public ConfPAth As String = ""
    ''' <summary>
    ''' Holds the first command-line argument, the host that Main passes to
    ''' ConnectToServerWithChannel.
    ''' </summary>
    Public Server As String = ""
    Public SyslogServerManager As FGGeneral.ISyslogServerManager
    ''' <summary>
    ''' Kept at module level so that the failure path in ConnectToServerWithChannel can unregister
    ''' the same channel instance it registered.
    ''' </summary>
    Private channel As TcpChannel
    ''' <summary>
    ''' Remote proxy to the server's manager object. It stays Nothing until
    ''' ConnectToServerWithChannel assigns it. Every report reads through it, and
    ''' getWindowsLocalTime calls it from up to eight threads at once.
    ''' </summary>
    Public ActiveManager As ISyslogServerManager

    ''' <summary>
    ''' Runs a single menu choice per start. There is no loop, so the program ends after one report
    ''' or after any input that matches no case.
    ''' </summary>
    Sub Main()


        Try

            ' With no arguments the usage text is printed and no connection is attempted.
            If My.Application.CommandLineArgs.Count <= 0 Then
                Console.WriteLine("Evtelin Credential Reporter 1.0")
                Console.WriteLine("Used to create a report of the assigned credentials on all the devices managed by Evtelin Security Server.")
                Console.WriteLine("nsmoncred <server>")
                Exit Sub
            End If

            Server = My.Application.CommandLineArgs(0)
            Console.WriteLine("Connecting to server " & Server)
            ' The empty user name and password and the two port numbers go straight to
            ' ConnectToServerWithChannel. Only the first port number is placed in the URI it
            ' builds.
            ConnectToServerWithChannel(Server, "", "", 3897, 3898)

            Console.WriteLine("1 : Tjek Monitor Credetinals")
            Console.WriteLine("2 : Tjek Localtime (Windows)")
            Console.WriteLine("3 : Tjek Computer System (Windows)")
            Console.WriteLine("4 : Tjek Logical Disk (Windows)")
            Console.WriteLine("5 : Tjek Processor (Windows)")
            Console.WriteLine("6 : Tjek Server Features (Windows)")
            Console.WriteLine("7 : Tjek Windows Scheduled Tasks (Windows)")
            Console.WriteLine("8 : Tjek Windows Scheduled Tasks MissedRuns (Windows)")
            Console.WriteLine("9 : Tjek Windows Scheduled Tasks Root Path (Windows")
            Console.WriteLine("10 : Windows Assets")
            Console.WriteLine("11 : Get Physical Disk")
            Console.WriteLine("12 : Server List")
            Console.WriteLine("13 : Tjek Feature Roles (Windows)")
            Console.WriteLine("14 : Tjek IPv4 Routes (Windows)")
            Console.WriteLine("15 : Add Tag")

            ' The choice must match a case string exactly. For example, "1 " with a trailing space
            ' or " 1" selects nothing, and Main simply returns.
            Dim Menu As String = Console.ReadLine

            ' There is no Case Else, so unknown input prints nothing and ends the program.
            Select Case Menu
                Case "1"
                    getMonitorCredentials()
                Case "2"
                    getWindowsLocalTime()
                Case "3"
                    getWindowsComputerSystem()
                Case "4"
                    getWindowsLogicalDisk()
                Case "5"
                    getWindowsProcessors()
                Case "6"
                    getWindowsServerFeatures()
                Case "7"
                    GetScheduledTasks()
                Case "8"
                    GetScheduledTasksMissedRuns()
                Case "9"
                    GetScheduledTasksRoot()
                Case "10"
                    ' Unlike the other options, this call has no Try of its own here. A failure,
                    ' including a Nothing ActiveManager after a failed connect, lands in Main's
                    ' Catch and prints "Error in Main".
                    ActiveManager.get_Windows_Assets()
                Case "11"
                    getWindowsPhysicalDisk()
                Case "12"
                    RunServerList()
                Case "13"
                    getWindowsFeatureRoles()
                Case "14"
                    getWindowsRoutesFromServers()
                Case "15"
                    Console.WriteLine("")
                    Console.Write("Adding Tag : ")
                    Dim TagName As String = Console.ReadLine
                    ' An empty or Nothing tag name skips the server call entirely and prints
                    ' nothing.
                    If Not String.IsNullOrEmpty(TagName) Then
                        ' The tag is added with an empty string as the second argument. The
                        ' server's reply text is printed whether Status is True or False.
                        Dim rt As ActionResult = ActiveManager.Add_Tag(TagName, "")
                        If Not IsNothing(rt) Then
                            If rt.Status = True Then
                                Console.WriteLine(rt.StatusText)
                            Else
                                Console.WriteLine(rt.StatusText)
                            End If
                        Else
                            Console.WriteLine("No Tag Name submitted")
                        End If
                    End If


            End Select

        Catch ex As Exception
            ' Only exceptions raised directly in Main reach here. The report methods catch their
            ' own errors.
            Console.WriteLine("Error in Main " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one HTML page listing every active Windows device, with header and footer from
    ''' BootstrapReport. Any failure is written to the console.
    ''' </summary>
    Sub RunServerList()
        Try
            Dim outPut As String = BootstrapReport.CreateBootstrapReportHeader
            ' Devices of other types, and Windows devices not marked Active, are left out of the
            ' page.
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    ' When CreateServerListBootstrapHTML returns Nothing (missing inventory or an
                    ' exception), VB's & treats it as an empty string. That device then adds only
                    ' the "<br><br>" separator.
                    outPut &= CreateServerListBootstrapHTML(Dev)
                    outPut &= "<br><br>"
                End If
            Next
            outPut &= BootstrapReport.CreateBootstrapReportFooter
            ' The StreamWriter constructor overwrites any existing file; if the folder is missing,
            ' no file is written and the error is shown.
            Dim sw As New System.IO.StreamWriter("c:\temp\serverliste.html")
            sw.Write(outPut)
            sw.Close()
        Catch ex As Exception
            Console.WriteLine("Error in RunServerList " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a text summary of one device from the asset data already stored on the server, using
    ''' the same checks as CreateServerListBootstrapHTML but writing to the console. No menu option
    ''' calls it in this module.
    ''' </summary>
    Sub CreateServerListConsole(ByVal Dev As DeviceSettings)
        Try
            ' Fetched before the existence check below, so it may be Nothing for physical
            ' machines. The later output guards against that.
            Dim virtualInfo As vmInfrastructureDevice = ActiveManager.vm_getInfrastructureDeviceByDeviceID(Dev.DeviceID)
            Dim Computer As Asset_HW_ComputerSystem = ActiveManager.get_Asset_HW_Computersystem(Dev.DeviceID)
            Dim PhysicalDisk As List(Of Asset_HW_PhysicalDisk) = ActiveManager.get_Asset_HW_PhysicalDiskAsList(Dev.DeviceID)
            Dim Disk As List(Of Asset_HW_LogicalDisk) = ActiveManager.get_Asset_HW_LogicalDisk(Dev.DeviceID)
            Dim cpu As List(Of Asset_HW_Processor) = ActiveManager.get_Asset_HW_ProcessorsAsList(Dev.DeviceID)
            Dim asf As List(Of Asset_SW_FeatureRole) = ActiveManager.get_Asset_SW_FeatureRolesAsList(Dev.DeviceID)
            Dim ipv4 As List(Of Asset_NET_RouteIPv4) = ActiveManager.get_Asset_NET_IPv4RouteList(Dev.DeviceID)

            ' A device counts as virtual only when the result is non-null, Status is True and
            ' StatusText equals "TRUE" exactly, with that case.
            Dim rt As VMActionResult = ActiveManager.vm_checkIfExistInfrastructureDeviceByDeviceID(Dev.DeviceID)
            If Not IsNothing(rt) AndAlso rt.Status = True Then
                If rt.StatusText = "TRUE" Then
                    Dim vm As vmInfrastructureDevice = ActiveManager.vm_getInfrastructureDeviceByDeviceID(Dev.DeviceID)

                    If Not IsNothing(vm) Then
                        ActiveManager.get_Asset_HW_VirtualDeviceNicsAsList(vm.vmInfrastructureID, vm.vmInstanceUUID)
                    End If
                End If
            End If

            ' Missing virtual data only prints a notice. Output for the device continues.
            If IsNothing(virtualInfo) Then
                Console.WriteLine("No Virtual Information Found")
            End If

            ' The computer system, physical disk and logical disk checks each stop this device's
            ' output. Computer is dereferenced unguarded below, so it must not be Nothing.
            If IsNothing(Computer) Then
                Console.WriteLine("No Inventory data for Computersystem")
                Exit Sub
            End If

            If IsNothing(PhysicalDisk) Then
                Console.WriteLine("No Physical Disk Information found")
                Exit Sub
            End If

            If IsNothing(Disk) Then
                Console.WriteLine("No Logical Disk Information found")
                Exit Sub
            End If

            ' An empty CPU list also stops output, because cpu(0) is read further down.
            If IsNothing(cpu) OrElse cpu.Count = 0 Then
                Console.WriteLine("No CPU Information found")
                Exit Sub
            End If

            ' Missing feature roles only prints a notice. The features section below then prints
            ' just its heading.
            If IsNothing(asf) Then
                Console.WriteLine("No Feature Role Information found")
            End If

            If Not String.IsNullOrEmpty(Dev.HostName) Then
                Console.WriteLine("Server Navn " & Dev.HostName)
            Else
                Console.WriteLine("Server Navn " & Dev.IPAddress)
            End If


            Console.WriteLine("Domain Role " & Computer.DomainRole)

            ' The existence check is repeated here. When the result is Nothing or Status is False,
            ' no Virtual/Fysisk line is printed at all.
            Dim rt1 As VMActionResult = ActiveManager.vm_checkIfExistInfrastructureDeviceByDeviceID(Dev.DeviceID)
            If Not IsNothing(rt1) AndAlso rt1.Status Then
                If rt1.StatusText = "TRUE" Then
                    Console.WriteLine("Virtual/Fysisk : Virtuel")
                    Console.WriteLine("VMware VMX " & If(IsNothing(virtualInfo), "", virtualInfo.vmPath))

                Else
                    Console.WriteLine("Virtual/Fysisk : Fysisk")
                End If
            End If

            Console.WriteLine("CPU " & cpu.Count)
            ' Only the first processor's core count is shown.
            Console.WriteLine("CPU Cores " & cpu(0).Cores.ToString)
            ' The "##" format rounds to a whole number and prints nothing for zero. For example,
            ' 15.6 becomes "16 GB", while a value of 0.3 prints as " GB".
            Console.WriteLine("RAM " & Format(CalcBytesToGBytes(Computer.PhysicalMemory), "##") & " GB")
            ' Disks are printed in name order. The logical disks below keep the order the server
            ' returned.
            PhysicalDisk = (From l In PhysicalDisk Order By l.Name).ToList
            For Each pd As Asset_HW_PhysicalDisk In PhysicalDisk
                Console.WriteLine("Disk " & pd.Name & " " & Format(CalcBytesToGBytes(pd.Size), "##") & " GB")
            Next
            Console.WriteLine("Windows Server Version " & Dev.SoftwareVersion)
            For Each lv As Asset_HW_LogicalDisk In Disk
                ' Only logical disks whose MediaType is 12 are listed. Any other media type is
                ' skipped.
                If lv.MediaType = 12 Then
                    Console.WriteLine("Partition" & lv.Name & " " & Format(CalcBytesToGBytes(lv.Totalsize), "##") & " GB")
                End If
            Next

            Console.WriteLine("Windows Features")
            If Not IsNothing(asf) Then
                ' Only entries with ParentRoleID 0 are kept, sorted by RoleName. Nested features
                ' are therefore not shown.
                asf = (From f In asf Where f.ParentRoleID = 0 Order By f.RoleName).ToList
                For Each p As Asset_SW_FeatureRole In asf
                    Console.WriteLine("Feature : " & p.RoleName)
                Next
            End If

            Console.WriteLine("IP Address " & Dev.IPAddress)
            Console.WriteLine("Domain " & Computer.Domain)

            Console.WriteLine("")
            Console.WriteLine("")

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Builds one HTML table for a device from stored asset data. It returns the table markup, or
    ''' Nothing when a required inventory part is missing or an exception is swallowed, because the
    ''' function then falls through without a Return.
    ''' </summary>
    Function CreateServerListBootstrapHTML(ByVal Dev As DeviceSettings) As String
        Try
            Dim sb As New System.Text.StringBuilder
            Dim virtualInfo As vmInfrastructureDevice = ActiveManager.vm_getInfrastructureDeviceByDeviceID(Dev.DeviceID)
            Dim Computer As Asset_HW_ComputerSystem = ActiveManager.get_Asset_HW_Computersystem(Dev.DeviceID)
            Dim PhysicalDisk As List(Of Asset_HW_PhysicalDisk) = ActiveManager.get_Asset_HW_PhysicalDiskAsList(Dev.DeviceID)
            Dim Disk As List(Of Asset_HW_LogicalDisk) = ActiveManager.get_Asset_HW_LogicalDisk(Dev.DeviceID)
            Dim cpu As List(Of Asset_HW_Processor) = ActiveManager.get_Asset_HW_ProcessorsAsList(Dev.DeviceID)
            Dim asf As List(Of Asset_SW_FeatureRole) = ActiveManager.get_Asset_SW_FeatureRolesAsList(Dev.DeviceID)
            Dim ipv4 As List(Of Asset_NET_RouteIPv4) = ActiveManager.get_Asset_NET_IPv4RouteList(Dev.DeviceID)
            ' Left as Nothing unless the device is confirmed virtual and its infrastructure record
            ' is found. In that case the Virtual Nics row is omitted.
            Dim VirtualNICs As List(Of vmGuestNic)
            Dim rt As VMActionResult = ActiveManager.vm_checkIfExistInfrastructureDeviceByDeviceID(Dev.DeviceID)
            ' Same rule as the row below: the result must be non-null with Status True and
            ' StatusText "TRUE".
            If Not IsNothing(rt) AndAlso rt.Status = True Then
                If rt.StatusText = "TRUE" Then
                    Dim vm As vmInfrastructureDevice = ActiveManager.vm_getInfrastructureDeviceByDeviceID(Dev.DeviceID)

                    If Not IsNothing(vm) Then
                        VirtualNICs = ActiveManager.get_Asset_HW_VirtualDeviceNicsAsList(vm.vmInfrastructureID, vm.vmInstanceUUID)
                    End If
                End If
            End If


            If IsNothing(virtualInfo) Then
                Console.WriteLine("No Virtual Information Found")
            End If

            ' Each Exit Function here makes the function return Nothing. RunServerList then adds
            ' no table for this device.
            If IsNothing(Computer) Then
                Console.WriteLine("No Inventory data for Computersystem")
                Exit Function
            End If

            If IsNothing(PhysicalDisk) Then
                Console.WriteLine("No Physical Disk Information found")
                Exit Function
            End If

            If IsNothing(Disk) Then
                Console.WriteLine("No Logical Disk Information found")
                Exit Function
            End If

            If IsNothing(cpu) OrElse cpu.Count = 0 Then
                Console.WriteLine("No CPU Information found")
                Exit Function
            End If

            If IsNothing(asf) Then
                Console.WriteLine("No Feature Role Information found")
            End If
            ' The class list styles the table with Bootstrap, matching the header that
            ' RunServerList takes from BootstrapReport.
            sb.AppendLine("<table width=100% border=1 cellspacing=1 cellpadding=5 class=""table table-striped table-bordered table-condensed table-hover table-responsive"">")
            ' The fixed header width of 150 is set only on this first row. The browser applies it
            ' to the whole column.
            If Not String.IsNullOrEmpty(Dev.HostName) Then
                sb.AppendLine("<tr><th width=150>Server Name</th><td>" & Dev.HostName & "</td></tr>")
            Else
                sb.AppendLine("<tr><th>Server Name</th><td>" & Dev.IPAddress & "</td></tr>")
            End If
            sb.AppendLine("<tr><th>IP Address</th><td>" & Dev.IPAddress & "</td></tr>")
            sb.AppendLine("<tr><th>Domain Role </th><td>" & Computer.DomainRole & "</td></tr>")
            sb.AppendLine("<tr><th>Domain</th><td>" & Computer.Domain & "</td></tr>")
            ' When this result is Nothing or its Status is False, the Virtual/Physical rows are
            ' left out of the table.
            Dim rt1 As VMActionResult = ActiveManager.vm_checkIfExistInfrastructureDeviceByDeviceID(Dev.DeviceID)
            If Not IsNothing(rt1) AndAlso rt1.Status Then
                If rt1.StatusText = "TRUE" Then
                    sb.AppendLine("<tr><th>Virtual/Physical</th><td>Virtual</td></tr>")
                    sb.AppendLine("<tr><th>VMware VMX File</th><td>" & If(IsNothing(virtualInfo), "", virtualInfo.vmPath) & "</td></tr>")
                Else
                    sb.AppendLine("<tr><th>Virtual/Physical</th><td>Physical</td></tr>")
                End If
            End If

            ' Only the first processor's core count is reported, next to the total number of
            ' processor entries.
            sb.AppendLine("<tr><th>CPU Count</th><td>" & cpu.Count & "</td></tr>")
            sb.AppendLine("<tr><th>CPU Cores</th><td>" & cpu(0).Cores.ToString & "</td></tr>")
            ' Uses the same "##" rounding as the console version, so memory under half a unit
            ' prints as " GB".
            sb.AppendLine("<tr><th>RAM</th><td>" & Format(CalcBytesToGBytes(Computer.PhysicalMemory), "##") & " GB</td></tr>")
            PhysicalDisk = (From l In PhysicalDisk Order By l.Name).ToList
            sb.Append("<tr><th>Physical Disk</th><td>")
            For Each pd As Asset_HW_PhysicalDisk In PhysicalDisk
                sb.Append(pd.Name & " " & Format(CalcBytesToGBytes(pd.Size), "##") & " GB<br/>")
            Next
            sb.AppendLine("</td></tr>")

            ' In this version logical disks are sorted by name and include their Description,
            ' unlike the console version.
            Disk = (From l In Disk Order By l.Name).ToList
            sb.Append("<tr><th>Logical Disk</th><td>")
            For Each lv As Asset_HW_LogicalDisk In Disk
                ' As in the console version, only MediaType 12 entries are listed. If none match,
                ' the cell is left empty.
                If lv.MediaType = 12 Then
                    sb.Append(lv.Name & " " & lv.Description & " " & Format(CalcBytesToGBytes(lv.Totalsize), "##") & " GB<br/>")
                End If
            Next
            sb.AppendLine("</td></tr>")

            sb.AppendLine("<tr><th>OS Version</th><td>" & Dev.SoftwareVersion & "</td></tr>")

            If Not IsNothing(asf) Then
                sb.Append("<tr><th>Feature Roles</th><td>")
                ' Only top-level roles (ParentRoleID 0) are listed, sorted by name, one per line.
                asf = (From f In asf Where f.ParentRoleID = 0 Order By f.RoleName).ToList
                For Each p As Asset_SW_FeatureRole In asf
                    sb.Append(p.RoleName & "<br/>")
                Next
                sb.AppendLine("</td></tr>")
            End If

            If Not IsNothing(VirtualNICs) Then
                sb.Append("<tr><th>Virtual Nics</th><td>")
                For Each p As vmGuestNic In VirtualNICs
                    ' Each virtual NIC is shown by name, followed by its network name in square
                    ' brackets.
                    sb.Append(p.Name & " [" & p.NetworkName & "]<br/>")
                Next
                sb.AppendLine("</td></tr>")
            End If

            If Not IsNothing(ipv4) Then
                sb.Append("<tr><th>IPv4 Routes</th><td>")
                ' Destination, mask and gateway are stored as values produced by INET_ATON and are
                ' turned back into text with INET_NTOA for display.
                For Each rte As Asset_NET_RouteIPv4 In ipv4
                    sb.Append(INET_NTOA(rte.Destination) & " Mask " & INET_NTOA(rte.Netmask) & " Gateway " & INET_NTOA(rte.Gateway) & " Metric " & rte.Metric & "<br/>")
                Next
                sb.AppendLine("</td></tr>")
            End If


            sb.AppendLine("</table>")
            ' The fragment has no page header or footer. RunServerList wraps all fragments in
            ' those.
            Return sb.ToString

        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Prints the monitor credential that the server has assigned to each active device.
    ''' </summary>
    Sub getMonitorCredentials()
        Try
            ' The device list is requested only for the Windows type, so active devices of other
            ' types never appear here.
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    ' A Nothing or empty credential prints the "No credential assigned" text
                    ' instead.
                    If Not String.IsNullOrEmpty(Dev.MonitorCredential) Then
                        Console.WriteLine("Credential : " & Dev.MonitorCredential)
                    Else
                        Console.WriteLine("Credential : No credential assigned")
                    End If
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Queries each active Windows device live over WMI for its top-level server features and
    ''' prints the rows. An exception ends the loop for all remaining devices, because the Try wraps
    ''' the whole loop.
    ''' </summary>
    Sub getWindowsServerFeatures()
        Try

            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    ' The ParentID = 0 filter is applied in the WMI query itself, so only
                    ' top-level features come back.
                    Dim ds As DataSet = ActiveManager.WMIQuery(Dev.IPAddress, "select * from win32_serverfeature where ParentID = 0")
                    If Not IsNothing(ds) Then
                        ' A DataSet with no tables prints no features for this device.
                        If ds.Tables.Count > 0 Then
                            For Each dr As DataRow In ds.Tables(0).Rows
                                ' The first three columns are printed in whatever order the
                                ' returned table holds them. A row with fewer columns throws,
                                ' which ends the whole listing.
                                Console.WriteLine(dr(0).ToString & " " & dr(1).ToString & " " & dr(2).ToString)
                            Next
                        End If
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads logical disks live over WMI for each active Windows device and prints one line per
    ''' disk. The rows are also turned into asset objects and collected in a list local to this
    ''' method.
    ''' </summary>
    Sub getWindowsLogicalDisk()
        Dim LogicalDisks = New List(Of Asset_HW_LogicalDisk)
        Try
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Logicaldisk")
                    ' VolumeName is included here so it can fill Description. The Asset_ variant
                    ' below does not query it.
                    Dim ds As DataSet = ActiveManager.WMIQuery(Dev.IPAddress, "select Name, FreeSpace, size, FileSystem, VolumeSerialNumber, MediaType, VolumeName from win32_Logicaldisk")
                    If Not IsNothing(ds) Then
                        If ds.Tables.Count > 0 Then
                            For Each dr As DataRow In ds.Tables(0).Rows
                                Dim Disk As New Asset_HW_LogicalDisk
                                Disk.deviceID = Dev.DeviceID
                                Disk.Name = dr("name").ToString
                                ' Each field is checked for DBNull twice, once to copy the value
                                ' and once to default it. Numbers default to 0 and text defaults
                                ' to "".
                                If Not IsDBNull(dr("freespace")) Then Disk.FreeSpace = dr("freespace")
                                If IsDBNull(dr("freespace")) Then Disk.FreeSpace = 0
                                If Not IsDBNull(dr("size")) Then Disk.Totalsize = dr("size")
                                If IsDBNull(dr("size")) Then Disk.Totalsize = 0
                                If Not IsDBNull(dr("filesystem")) Then Disk.FileSystem = dr("filesystem").ToString
                                If IsDBNull(dr("filesystem")) Then Disk.FileSystem = ""
                                If Not IsDBNull(dr("volumeserialnumber")) Then Disk.SerialNumber = dr("volumeserialnumber").ToString
                                If IsDBNull(dr("volumeserialnumber")) Then Disk.SerialNumber = ""
                                If Not IsDBNull(dr("mediatype")) Then Disk.MediaType = dr("mediatype").ToString
                                If IsDBNull(dr("mediatype")) Then Disk.MediaType = 0
                                If Not IsDBNull(dr("volumename")) Then Disk.Description = dr("volumename").ToString
                                If IsDBNull(dr("volumename")) Then Disk.Description = ""
                                LogicalDisks.Add(Disk)
                                ' Free space and total size are printed as raw values with no unit
                                ' conversion.
                                Console.WriteLine(Disk.Name & ", " & Disk.Description & ", " & Disk.FileSystem & ", " & Disk.FreeSpace & ", " & Disk.Totalsize & ", " & Disk.SerialNumber)
                            Next
                        End If
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads physical drives live over WMI for each active Windows device, prints them, and
    ''' collects them as asset objects in a local list.
    ''' </summary>
    Sub getWindowsPhysicalDisk()
        Dim PhysicalDisks = New List(Of Asset_HW_PhysicalDisk)
        Try
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Physical Disk")
                    Dim ds As DataSet = ActiveManager.WMIQuery(Dev.IPAddress, "select Name, Size, Caption, SerialNumber from win32_DiskDrive")
                    If Not IsNothing(ds) Then
                        If ds.Tables.Count > 0 Then
                            For Each dr As DataRow In ds.Tables(0).Rows
                                Dim Disk As New Asset_HW_PhysicalDisk
                                Disk.deviceID = Dev.DeviceID
                                Disk.Name = dr("name").ToString
                                ' Size, caption and serial number are copied without DBNull
                                ' checks, unlike the logical-disk reader.
                                Disk.Size = dr("size")
                                Disk.Description = dr("caption").ToString
                                Disk.SerialNumber = dr("serialnumber").ToString

                                ' The four-character device prefix is removed for display. For
                                ' example, "\\.\PHYSICALDRIVE0" becomes "PHYSICALDRIVE0".
                                If Disk.Name.StartsWith("\\.\") Then
                                    Disk.Name = Disk.Name.Remove(0, 4)
                                End If

                                PhysicalDisks.Add(Disk)
                                Console.WriteLine(Disk.Name & ", " & Disk.Description & ", " & Disk.Size & ", " & Disk.SerialNumber)
                            Next
                        End If
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prints the persisted IPv4 routes of each active Windows device, one comma-separated line per
    ''' route, using Asset_getWindowsIPv4Routes.
    ''' </summary>
    Sub getWindowsRoutesFromServers()
        Try

            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Routes")
                    ' Routes are looked up by device ID rather than by IP address, through the
                    ' server's WMIQueryByDeviceID.
                    Dim lst As List(Of Asset_NET_RouteIPv4) = Asset_getWindowsIPv4Routes(Dev.DeviceID)
                    ' Asset_getWindowsIPv4Routes returns an empty list when no data arrives. "No
                    ' Routes Found" is therefore printed only when it hit an exception and
                    ' returned Nothing.
                    If Not IsNothing(lst) Then
                        For Each rte As Asset_NET_RouteIPv4 In lst
                            Console.WriteLine(rte.Name & ", " & INET_NTOA(rte.Destination) & ", " & INET_NTOA(rte.Netmask) & ", " & INET_NTOA(rte.Gateway) & ", " & rte.Metric.ToString)
                        Next
                    Else
                        Console.WriteLine("No Routes Found")
                    End If
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Turns each row of the device's persisted IPv4 route table into an Asset_NET_RouteIPv4. It
    ''' returns an empty list when the query returns nothing or no tables, and Nothing when an
    ''' exception is swallowed.
    ''' </summary>
    Function Asset_getWindowsIPv4Routes(ByVal DeviceID As String) As List(Of Asset_NET_RouteIPv4)
        Try
            Dim AssetList As New List(Of Asset_NET_RouteIPv4)
            ' Only persisted routes are read from Win32_IP4PersistedRouteTable, not the live
            ' routing table.
            Dim ds As DataSet = ActiveManager.WMIQueryByDeviceID(DeviceID, "select * from Win32_IP4PersistedRouteTable")
            If Not IsNothing(ds) Then
                If ds.Tables.Count > 0 Then
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim Asset As New Asset_NET_RouteIPv4
                        Asset.deviceID = DeviceID
                        ' Name keeps the destination as the original text, while Destination,
                        ' Netmask and Gateway hold the INET_ATON conversions.
                        Asset.Name = dr("destination").ToString
                        Asset.Destination = INET_ATON(dr("destination").ToString)
                        Asset.Netmask = INET_ATON(dr("mask").ToString)
                        Asset.Gateway = INET_ATON(dr("nexthop").ToString)
                        Asset.Metric = dr("metric1")
                        ' A metric of -1 is stored as 1, and every other value is kept as it is.
                        If Asset.Metric = -1 Then
                            Asset.Metric = 1
                        End If

                        AssetList.Add(Asset)
                    Next
                End If
            End If
            Return AssetList
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Turns the device's WMI logical-disk rows into asset objects. It returns Nothing when the
    ''' query gives no DataSet or no tables, and an empty list when the table has no rows.
    ''' </summary>
    Function Asset_getWindowsLogicalDisk(ByVal DeviceID As String) As List(Of Asset_HW_LogicalDisk)
        Try
            Dim LogicalDisks = New List(Of Asset_HW_LogicalDisk)
            ' VolumeName is not selected here, so Description stays unset on these objects.
            Dim ds As DataSet = ActiveManager.WMIQueryByDeviceID(DeviceID, "select Name, FreeSpace, size, FileSystem, VolumeSerialNumber, MediaType from win32_Logicaldisk")
            If Not IsNothing(ds) Then
                If ds.Tables.Count > 0 Then
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim Disk As New Asset_HW_LogicalDisk
                        Disk.deviceID = DeviceID
                        Disk.Name = dr("name").ToString
                        If (IsDBNull(dr("freespace"))) Then
                            Disk.FreeSpace = 0
                        Else
                            Disk.FreeSpace = dr("freespace")
                        End If
                        If (IsDBNull(dr("size"))) Then
                            Disk.Totalsize = 0
                        Else
                            Disk.Totalsize = dr("size")
                        End If
                        If (IsDBNull(dr("filesystem"))) Then
                            ' DBNull file system and serial number get 0, converted to the
                            ' property's type, rather than the "" used in getWindowsLogicalDisk.
                            Disk.FileSystem = 0
                        Else
                            Disk.FileSystem = dr("filesystem").ToString
                        End If
                        If (IsDBNull(dr("volumeserialnumber"))) Then
                            Disk.SerialNumber = 0
                        Else
                            Disk.SerialNumber = dr("volumeserialnumber").ToString
                        End If
                        If (IsDBNull(dr("mediatype"))) Then
                            Disk.MediaType = 0
                        Else
                            Disk.MediaType = dr("mediatype").ToString
                        End If
                        LogicalDisks.Add(Disk)
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
            ' An exception inside the loop skips this Return, so the function falls through and
            ' returns Nothing.
            Return LogicalDisks
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Prints the WMI computer-system row of each active Windows device and also maps it into
    ''' Asset_HW_ComputerSystem objects held in a local list.
    ''' </summary>
    Sub getWindowsComputerSystem()
        Dim ComputerSystem = New List(Of Asset_HW_ComputerSystem)
        Try

            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Computer System")
                    Dim ds As DataSet = ActiveManager.WMIQuery(Dev.IPAddress, "select Name, Domain, Manufacturer, Model, TotalPhysicalMemory from win32_ComputerSystem")
                    If Not IsNothing(ds) Then
                        If ds.Tables.Count > 0 Then
                            For Each dr As DataRow In ds.Tables(0).Rows
                                ' The printed line uses column positions, while the object below
                                ' maps the same fields by name. Both expect all five selected
                                ' columns to be present.
                                Console.WriteLine(dr(0).ToString & " " & dr(1).ToString & " " & dr(2).ToString & " " & dr(3).ToString & " " & dr(4).ToString)
                                Dim CompSys As New Asset_HW_ComputerSystem
                                CompSys.deviceID = Dev.DeviceID
                                CompSys.Name = dr("name")
                                CompSys.Domain = dr("domain")
                                CompSys.PhysicalMemory = dr("totalphysicalmemory")
                                CompSys.Model = dr("model")
                                CompSys.Manufacturer = dr("manufacturer")
                                ComputerSystem.Add(CompSys)
                            Next
                        End If
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads the computer-system data of one device by ID and returns it as an object. It returns
    ''' Nothing when there is no DataSet or table, or when an exception is swallowed.
    ''' </summary>
    Function Asset_getWindowsComputerSystem(ByVal deviceID As String) As Asset_HW_ComputerSystem

        Try
            Dim ds As DataSet = ActiveManager.WMIQueryByDeviceID(deviceID, "select Name, Domain, Manufacturer, Model, TotalPhysicalMemory from win32_ComputerSystem")
            If Not IsNothing(ds) Then
                If ds.Tables.Count > 0 Then
                    ' Only the first row is used. An empty table makes Rows(0) throw, which is
                    ' swallowed, so the function returns Nothing.
                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                    If Not IsNothing(dr) Then
                        ' The raw row is also written to the console each time this function
                        ' succeeds in reading it.
                        Console.WriteLine(dr(0).ToString & " " & dr(1).ToString & " " & dr(2).ToString & " " & dr(3).ToString & " " & dr(4).ToString)
                        Dim CompSys As New Asset_HW_ComputerSystem
                        CompSys.deviceID = deviceID
                        CompSys.Name = dr("name")
                        CompSys.Domain = dr("domain")
                        CompSys.PhysicalMemory = dr("totalphysicalmemory")
                        CompSys.Model = dr("model")
                        CompSys.Manufacturer = dr("manufacturer")
                        Return CompSys
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Prints a tab-separated processor table per active Windows device, with a header of column
    ''' names, and collects the rows as asset objects in a local list.
    ''' </summary>
    Sub getWindowsProcessors()
        Dim Processors = New List(Of Asset_HW_Processor)
        Try
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Processor")
                    Dim ds As DataSet = ActiveManager.WMIQuery(Dev.IPAddress, "select DeviceID, Name, DataWidth, NumberOfCores, MaxclockSpeed from win32_Processor")
                    If Not IsNothing(ds) Then
                        If ds.Tables.Count > 0 Then
                            ' The header row comes from the DataSet's own column names, so it
                            ' shows whatever names the server returned.
                            For Each col As DataColumn In ds.Tables(0).Columns
                                Console.Write(col.ColumnName & vbTab)
                            Next
                            Console.WriteLine("")
                            For Each dr As DataRow In ds.Tables(0).Rows
                                Console.WriteLine(dr(0).ToString & vbTab & dr(1).ToString & vbTab & dr(2).ToString & vbTab & dr(3).ToString & vbTab & dr(4).ToString)
                                Dim Proc As New Asset_HW_Processor
                                Proc.deviceID = Dev.DeviceID
                                Proc.Name = dr("deviceid").ToString
                                Proc.Description = dr("name").ToString
                                Proc.DataWidth = dr("datawidth")
                                Proc.Cores = dr("numberofcores")
                                Proc.ClockSpeed = dr("maxclockspeed")
                                Processors.Add(Proc)
                            Next
                        End If
                    Else
                        ' This message appears only when no DataSet comes back. A DataSet with no
                        ' tables prints nothing.
                        Console.WriteLine("Error " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads a device's processors by ID into asset objects. It returns Nothing when there is no
    ''' DataSet or table, or on a swallowed exception, and an empty list when there are no rows.
    ''' </summary>
    Function Asset_getWindowsProcessors(ByVal DeviceID As String) As List(Of Asset_HW_Processor)
        Try
            Dim Processors = New List(Of Asset_HW_Processor)
            Dim ds As DataSet = ActiveManager.WMIQueryByDeviceID(DeviceID, "select DeviceID, Name, DataWidth, NumberOfCores, MaxclockSpeed from win32_Processor")
            If Not IsNothing(ds) Then
                If ds.Tables.Count > 0 Then
                    ' Column names are written to the console with no line break. Any later output
                    ' continues on the same line.
                    For Each col As DataColumn In ds.Tables(0).Columns
                        Console.Write(col.ColumnName & vbTab)
                    Next
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim Proc As New Asset_HW_Processor
                        Proc.deviceID = DeviceID
                        Proc.Name = dr("deviceid").ToString
                        Proc.Description = dr("name").ToString
                        Proc.DataWidth = dr("datawidth")
                        Proc.Cores = dr("numberofcores")
                        Proc.ClockSpeed = dr("maxclockspeed")
                        Processors.Add(Proc)
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
            Return Processors
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Prints the top-level feature roles of each active Windows device, sorted by name, using the
    ''' stored-by-ID query in Asset_getWindowsServerFeatureRoles.
    ''' </summary>
    Sub getWindowsFeatureRoles()
        Try

            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Feature Roles")
                    Dim AssetFeatureRoles As List(Of Asset_SW_FeatureRole) = Asset_getWindowsServerFeatureRoles(Dev.DeviceID)
                    If Not IsNothing(AssetFeatureRoles) Then
                        ' The full list is sorted first. Entries whose ParentRoleID is not 0 are
                        ' then skipped while printing.
                        AssetFeatureRoles = (From f In AssetFeatureRoles Order By f.RoleName).ToList
                        For Each asf As Asset_SW_FeatureRole In AssetFeatureRoles

                            If asf.ParentRoleID = 0 Then
                                Console.WriteLine("Role : " & asf.RoleName)
                            End If

                        Next
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads every server feature of a device, including nested ones, with ID and ParentID. It
    ''' returns the list, or Nothing when there is no data or on any exception.
    ''' </summary>
    Function Asset_getWindowsServerFeatureRoles(ByVal DeviceID As String) As List(Of Asset_SW_FeatureRole)
        Dim AssetFeatureRoles As List(Of Asset_SW_FeatureRole) = New List(Of Asset_SW_FeatureRole)
        Dim ds As DataSet
        Try
            ' No parent filter is applied here. Callers use ParentRoleID to pick the top-level
            ' entries themselves.
            ds = ActiveManager.WMIQueryByDeviceID(DeviceID, "select Name, ID, ParentID from win32_ServerFeature")
            If Not IsNothing(ds) Then
                If ds.Tables.Count > 0 Then
                    For Each dc As DataColumn In ds.Tables(0).Columns
                        Console.Write(dc.ColumnName & vbTab)
                    Next
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim ASR As New Asset_SW_FeatureRole
                        ASR.DeviceID = DeviceID
                        ASR.RoleName = dr("name").ToString
                        ASR.RoleID = dr("id")
                        ASR.ParentRoleID = dr("parentid")
                        AssetFeatureRoles.Add(ASR)
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
            ' VB evaluates the Return value before Finally runs, so clearing the local variable in
            ' Finally does not clear the list the caller receives.
            Return AssetFeatureRoles
        Catch ex As Exception
            ' This is the only Asset_ reader that returns Nothing explicitly from its Catch.
            Return Nothing
        Finally
            ds = Nothing
            AssetFeatureRoles = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queries the local time of all active Windows devices in parallel and prints one line per
    ''' device. It then prints how many addresses were checked, whether or not each query succeeded.
    ''' </summary>
    Sub getWindowsLocalTime()
        Try
            Dim Lst As New List(Of String)
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    ' The IP address is queried even when a host name exists.
                    Lst.Add(Dev.IPAddress)
                End If
            Next
            Dim Options As New ParallelOptions
            ' At most eight WMI queries run at the same time, all through the one shared
            ' ActiveManager proxy.
            Options.MaxDegreeOfParallelism = 8
            ' Parallel.ForEach returns only when every address has been processed, so the count
            ' below is printed last. Lines from different servers appear in whatever order their
            ' queries finish.
            Parallel.ForEach(Lst, Options, Sub(ip)
                                           WMIQuery(ip, "select Month, Day, Hour, Minute, Year from win32_localtime")
                                       End Sub)
            ' The count is the number of active Windows devices collected, not the number that
            ' answered.
            Console.WriteLine("Checked " & Lst.Count & " servers")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs a WMI query for one address and prints the first five columns of each row, followed by
    ''' the address. Errors are swallowed here, so one failing server does not stop the parallel
    ''' loop.
    ''' </summary>
    Sub WMIQuery(ByVal IPAddress As String, ByVal Query As String)
        Try
            Dim ds As DataSet = ActiveManager.WMIQuery(IPAddress, Query)
            If Not IsNothing(ds) Then
                If ds.Tables.Count > 0 Then
                    For Each dr As DataRow In ds.Tables(0).Rows
                        ' The query must return at least five columns. A shorter row throws, and
                        ' the rest of that server's rows are skipped silently.
                        Console.WriteLine(dr(0).ToString & " " & dr(1).ToString & " " & dr(2).ToString & " " & dr(3).ToString & " " & dr(4).ToString & " " & IPAddress)
                    Next
                End If

            Else
                ' The wording assumes the local-time query, which is the only caller in this
                ' module.
                Console.WriteLine(IPAddress & " could not get time information")

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs a PowerShell pipeline on each active Windows device that lists all scheduled tasks with
    ''' their run information, sorted by task name, and prints six fields per task.
    ''' </summary>
    Sub GetScheduledTasks()
        Try
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Scheduled Tasks")
                    ' The pipeline's Select defines the six columns that are printed below by
                    ' position, in the same order.
                    Dim PS As DataSetData = ActiveManager.PowerShellQuery(Dev.IPAddress, "Get-ScheduledTask | Get-ScheduledTaskInfo | Select TaskName, TaskPath, LastRunTime, NextRunTime, LastTaskResult, NumberofMissedRuns  | Sort-Object TaskName", Nothing, "Default")
                    If Not IsNothing(PS) Then
                        If PS.Status = True Then
                            ' Status is checked before Data is read. A failed query prints the
                            ' server's StatusText instead.
                            If PS.Data.Tables.Count > 0 Then
                                For Each dr As DataRow In PS.Data.Tables(0).Rows
                                    Console.WriteLine(dr(0).ToString & " " & dr(1).ToString & " " & dr(2).ToString & " " & dr(3).ToString & " " & dr(4).ToString & " " & dr(5).ToString)
                                Next
                            End If
                        Else
                            Console.WriteLine("Failed : " & PS.StatusText)
                        End If
                    Else
                        Console.WriteLine("Failed : Could not retrieve any data.")
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    Sub GetScheduledTasksMissedRuns()
        Try
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Tasks with Missed Runs")
                    ' The Where-Object filter runs on the target, so only tasks with more than
                    ' zero missed runs come back.
                    Dim PS As DataSetData = ActiveManager.PowerShellQuery(Dev.IPAddress, "Get-ScheduledTask | Get-ScheduledTaskInfo | where-object NumberOfMissedRuns -gt 0| Select TaskName, TaskPath, LastRunTime, NextRunTime, LastTaskResult, NumberofMissedRuns  | Sort-Object TaskName", Nothing, "Default")
                    If Not IsNothing(PS) Then
                        If PS.Status = True Then
                            If PS.Data.Tables.Count > 0 Then
                                For Each dr As DataRow In PS.Data.Tables(0).Rows
                                    Console.WriteLine(dr(0).ToString & " " & dr(1).ToString & " " & dr(2).ToString & " " & dr(3).ToString & " " & dr(4).ToString & " " & dr(5).ToString)
                                Next
                            End If
                        Else
                            Console.WriteLine("Failed : " & PS.StatusText)
                        End If
                    Else
                        Console.WriteLine("Failed : Could not retrieve any data.")
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    Sub GetScheduledTasksRoot()
        Try
            For Each Dev As DeviceSettings In ActiveManager.getDeviceSettingsByDeviceType(Devicetype.Windows)
                If Dev.Status = DeviceStatus.Active Then
                    If Not String.IsNullOrEmpty(Dev.HostName) Then
                        Console.WriteLine("Host : " & Dev.HostName)
                    Else
                        Console.WriteLine("Host : " & Dev.IPAddress)
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("Scheduled Tasks")
                    ' The doubled quotes produce a literal "\" path, which limits the list to
                    ' tasks in the root task folder. State is added as a seventh column.
                    Dim PS As DataSetData = ActiveManager.PowerShellQuery(Dev.IPAddress, "Get-ScheduledTask -TaskPath ""\"" | Get-ScheduledTaskInfo | Select TaskName, TaskPath, LastRunTime, NextRunTime, LastTaskResult, NumberofMissedRuns, State  | Sort-Object TaskName", Nothing, "Default")
                    If Not IsNothing(PS) Then
                        If PS.Status = True Then
                            If PS.Data.Tables.Count > 0 Then
                                For Each dr As DataRow In PS.Data.Tables(0).Rows
                                    ' Seven columns are read here because State was added to the
                                    ' Select above.
                                    Console.WriteLine(dr(0).ToString & " " & dr(1).ToString & " " & dr(2).ToString & " " & dr(3).ToString & " " & dr(4).ToString & " " & dr(5).ToString & " " & dr(6).ToString)
                                Next
                            End If
                        Else
                            Console.WriteLine("Failed : " & PS.StatusText)
                        End If
                    Else
                        Console.WriteLine("Failed : Could not retrieve any data.")
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("")
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a monthly schedule that puts three listed devices and device group 1 into maintenance
    ''' mode, then submits it to the server. No menu option calls it.
    ''' </summary>
    Sub AddMaintenanceSchedule()
        Try

            Dim sch As New ScheduleSettings
            Dim mm As New MaintenanceModeSettings
            mm.Devices.Add("10.1.101.201")
            mm.Devices.Add("10.1.101.208")
            mm.Devices.Add("10.1.101.207")
            mm.DeviceGroups.Add(1)
            ' The time range of 0 and ManualMaintenanceMode False are sent as they are. Their
            ' meaning lies with the server.
            mm.MaintenanceTimeRange = 0
            mm.ManualMaintenanceMode = False
            sch.Action = ScheduleActions.SetMaintenanceMode
            ' The description ends with the current local time, so each submission gets a distinct
            ' text.
            sch.Description = "Maintenance Mode Test " & DateTime.Now.ToString
            sch.StartdateTime = #9/24/2013 10:44:00 PM#
            sch.EndDateTime = #12:00:00 AM#
            sch.Every = 1
            ' With Every = 1 and a Monthly interval, the run falls on day 25 at 23:44 in January,
            ' February and September only.
            sch.Interval = ScheduleInterval.Monthly
            sch.AddMonth(ScheduleMonth.January)
            sch.AddMonth(ScheduleMonth.February)
            sch.AddMonth(ScheduleMonth.September)
            sch.Day = 25
            sch.Hour = 23
            sch.Minute = 44
            ' The maintenance settings travel inside ScheduleData, and Action tells the server how
            ' to read them.
            sch.ScheduleData.Add(mm)
            ' The day, hour and minute are marked as UTC time rather than local time.
            sch.ScheduleDatetimeType = ScheduleDateTimeType.UTCTime
            ActiveManager.PutReportToSchedule(sch)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Registers a client TCP channel and creates the remote proxy stored in ActiveManager. It must
    ''' run before any report, and only once per process, because channel registration is
    ''' process-wide.
    ''' </summary>
    Sub ConnectToServerWithChannel(ByVal host As String, ByVal UserName As String, ByVal Password As String, ByVal RemoteChannelPort As Integer, ByVal RemoteDataPort As Integer)
        ' A fresh channel is created on every call. The module field keeps it for the cleanup in
        ' Catch.
        channel = New TcpChannel
        Try
            ' The False argument turns off channel security, so no authentication or encryption is
            ' requested.
            ChannelServices.RegisterChannel(channel, False)
            ' Activator.GetObject only builds a proxy from the host, the channel port and the
            ' object name. A server that cannot be reached shows up as an exception on the first
            ' real call, not here.
            ActiveManager = CType(Activator.GetObject(GetType(ISyslogServerManager), "tcp://" & host & ":" & RemoteChannelPort & "/FGSyslogServer.soap"), ISyslogServerManager)
        Catch ex As Exception
            ' On failure a message box is shown and the channel is unregistered, and ActiveManager
            ' keeps its earlier value, Nothing at startup.
            MsgBox("Error when connecting to the Server ", MsgBoxStyle.Information, "Login Error")
            ChannelServices.UnregisterChannel(channel)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one DeviceSettings object to the given path as XML. Errors go to the console along
    ''' with the device's IP address.
    ''' </summary>
    Public Sub SaveDeviceConfigurationToDisk(ByRef mypath As String, ByRef mySettings As DeviceSettings)
        Dim myserializer As New Xml.Serialization.XmlSerializer(GetType(DeviceSettings))
        Try
            ' FileMode.Create replaces an existing file. The Using block closes the stream even
            ' when serialization throws.
            Using myStream As New System.IO.FileStream(mypath, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                myserializer.Serialize(myStream, mySettings)
            End Using
        Catch ex As Exception
            Console.WriteLine("Error in SaveDeviceConfigurationToDisk " & mySettings.IPAddress & " " & ex.Message)
        Finally
            myserializer = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Writes an EventActionCollection to the given path as XML, replacing any existing file.
    ''' Errors are reported to the console.
    ''' </summary>
    Public Sub SaveEventSettingsToDisk(ByRef mypath As String, ByRef mySettings As EventActionCollection)
        Dim myserializer As New Xml.Serialization.XmlSerializer(GetType(EventActionCollection))
        Try
            Using myStream As New System.IO.FileStream(mypath, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                myserializer.Serialize(myStream, mySettings)
            End Using
        Catch ex As Exception
            Console.WriteLine("Error in SaveEventSettingsToDisk - " & ex.Message)
        Finally
            myserializer = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only for an existing directory. Missing, inaccessible or malformed paths give
    ''' False rather than an error.
    ''' </summary>
    Public Function FolderExist(ByVal Folder As String) As Boolean
        Try
            Return IO.Directory.Exists(Folder)
        Catch ex As Exception
            Return False
        End Try


    End Function

End Module
