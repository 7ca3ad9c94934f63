' Describes one loop on a track, by name, start offset, index and type, and builds INSERT and
' UPDATE commands on TrackLoopTable for SQL Server and SQLite. A row is identified by TrackID
' together with LoopName; the update matches on both and rewrites only the offset, index and type.
' The base constructor receives the loop name alone. Two loops that share a name on different
' tracks therefore hand the base the same key.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_TrackLoopMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

    ''' <summary>
    ''' TrackID is not passed to the base; it serves only as a column value and as half of the row
    ''' match in the UPDATE.
    ''' </summary>
    Private myTrackID As String
    Private myLoopName As String
    Private myLoopStartOffset As Double
    Private myLoopIndex As Integer
    Private myLoopType As Integer

    Public Sub New(aTrackID As String, aLoopName As String, aLoopStartOffset As Double, aLoopIndex As Integer, aLoopType As Integer)
        ' Only aLoopName is given as the key, without the track ID.
        MyBase.new(aLoopName)

        myTrackID = aTrackID
        myLoopName = aLoopName
        myLoopStartOffset = aLoopStartOffset
        myLoopIndex = aLoopIndex
        myLoopType = aLoopType
    End Sub


    ''' <summary>
    ''' The column order here differs from the field order. What must line up is the column list
    ''' against the VALUES list, since the parameters bind by name.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aCommand As SqlCommand = New SqlCommand("INSERT INTO TrackLoopTable (LoopName, LoopStartOffset, TrackID, LoopIndex, LoopType) VALUES (@LoopName, @LoopStartOffset, @TrackID, @LoopIndex, @LoopType)")
        aCommand.Parameters.AddWithValue("@LoopName", Me.myLoopName)
        aCommand.Parameters.AddWithValue("@LoopStartOffset", Me.myLoopStartOffset)
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@LoopIndex", Me.myLoopIndex)
        aCommand.Parameters.AddWithValue("@LoopType", Me.myLoopType)
        Return aCommand
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aCommand As SqliteCommand = New SqliteCommand("INSERT INTO TrackLoopTable (LoopName, LoopStartOffset, TrackID, LoopIndex, LoopType) VALUES (@LoopName, @LoopStartOffset, @TrackID, @LoopIndex, @LoopType)")
        aCommand.Parameters.AddWithValue("@LoopName", Me.myLoopName)
        aCommand.Parameters.AddWithValue("@LoopStartOffset", Me.myLoopStartOffset)
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@LoopIndex", Me.myLoopIndex)
        aCommand.Parameters.AddWithValue("@LoopType", Me.myLoopType)
        Return aCommand
    End Function


    ''' <summary>
    ''' LoopName and TrackID are the match keys and are never set, so a loop cannot be renamed this
    ''' way. A changed name matches a different row or none, and zero rows affected leaves the table
    ''' unchanged.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim aCommand As SqlCommand = New SqlCommand("UPDATE TrackLoopTable SET LoopStartOffset=@LoopStartOffset, LoopIndex=@LoopIndex, LoopType=@LoopType WHERE (TrackID=@TrackID AND LoopName=@LoopName) ")
        aCommand.Parameters.AddWithValue("@LoopName", Me.myLoopName)
        aCommand.Parameters.AddWithValue("@LoopStartOffset", Me.myLoopStartOffset)
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@LoopIndex", Me.myLoopIndex)
        aCommand.Parameters.AddWithValue("@LoopType", Me.myLoopType)
        Return aCommand
    End Function

    ''' <summary>
    ''' The text and parameters are the same as in the SQL Server update, and the trailing space in
    ''' the SQL has no effect.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim aCommand As SqliteCommand = New SqliteCommand("UPDATE TrackLoopTable SET LoopStartOffset=@LoopStartOffset, LoopIndex=@LoopIndex, LoopType=@LoopType WHERE (TrackID=@TrackID AND LoopName=@LoopName) ")
        aCommand.Parameters.AddWithValue("@LoopName", Me.myLoopName)
        aCommand.Parameters.AddWithValue("@LoopStartOffset", Me.myLoopStartOffset)
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@LoopIndex", Me.myLoopIndex)
        aCommand.Parameters.AddWithValue("@LoopType", Me.myLoopType)
        Return aCommand
    End Function
End Class
