''' <summary>
''' The connection-setting keys under which one endpoint of a protocol keeps its host, port,
''' user name, password and FTP folder. The first endpoint uses the plain keys ("Host", "Port"),
''' endpoint n (from 2 on) the same keys followed by " n".
''' </summary>
Public Class SocketConnectionDefinition
    Public Property IPAddressKey As String
    Public Property PortKey As String
    Public Property UserNameKey As String
    Public Property PasswordKey As String
    Public Property FtpDirectoryKey As String

    Public Sub New(anEndPointIndex As Integer)
        Dim lSuffix As String = If(anEndPointIndex = 0, "", " " & (anEndPointIndex + 1).ToString())
        IPAddressKey = "Host" & lSuffix
        PortKey = "Port" & lSuffix
        UserNameKey = "Username" & lSuffix
        PasswordKey = "Password" & lSuffix
        FtpDirectoryKey = "FTP Directory" & lSuffix
    End Sub
End Class
