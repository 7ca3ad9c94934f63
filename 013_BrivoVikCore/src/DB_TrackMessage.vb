' Describes one track, by ID, name, length, pit start/finish text and corner count, and builds
' INSERT and UPDATE commands on TrackTable for SQL Server and SQLite. The track ID is the key in
' both places: it goes to the base constructor and is the only WHERE match in the update, so the
' base key and the row key agree. Every command is returned without a connection, and the caller
' attaches one and executes it.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_TrackMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

    ''' <summary>
    ''' myTrackID is written once in the constructor and never changed, so every command from one
    ''' instance targets the same row.
    ''' </summary>
    Private myTrackID As String
    Private myTrackName As String
    ''' <summary>
    ''' Length is a Double and is sent to SQL Server as float; the corner count below goes as int.
    ''' </summary>
    Private myTrackLength As Double
    Private myPitStartFinish As String
    Private myNumberOfCorners As Integer

    ''' <summary>
    ''' Every argument is stored as given, with no checks, and the track ID is passed unchanged to
    ''' both the base and the commands.
    ''' </summary>
    Public Sub New(aTrackID As String, aTrackName As String, aTrackLength As Double, aPitStartFinish As String, aNumberOfCorners As Integer)
        ' The base key is the track ID, the same value the UPDATE uses as its sole match.
        MyBase.New(aTrackID)

        myTrackID = aTrackID
        myTrackName = aTrackName
        myTrackLength = aTrackLength
        myPitStartFinish = aPitStartFinish
        myNumberOfCorners = aNumberOfCorners
    End Sub

    ''' <summary>
    ''' The columns and the VALUES placeholders are listed in the same order as the fields, five
    ''' each.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aCommand As SqlCommand = New SqlCommand("INSERT INTO TrackTable (TrackID, TrackName, TrackLength, PitStartFinish, NumberOfCorners) VALUES (@TrackID, @TrackName, @TrackLength, @PitStartFinish, @NumberOfCorners)")
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@TrackName", Me.myTrackName)
        aCommand.Parameters.AddWithValue("@TrackLength", Me.myTrackLength)
        aCommand.Parameters.AddWithValue("@PitStartFinish", Me.myPitStartFinish)
        aCommand.Parameters.AddWithValue("@NumberOfCorners", Me.myNumberOfCorners)
        Return aCommand
    End Function

    ''' <summary>
    ''' Every field except TrackID is rewritten, and TrackID stays the match key; if no row matches,
    ''' zero rows change and nothing is inserted.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim aCommand As SqlCommand = New SqlCommand("UPDATE TrackTable SET TrackName=@TrackName, TrackLength=@TrackLength, PitStartFinish=@PitStartFinish, NumberOfCorners=@NumberOfCorners WHERE (TrackID=@TrackID) ")
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@TrackName", Me.myTrackName)
        aCommand.Parameters.AddWithValue("@TrackLength", Me.myTrackLength)
        aCommand.Parameters.AddWithValue("@PitStartFinish", Me.myPitStartFinish)
        aCommand.Parameters.AddWithValue("@NumberOfCorners", Me.myNumberOfCorners)
        Return aCommand
    End Function

    ''' <summary>
    ''' This is the same SQL as the SQL Server insert; Microsoft.Data.Sqlite binds the same @ names.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aCommand As SqliteCommand = New SqliteCommand("INSERT INTO TrackTable (TrackID, TrackName, TrackLength, PitStartFinish, NumberOfCorners) VALUES (@TrackID, @TrackName, @TrackLength, @PitStartFinish, @NumberOfCorners)")
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@TrackName", Me.myTrackName)
        aCommand.Parameters.AddWithValue("@TrackLength", Me.myTrackLength)
        aCommand.Parameters.AddWithValue("@PitStartFinish", Me.myPitStartFinish)
        aCommand.Parameters.AddWithValue("@NumberOfCorners", Me.myNumberOfCorners)
        Return aCommand
    End Function
    ''' <summary>
    ''' This mirrors the SQL Server update; a column added to TrackTable must be added to all four
    ''' methods.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim aCommand As SqliteCommand = New SqliteCommand("UPDATE TrackTable SET TrackName=@TrackName, TrackLength=@TrackLength, PitStartFinish=@PitStartFinish, NumberOfCorners=@NumberOfCorners WHERE (TrackID=@TrackID) ")
        aCommand.Parameters.AddWithValue("@TrackID", Me.myTrackID)
        aCommand.Parameters.AddWithValue("@TrackName", Me.myTrackName)
        aCommand.Parameters.AddWithValue("@TrackLength", Me.myTrackLength)
        aCommand.Parameters.AddWithValue("@PitStartFinish", Me.myPitStartFinish)
        aCommand.Parameters.AddWithValue("@NumberOfCorners", Me.myNumberOfCorners)
        Return aCommand
    End Function
End Class
