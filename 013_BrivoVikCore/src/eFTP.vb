''' <summary>
''' The FTP library that FtpInterface picked for the connection.
''' </summary>
Public Enum eFTP
    FluentFTP
    DotNetFTP
    WinSCPFTP
End Enum
