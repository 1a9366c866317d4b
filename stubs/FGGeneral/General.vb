' Stand-in for the maker's FGGeneral library, which can't be had: the helpers that NSmonCred
' calls unqualified, and its HTML report frame.
Public Module General
    Public Function CalcBytesToGBytes(ByVal Bytes As Long) As Double
        Return Bytes / 1024 / 1024 / 1024
    End Function

    ''' <summary>Dotted IPv4 text to its 32-bit number, first octet highest.</summary>
    Public Function INET_ATON(ByVal IPAddress As String) As Long
        Dim Number As Long = 0
        For Each Octet As String In IPAddress.Split("."c)
            Number = Number * 256 + CLng(Octet)
        Next
        Return Number
    End Function

    Public Function INET_NTOA(ByVal Number As Long) As String
        Return ((Number >> 24) And 255) & "." & ((Number >> 16) And 255) & "." & ((Number >> 8) And 255) & "." & (Number And 255)
    End Function
End Module

Public Class BootstrapReport
    Public Shared Function CreateBootstrapReportHeader() As String
        Return "<!DOCTYPE html>" & vbCrLf & "<html><head><meta charset=""utf-8"">" &
            "<link rel=""stylesheet"" href=""https://maxcdn.bootstrapcdn.com/bootstrap/3.3.7/css/bootstrap.min.css"">" &
            "</head><body><div class=""container"">" & vbCrLf
    End Function

    Public Shared Function CreateBootstrapReportFooter() As String
        Return "</div></body></html>" & vbCrLf
    End Function
End Class
