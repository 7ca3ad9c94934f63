' Describes one track sector and builds INSERT and UPDATE commands on TrackSectorTable for SQL
' Server and SQLite. A sector is given by name, length, start offset, start and end timeline,
' index, type, and the BlockBestOnInLap and BlockBestOnOutLap flags. Rows are identified by
' TrackID together with SectorName; the update matches on both and rewrites the other eight
' columns. The base constructor receives only the sector name, so equal sector names on different
' tracks give the base the same key. The commands come back with no connection attached.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_TrackSectorMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

    ''' <summary>
    ''' TrackID and mySectorName together pick the row in the update, and the update never changes
    ''' either of them.
    ''' </summary>
    Private myTrackID As String
    Private mySectorName As String
    Private mySectorLength As Double
    Private mySectorStartOffset As Double
    ''' <summary>
    ''' These two fields are sent to the columns SectorStartTimeline and SectorEndTimeline through
    ''' parameters of those names. Renaming a field leaves the SQL untouched, but renaming a
    ''' parameter means changing both the SQL text and its AddWithValue call.
    ''' </summary>
    Private myStartTimeline As String
    Private myEndTimeline As String
    ''' <summary>
    ''' The index and type are Integers and are sent as int, and the SQL gives them no fixed range.
    ''' </summary>
    Private mySectorIndex As Integer
    Private mySectorType As Integer
    ''' <summary>
    ''' The Booleans go to SQL Server as bit and to SQLite as the integers 1 or 0.
    ''' </summary>
    Private myBlockBestOnInLap As Boolean
    Private myBlockBestOnOutLap As Boolean

    ''' <summary>
    ''' All ten values are stored as given, with no checks; the end-timeline argument is named
    ''' anEndTimeline.
    ''' </summary>
    Public Sub New(aTrackID As String, aSectorName As String, aSectorLength As Double, aSectorStartOffset As Double, aStartTimeline As String, anEndTimeline As String, aSectorIndex As Integer, aSectorType As Integer, aBlockBestOnInLap As Boolean, aBlockBestOnOutLap As Boolean)
        ' Only the sector name is the base key, without the track ID.
        MyBase.New(aSectorName)

        myTrackID = aTrackID
        mySectorName = aSectorName
        mySectorLength = aSectorLength
        mySectorStartOffset = aSectorStartOffset
        myStartTimeline = aStartTimeline
        myEndTimeline = anEndTimeline
        mySectorIndex = aSectorIndex
        mySectorType = aSectorType
        myBlockBestOnInLap = aBlockBestOnInLap
        myBlockBestOnOutLap = aBlockBestOnOutLap
    End Sub


    ''' <summary>
    ''' There are ten columns and ten placeholders in the same order, and TrackID sits fourth in
    ''' both lists, after the start offset.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aCommand As SqlCommand = New SqlCommand("INSERT INTO TrackSectorTable (SectorName, SectorLength, SectorStartOffset, TrackID, SectorStartTimeline, SectorEndTimeline, SectorIndex, SectorType, BlockBestOnInLap, BlockBestOnOutLap) VALUES (@SectorName, @SectorLength, @SectorStartOffset, @TrackID, @SectorStartTimeline, @SectorEndTimeline, @SectorIndex, @SectorType, @BlockBestOnInLap, @BlockBestOnOutLap)")
        aCommand.Parameters.AddWithValue("@SectorName", Me.mySectorName)
        aCommand.Parameters.AddWithValue("@SectorLength", Me.mySectorLength)
        aCommand.Parameters.AddWithValue("@SectorStartOffset", Me.mySectorStartOffset)
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@SectorStartTimeline", Me.myStartTimeline)
        aCommand.Parameters.AddWithValue("@SectorEndTimeline", Me.myEndTimeline)
        aCommand.Parameters.AddWithValue("@SectorIndex", Me.mySectorIndex)
        aCommand.Parameters.AddWithValue("@SectorType", Me.mySectorType)
        aCommand.Parameters.AddWithValue("@BlockBestOnInLap", Me.myBlockBestOnInLap)
        aCommand.Parameters.AddWithValue("@BlockBestOnOutLap", Me.myBlockBestOnOutLap)
        Return aCommand
    End Function

    ''' <summary>
    ''' This is the same SQL as the SQL Server insert, bound by name through Microsoft.Data.Sqlite.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aCommand As SqliteCommand = New SqliteCommand("INSERT INTO TrackSectorTable (SectorName, SectorLength, SectorStartOffset, TrackID, SectorStartTimeline, SectorEndTimeline, SectorIndex, SectorType, BlockBestOnInLap, BlockBestOnOutLap) VALUES (@SectorName, @SectorLength, @SectorStartOffset, @TrackID, @SectorStartTimeline, @SectorEndTimeline, @SectorIndex, @SectorType, @BlockBestOnInLap, @BlockBestOnOutLap)")
        aCommand.Parameters.AddWithValue("@SectorName", Me.mySectorName)
        aCommand.Parameters.AddWithValue("@SectorLength", Me.mySectorLength)
        aCommand.Parameters.AddWithValue("@SectorStartOffset", Me.mySectorStartOffset)
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@SectorStartTimeline", Me.myStartTimeline)
        aCommand.Parameters.AddWithValue("@SectorEndTimeline", Me.myEndTimeline)
        aCommand.Parameters.AddWithValue("@SectorIndex", Me.mySectorIndex)
        aCommand.Parameters.AddWithValue("@SectorType", Me.mySectorType)
        aCommand.Parameters.AddWithValue("@BlockBestOnInLap", Me.myBlockBestOnInLap)
        aCommand.Parameters.AddWithValue("@BlockBestOnOutLap", Me.myBlockBestOnOutLap)
        Return aCommand
    End Function

    ''' <summary>
    ''' All ten parameters are added, though SectorName and TrackID appear only in the WHERE clause.
    ''' A sector's name or track cannot change here, since a changed name matches another row or
    ''' none, leaving zero rows affected.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim aCommand As SqlCommand = New SqlCommand("UPDATE TrackSectorTable SET SectorLength=@SectorLength, SectorStartOffset=@SectorStartOffset, SectorStartTimeline=@SectorStartTimeline, SectorEndTimeline=@SectorEndTimeline, SectorIndex=@SectorIndex, SectorType=@SectorType , BlockBestOnInLap=@BlockBestOnInLap, BlockBestOnOutLap=@BlockBestOnOutLap WHERE (TrackID=@TrackID AND SectorName=@SectorName) ")
        aCommand.Parameters.AddWithValue("@SectorName", Me.mySectorName)
        aCommand.Parameters.AddWithValue("@SectorLength", Me.mySectorLength)
        aCommand.Parameters.AddWithValue("@SectorStartOffset", Me.mySectorStartOffset)
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@SectorStartTimeline", Me.myStartTimeline)
        aCommand.Parameters.AddWithValue("@SectorEndTimeline", Me.myEndTimeline)
        aCommand.Parameters.AddWithValue("@SectorIndex", Me.mySectorIndex)
        aCommand.Parameters.AddWithValue("@SectorType", Me.mySectorType)
        aCommand.Parameters.AddWithValue("@BlockBestOnInLap", Me.myBlockBestOnInLap)
        aCommand.Parameters.AddWithValue("@BlockBestOnOutLap", Me.myBlockBestOnOutLap)
        Return aCommand
    End Function

    ''' <summary>
    ''' This mirrors the SQL Server update, and the SQL parser ignores the space before the comma
    ''' after SectorType.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim aCommand As SqliteCommand = New SqliteCommand("UPDATE TrackSectorTable SET SectorLength=@SectorLength, SectorStartOffset=@SectorStartOffset, SectorStartTimeline=@SectorStartTimeline, SectorEndTimeline=@SectorEndTimeline, SectorIndex=@SectorIndex, SectorType=@SectorType , BlockBestOnInLap=@BlockBestOnInLap, BlockBestOnOutLap=@BlockBestOnOutLap WHERE (TrackID=@TrackID AND SectorName=@SectorName) ")
        aCommand.Parameters.AddWithValue("@SectorName", Me.mySectorName)
        aCommand.Parameters.AddWithValue("@SectorLength", Me.mySectorLength)
        aCommand.Parameters.AddWithValue("@SectorStartOffset", Me.mySectorStartOffset)
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@SectorStartTimeline", Me.myStartTimeline)
        aCommand.Parameters.AddWithValue("@SectorEndTimeline", Me.myEndTimeline)
        aCommand.Parameters.AddWithValue("@SectorIndex", Me.mySectorIndex)
        aCommand.Parameters.AddWithValue("@SectorType", Me.mySectorType)
        aCommand.Parameters.AddWithValue("@BlockBestOnInLap", Me.myBlockBestOnInLap)
        aCommand.Parameters.AddWithValue("@BlockBestOnOutLap", Me.myBlockBestOnOutLap)
        Return aCommand
    End Function
End Class
