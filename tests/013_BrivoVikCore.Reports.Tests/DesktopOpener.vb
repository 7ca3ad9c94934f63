Imports System.IO

''' <summary>
''' The desktop's opener (xdg-open) as the tests meet it: a script put first on PATH that writes
''' down each file the program hands it, so nothing opens while the report path goes on.
''' </summary>
Public Module DesktopOpener

    Private myLog As String

    ''' <summary>
    ''' Puts the script on PATH (once a process) and returns the file it writes to.
    ''' </summary>
    Public Function Install() As String
        If myLog IsNot Nothing Then Return myLog
        Dim lFolder As String = Path.Combine(Path.GetTempPath(), "BrivoVikOpener", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lFolder)
        Dim lScript As String = Path.Combine(lFolder, "xdg-open")
        File.WriteAllText(lScript, "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Path.Combine(lFolder, "opened") & """" & vbLf)
        Diagnostics.Process.Start("chmod", "+x """ & lScript & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", lFolder & ":" & Environment.GetEnvironmentVariable("PATH"))
        myLog = Path.Combine(lFolder, "opened")
        Return myLog
    End Function

    ''' <summary>
    ''' Whether the opener was handed the file, within ten seconds (it runs beside the program).
    ''' </summary>
    Public Function WasOpened(aFile As String) As Boolean
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(10)
        Do
            If File.Exists(myLog) AndAlso File.ReadAllLines(myLog).Contains(aFile) Then Return True
            Threading.Thread.Sleep(100)
        Loop While DateTime.Now < lDeadline
        Return False
    End Function

End Module
