' Stand-in for the maker's FGGeneral library, which can't be had: a schedule that the server runs.
Public Enum ScheduleActions
    SetMaintenanceMode
End Enum

Public Enum ScheduleInterval
    Monthly
End Enum

Public Enum ScheduleMonth
    January = 1
    February = 2
    September = 9
End Enum

Public Enum ScheduleDateTimeType
    UTCTime
End Enum

<Serializable>
Public Class MaintenanceModeSettings
    Public Devices As New List(Of String)
    Public DeviceGroups As New List(Of Integer)
    Public MaintenanceTimeRange As Integer
    Public ManualMaintenanceMode As Boolean
End Class

<Serializable>
Public Class ScheduleSettings
    Public Action As ScheduleActions
    Public Description As String
    Public StartdateTime As DateTime
    Public EndDateTime As DateTime
    Public Every As Integer
    Public Interval As ScheduleInterval
    Public Day As Integer
    Public Hour As Integer
    Public Minute As Integer
    Public ScheduleData As New List(Of Object)
    Public ScheduleDatetimeType As ScheduleDateTimeType
    Private Months As New List(Of ScheduleMonth)

    Public Sub AddMonth(ByVal Month As ScheduleMonth)
        If Not Months.Contains(Month) Then Months.Add(Month)
    End Sub
End Class
