' Stand-in for the maker's FGGeneral library, which can't be had: the remote interface of the
' Evtelin Security Server, with only the members that NSmonCred calls.
Public Interface ISyslogServerManager
    Function getDeviceSettingsByDeviceType(ByVal DeviceType As Devicetype) As List(Of DeviceSettings)
    Function WMIQuery(ByVal IPAddress As String, ByVal Query As String) As DataSet
    Function WMIQueryByDeviceID(ByVal DeviceID As String, ByVal Query As String) As DataSet
    Function PowerShellQuery(ByVal IPAddress As String, ByVal Command As String, ByVal Parameters As Object, ByVal CredentialName As String) As DataSetData
    Function Add_Tag(ByVal TagName As String, ByVal Description As String) As ActionResult
    Sub get_Windows_Assets()
    Function get_Asset_HW_Computersystem(ByVal DeviceID As String) As Asset_HW_ComputerSystem
    Function get_Asset_HW_PhysicalDiskAsList(ByVal DeviceID As String) As List(Of Asset_HW_PhysicalDisk)
    Function get_Asset_HW_LogicalDisk(ByVal DeviceID As String) As List(Of Asset_HW_LogicalDisk)
    Function get_Asset_HW_ProcessorsAsList(ByVal DeviceID As String) As List(Of Asset_HW_Processor)
    Function get_Asset_SW_FeatureRolesAsList(ByVal DeviceID As String) As List(Of Asset_SW_FeatureRole)
    Function get_Asset_NET_IPv4RouteList(ByVal DeviceID As String) As List(Of Asset_NET_RouteIPv4)
    Function vm_checkIfExistInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As VMActionResult
    Function vm_getInfrastructureDeviceByDeviceID(ByVal DeviceID As String) As vmInfrastructureDevice
    Function get_Asset_HW_VirtualDeviceNicsAsList(ByVal vmInfrastructureID As String, ByVal vmInstanceUUID As String) As List(Of vmGuestNic)
    Sub PutReportToSchedule(ByVal Schedule As ScheduleSettings)
End Interface
