' Plain stand-in for the Evtelin Security Server, which is not rebuilt. Every answer is computed
' from the data file: each <Device> element holds the device's settings as attributes, and as
' children its rows of the WMI classes (one element a row, one attribute a property), its
' ScheduledTask rows and, for a virtual machine, a VirtualMachine element with its Nic elements.
Public Class SyslogServerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

    Private Class StoredAssets
        Public Computer As Asset_HW_ComputerSystem
        Public PhysicalDisks As List(Of Asset_HW_PhysicalDisk)
        Public LogicalDisks As List(Of Asset_HW_LogicalDisk)
        Public Processors As List(Of Asset_HW_Processor)
        Public FeatureRoles As List(Of Asset_SW_FeatureRole)
        Public Routes As List(Of Asset_NET_RouteIPv4)
    End Class

    Private ReadOnly Devices As List(Of XElement)
    Private ReadOnly Tags As New List(Of String)
    Private ReadOnly Schedules As New List(Of ScheduleSettings)
    Private ReadOnly Store As New Dictionary(Of String, StoredAssets)

    Public Sub New(ByVal Data As XDocument)
        Devices = Data.Root.Elements("Device").ToList
    End Sub

    ' The server lives as long as the process, not for a remoting lease.
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Function FindDevice(ByVal Attribute As String, ByVal Value As String) As XElement
        Return Devices.FirstOrDefault(Function(d) d.Attribute(Attribute)?.Value = Value)
    End Function

    ''' <summary>
    ''' The device's rows of one class as a table, class and column names matched without regard to
    ''' case; a column whose values are all whole numbers is numeric. Nothing when it has no rows.
    ''' </summary>
    Private Function ClassTable(ByVal Device As XElement, ByVal ClassName As String) As DataTable
        Dim Rows = Device.Elements.Where(Function(e) String.Equals(e.Name.LocalName, ClassName, StringComparison.OrdinalIgnoreCase)).ToList
        If Rows.Count = 0 Then Return Nothing
        Dim Table As New DataTable(Rows(0).Name.LocalName)
        Dim Number As Long
        For Each Name In Rows.SelectMany(Function(r) r.Attributes).Select(Function(a) a.Name.LocalName).Distinct
            Dim Values = Rows.Select(Function(r) r.Attribute(Name)).Where(Function(a) a IsNot Nothing)
            Table.Columns.Add(Name, If(Values.All(Function(a) Long.TryParse(a.Value, Number)), GetType(Long), GetType(String)))
        Next
        For Each r In Rows
            Dim Row = Table.NewRow
            For Each a In r.Attributes
                Row(a.Name.LocalName) = a.Value
            Next
            Table.Rows.Add(Row)
        Next
        Return Table
    End Function

    ''' <summary>The rows that pass Filter, sorted, with the listed columns in that order (* for all).</summary>
    Private Function Project(ByVal Table As DataTable, ByVal Filter As String, ByVal Sort As String, ByVal Columns As String) As DataSet
        Dim Result As New DataSet
        Dim Names = Columns.Split(","c).Select(Function(c) c.Trim).ToArray
        If Columns.Trim = "*" Then Names = Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray
        ' A selected column that no row has is still in the result, with every value missing.
        For Each Name In Names
            If Not Table.Columns.Contains(Name) Then Table.Columns.Add(Name)
        Next
        Result.Tables.Add(New DataView(Table, Filter, Sort, DataViewRowState.CurrentRows).ToTable(False, Names))
        Return Result
    End Function

    Private Function Query(ByVal Device As XElement, ByVal Wql As String) As DataSet
        Dim m = Regex.Match(Wql, "^\s*select\s+(.+?)\s+from\s+(\w+)(?:\s+where\s+(.+?))?\s*$", RegexOptions.IgnoreCase)
        If Device Is Nothing OrElse Not m.Success Then Return Nothing
        Dim Table = ClassTable(Device, m.Groups(2).Value)
        If Table Is Nothing Then Return Nothing
        Return Project(Table, m.Groups(3).Value, "", m.Groups(1).Value)
    End Function

    Public Function WMIQuery(ByVal IPAddress As String, ByVal Wql As String) As DataSet Implements ISyslogServerManager.WMIQuery
        Return Query(FindDevice("IPAddress", IPAddress), Wql)
    End Function

    Public Function WMIQueryByDeviceID(ByVal DeviceID As String, ByVal Wql As String) As DataSet Implements ISyslogServerManager.WMIQueryByDeviceID
        Return Query(FindDevice("DeviceID", DeviceID), Wql)
    End Function

    ''' <summary>
    ''' Runs a scheduled-task pipeline over the device's ScheduledTask rows: Get-ScheduledTask
    ''' [-TaskPath "path"], Get-ScheduledTaskInfo, where-object X -gt N, Select columns, Sort-Object X.
    ''' A device whose PowerShellError attribute is set fails with that text.
    ''' </summary>
    Public Function PowerShellQuery(ByVal IPAddress As String, ByVal Command As String, ByVal Parameters As Object, ByVal CredentialName As String) As DataSetData Implements ISyslogServerManager.PowerShellQuery
        Dim Result As New DataSetData
        Dim Device = FindDevice("IPAddress", IPAddress)
        If Device Is Nothing Then
            Result.StatusText = "No device has the address " & IPAddress
            Return Result
        End If
        If Device.@PowerShellError IsNot Nothing Then
            Result.StatusText = Device.@PowerShellError
            Return Result
        End If
        Dim Filters As New List(Of String)
        Dim Sort As String = ""
        Dim Columns As String = "*"
        For Each Stage In Command.Split("|"c).Select(Function(s) s.Trim)
            Dim m = Regex.Match(Stage, "^(Get-ScheduledTask(Info| -TaskPath ""(?<path>[^""]*)"")?|where-object (?<where>\w+) -gt (?<number>-?\d+)|Select (?<select>[\w, ]+)|Sort-Object (?<sort>\w+))$", RegexOptions.IgnoreCase)
            If Not m.Success Then
                Result.StatusText = "The term '" & Stage & "' is not run by this server"
                Return Result
            End If
            If m.Groups("path").Success Then Filters.Add("TaskPath = '" & m.Groups("path").Value.Replace("'", "''") & "'")
            If m.Groups("where").Success Then Filters.Add(m.Groups("where").Value & " > " & m.Groups("number").Value)
            If m.Groups("select").Success Then Columns = m.Groups("select").Value
            If m.Groups("sort").Success Then Sort = m.Groups("sort").Value
        Next
        Result.Data = Project(If(ClassTable(Device, "ScheduledTask"), New DataTable("ScheduledTask")), String.Join(" AND ", Filters), Sort, Columns)
        Result.Status = True
        Return Result
    End Function

    Public Function getDeviceSettingsByDeviceType(ByVal DeviceType As Devicetype) As List(Of DeviceSettings) Implements ISyslogServerManager.getDeviceSettingsByDeviceType
        Return (From d In Devices Where d.@DeviceType = DeviceType.ToString
                Select New DeviceSettings With {.DeviceID = d.@DeviceID, .HostName = d.@HostName, .IPAddress = d.@IPAddress,
                    .Status = [Enum].Parse(GetType(DeviceStatus), d.@Status), .SoftwareVersion = d.@SoftwareVersion,
                    .MonitorCredential = d.@MonitorCredential}).ToList
    End Function

    Public Function Add_Tag(ByVal TagName As String, ByVal Description As String) As ActionResult Implements ISyslogServerManager.Add_Tag
        SyncLock Tags
            If Tags.Contains(TagName) Then Return New ActionResult With {.StatusText = "Tag " & TagName & " exists already"}
            Tags.Add(TagName)
        End SyncLock
        Return New ActionResult With {.Status = True, .StatusText = "Tag " & TagName & " added"}
    End Function

    Public Sub PutReportToSchedule(ByVal Schedule As ScheduleSettings) Implements ISyslogServerManager.PutReportToSchedule
        SyncLock Schedules
            Schedules.Add(Schedule)
        End SyncLock
    End Sub

    Private Shared Function Rows(ByVal Data As DataSet) As IEnumerable(Of DataRow)
        If Data Is Nothing Then Return New List(Of DataRow)
        Return Data.Tables(0).Rows.Cast(Of DataRow)
    End Function

    ' A missing value becomes Nothing, which is 0 or an empty reference in the asset's field.
    Private Shared Function Field(ByVal Row As DataRow, ByVal Name As String) As Object
        Return If(IsDBNull(Row(Name)), Nothing, Row(Name))
    End Function

    ''' <summary>Collects the inventory of every active Windows device into the store.</summary>
    Public Sub get_Windows_Assets() Implements ISyslogServerManager.get_Windows_Assets
        For Each Device In Devices.Where(Function(d) d.@DeviceType = "Windows" AndAlso d.@Status = "Active")
            Dim ID = Device.@DeviceID
            Dim Assets As New StoredAssets
            Assets.Computer = Rows(Query(Device, "select Name, Domain, DomainRole, Manufacturer, Model, TotalPhysicalMemory from win32_ComputerSystem")).Select(Function(r) New Asset_HW_ComputerSystem With {
                .deviceID = ID, .Name = Field(r, "Name"), .Domain = Field(r, "Domain"), .DomainRole = Field(r, "DomainRole"),
                .Manufacturer = Field(r, "Manufacturer"), .Model = Field(r, "Model"), .PhysicalMemory = Field(r, "TotalPhysicalMemory")}).FirstOrDefault
            Assets.PhysicalDisks = Rows(Query(Device, "select Name, Caption, Size, SerialNumber from win32_DiskDrive")).Select(Function(r) New Asset_HW_PhysicalDisk With {
                .deviceID = ID, .Name = Field(r, "Name"), .Description = Field(r, "Caption"), .Size = Field(r, "Size"), .SerialNumber = Field(r, "SerialNumber")}).ToList
            Assets.LogicalDisks = Rows(Query(Device, "select Name, VolumeName, FileSystem, FreeSpace, Size, VolumeSerialNumber, MediaType from win32_LogicalDisk")).Select(Function(r) New Asset_HW_LogicalDisk With {
                .deviceID = ID, .Name = Field(r, "Name"), .Description = Field(r, "VolumeName"), .FileSystem = Field(r, "FileSystem"), .FreeSpace = Field(r, "FreeSpace"),
                .Totalsize = Field(r, "Size"), .SerialNumber = Field(r, "VolumeSerialNumber"), .MediaType = Field(r, "MediaType")}).ToList
            Assets.Processors = Rows(Query(Device, "select DeviceID, Name, DataWidth, NumberOfCores, MaxClockSpeed from win32_Processor")).Select(Function(r) New Asset_HW_Processor With {
                .deviceID = ID, .Name = Field(r, "DeviceID"), .Description = Field(r, "Name"), .DataWidth = Field(r, "DataWidth"),
                .Cores = Field(r, "NumberOfCores"), .ClockSpeed = Field(r, "MaxClockSpeed")}).ToList
            Assets.FeatureRoles = Rows(Query(Device, "select Name, ID, ParentID from win32_ServerFeature")).Select(Function(r) New Asset_SW_FeatureRole With {
                .DeviceID = ID, .RoleName = Field(r, "Name"), .RoleID = Field(r, "ID"), .ParentRoleID = Field(r, "ParentID")}).ToList
            Assets.Routes = Rows(Query(Device, "select Destination, Mask, NextHop, Metric1 from Win32_IP4PersistedRouteTable")).Select(Function(r) New Asset_NET_RouteIPv4 With {
                .deviceID = ID, .Name = Field(r, "Destination"), .Destination = INET_ATON(Field(r, "Destination")), .Netmask = INET_ATON(Field(r, "Mask")),
                .Gateway = INET_ATON(Field(r, "NextHop")), .Metric = Field(r, "Metric1")}).ToList
            SyncLock Store
                Store(ID) = Assets
            End SyncLock
        Next
    End Sub

    Private Function Stored(ByVal DeviceID As String) As StoredAssets
        SyncLock Store
            Return If(Store.ContainsKey(DeviceID), Store(DeviceID), New StoredAssets)
        End SyncLock
    End Function

    Public Function get_Asset_HW_Computersystem(ByVal DeviceID As String) As Asset_HW_ComputerSystem Implements ISyslogServerManager.get_Asset_HW_Computersystem
        Return Stored(DeviceID).Computer
    End Function

    Public Function get_Asset_HW_PhysicalDiskAsList(ByVal DeviceID As String) As List(Of Asset_HW_PhysicalDisk) Implements ISyslogServerManager.get_Asset_HW_PhysicalDiskAsList
        Return Stored(DeviceID).PhysicalDisks
    End Function

    Public Function get_Asset_HW_LogicalDisk(ByVal DeviceID As String) As List(Of Asset_HW_LogicalDisk) Implements ISyslogServerManager.get_Asset_HW_LogicalDisk
        Return Stored(DeviceID).LogicalDisks
    End Function

    Public Function get_Asset_HW_ProcessorsAsList(ByVal DeviceID As String) As List(Of Asset_HW_Processor) Implements ISyslogServerManager.get_Asset_HW_ProcessorsAsList
        Return Stored(DeviceID).Processors
    End Function

    Public Function get_Asset_SW_FeatureRolesAsList(ByVal DeviceID As String) As List(Of Asset_SW_FeatureRole) Implements ISyslogServerManager.get_Asset_SW_FeatureRolesAsList
        Return Stored(DeviceID).FeatureRoles
    End Function

    Public Function get_Asset_NET_IPv4RouteList(ByVal DeviceID As String) As List(Of Asset_NET_RouteIPv4) Implements ISyslogServerManager.get_Asset_NET_IPv4RouteList
        Return Stored(DeviceID).Routes
    End Function

    Private Function VirtualMachine(ByVal DeviceID As String) As XElement
        Return FindDevice("DeviceID", DeviceID)?.Element("VirtualMachine")
    End Function

    Public Function vm_checkIfExistInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As VMActionResult Implements ISyslogServerManager.vm_checkIfExistInfrastructureDeviceByDeviceID
        Return New VMActionResult With {.Status = True, .StatusText = If(VirtualMachine(DeviceID) Is Nothing, "FALSE", "TRUE")}
    End Function

    Public Function vm_getInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As vmInfrastructureDevice Implements ISyslogServerManager.vm_getInfrastructureDeviceByDeviceID
        Dim vm = VirtualMachine(DeviceID)
        If vm Is Nothing Then Return Nothing
        Return New vmInfrastructureDevice With {.vmInfrastructureID = vm.@vmInfrastructureID, .vmInstanceUUID = vm.@vmInstanceUUID, .vmPath = vm.@vmPath}
    End Function

    Public Function get_Asset_HW_VirtualDeviceNicsAsList(ByVal vmInfrastructureID As String, ByVal vmInstanceUUID As String) As List(Of vmGuestNic) Implements ISyslogServerManager.get_Asset_HW_VirtualDeviceNicsAsList
        Dim vm = Devices.Select(Function(d) d.Element("VirtualMachine")).FirstOrDefault(Function(v) v?.@vmInfrastructureID = vmInfrastructureID AndAlso v.@vmInstanceUUID = vmInstanceUUID)
        If vm Is Nothing Then Return Nothing
        Return vm.Elements("Nic").Select(Function(n) New vmGuestNic With {.Name = n.@Name, .NetworkName = n.@NetworkName}).ToList
    End Function
End Class
