' Holds one WebDAV listing entry: its href path and last-modified time, as filled in by the
' client's listing code.
Imports BrivoVik.Core.Definitions.Communication
Public Class HHHWebDavListItem
    Implements BrivoVik.Core.Definitions.Communication.IHHFtpWebDAVListItem

    Public Property FullName As String Implements IHHFtpWebDAVListItem.FullName
    Public Property Modified As Date Implements IHHFtpWebDAVListItem.Modified

End Class
