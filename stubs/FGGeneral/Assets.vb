' Stand-in for the maker's FGGeneral library, which can't be had: the inventory that the server
' stores for a device.
<Serializable>
Public Class Asset_HW_ComputerSystem
    Public deviceID As String
    Public Name As String
    Public Domain As String
    Public DomainRole As Integer
    Public Manufacturer As String
    Public Model As String
    Public PhysicalMemory As Long
End Class

<Serializable>
Public Class Asset_HW_PhysicalDisk
    Public deviceID As String
    Public Name As String
    Public Description As String
    Public Size As Long
    Public SerialNumber As String
End Class

<Serializable>
Public Class Asset_HW_LogicalDisk
    Public deviceID As String
    Public Name As String
    Public Description As String
    Public FileSystem As String
    Public FreeSpace As Long
    Public Totalsize As Long
    Public SerialNumber As String
    Public MediaType As Integer
End Class

<Serializable>
Public Class Asset_HW_Processor
    Public deviceID As String
    Public Name As String
    Public Description As String
    Public DataWidth As Integer
    Public Cores As Integer
    Public ClockSpeed As Integer
End Class

<Serializable>
Public Class Asset_SW_FeatureRole
    Public DeviceID As String
    Public RoleName As String
    Public RoleID As Integer
    Public ParentRoleID As Integer
End Class

<Serializable>
Public Class Asset_NET_RouteIPv4
    Public deviceID As String
    Public Name As String
    Public Destination As Long
    Public Netmask As Long
    Public Gateway As Long
    Public Metric As Integer
End Class

<Serializable>
Public Class vmInfrastructureDevice
    Public vmInfrastructureID As String
    Public vmInstanceUUID As String
    Public vmPath As String
End Class

<Serializable>
Public Class vmGuestNic
    Public Name As String
    Public NetworkName As String
End Class
