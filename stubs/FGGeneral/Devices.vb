' Stand-in for the maker's FGGeneral library, which can't be had: devices and the results that
' the server hands back.
Public Enum Devicetype
    Windows
End Enum

Public Enum DeviceStatus
    Active
    Inactive
End Enum

<Serializable>
Public Class DeviceSettings
    Public DeviceID As String
    Public HostName As String
    Public IPAddress As String
    Public Status As DeviceStatus
    Public SoftwareVersion As String
    ''' <summary>Name of the monitor credential assigned to the device; empty when none is.</summary>
    Public MonitorCredential As String
End Class

<Serializable>
Public Class DeviceSettingsCollection
    Inherits List(Of DeviceSettings)
End Class

<Serializable>
Public Class EventActionCollection
End Class

<Serializable>
Public Class ActionResult
    Public Status As Boolean
    Public StatusText As String
End Class

<Serializable>
Public Class VMActionResult
    Inherits ActionResult
End Class

<Serializable>
Public Class DataSetData
    Inherits ActionResult
    Public Data As DataSet
End Class
