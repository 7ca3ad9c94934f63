' Opens a SQLite database through Entity Framework Core and gives the rest of the program its
' tables through the IBrivoVikContext interface. The connection string passed to the constructor
' is kept until EF Core asks the context to configure itself. At that point the SQLite provider
' and a replacement query preprocessor are registered. Model building then applies the entities'
' primary key attributes before any table set is queried. Each DbSet property is both the EF Core
' table and the interface member, so code that holds only the interface works on the same sets.
Imports BrivoVik.DAL
Imports Microsoft.EntityFrameworkCore

''' <summary>
''' Entity Framework Core context over a local SQLite database, exposed through IBrivoVikContext
''' so callers can reach the tables through the interface.
''' </summary>
Public Class BrivoVikContext_Local
    Inherits DbContext
    Implements IBrivoVikContext

    ''' <summary>
    ''' Kept rather than applied in the constructor because EF Core only accepts provider settings
    ''' during OnConfiguring.
    ''' </summary>
    Private _connectionString As String

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Protected Overrides Sub OnConfiguring(optionsBuilder As DbContextOptionsBuilder)
        MyBase.OnConfiguring(optionsBuilder)
        ' Runs after the base call so that SQLite is set as the provider on the same builder; no
        ' other provider is configured, since the constructor supplies no DbContextOptions.
        optionsBuilder.UseSqlite(_connectionString)
        ' Replaces EF Core's own query translation preprocessor factory with the Visual Basic one,
        ' so every LINQ query from this context passes through that type before translation.
        optionsBuilder.ReplaceService(Of Query.IQueryTranslationPreprocessorFactory, VisualBasicQueryTranslationPreprocessorFactory)()
    End Sub

    ''' <summary>
    ''' EF Core 3.1 does not read the entities' [PrimaryKey] attribute, so the keys it names are set
    ''' up here.
    ''' </summary>
    Protected Overrides Sub OnModelCreating(modelBuilder As ModelBuilder)
        MyBase.OnModelCreating(modelBuilder)
        ' Runs after the base call so the keys are added on top of the default conventions.
        modelBuilder.ApplyPrimaryKeyAttributes()
    End Sub
    ''' <summary>
    ''' EF Core finds each table set through these public DbSet properties and fills them in when
    ''' the context is created.
    ''' </summary>
    Public Property CategoryTables As DbSet(Of Entities.CategoryTable) Implements IBrivoVikContext.CategoryTables
    Public Property CompetitorTables As DbSet(Of Entities.CompetitorTable) Implements IBrivoVikContext.CompetitorTables
    Public Property DatabaseInfoes As DbSet(Of Entities.DatabaseInfo) Implements IBrivoVikContext.DatabaseInfoes
    Public Property DriverTables As DbSet(Of Entities.DriverTable) Implements IBrivoVikContext.DriverTables
    Public Property EventTables As DbSet(Of Entities.EventTable) Implements IBrivoVikContext.EventTables
    Public Property LapSectorTables As DbSet(Of Entities.LapSectorTable) Implements IBrivoVikContext.LapSectorTables
    Public Property LapTables As DbSet(Of Entities.LapTable) Implements IBrivoVikContext.LapTables
    Public Property PitStopTables As DbSet(Of Entities.PitStopTable) Implements IBrivoVikContext.PitStopTables
    Public Property RawMessagesTables As DbSet(Of Entities.RawMessagesTable) Implements IBrivoVikContext.RawMessagesTables
    Public Property SessionResultsTables As DbSet(Of Entities.SessionResultsTable) Implements IBrivoVikContext.SessionResultsTables
    Public Property SessionTables As DbSet(Of Entities.SessionTable) Implements IBrivoVikContext.SessionTables
    Public Property SpeedTrapTables As DbSet(Of Entities.SpeedTrapTable) Implements IBrivoVikContext.SpeedTrapTables
    Public Property Stints As DbSet(Of Entities.Stint) Implements IBrivoVikContext.Stints
    Public Property TrackSectorTables As DbSet(Of Entities.TrackSectorTable) Implements IBrivoVikContext.TrackSectorTables
    Public Property TrackLoopTables As DbSet(Of Entities.TrackLoopTable) Implements IBrivoVikContext.TrackLoopTables
    Public Property TrackTables As DbSet(Of Entities.TrackTable) Implements IBrivoVikContext.TrackTables
    Public Property RaceControlMessagesTable As DbSet(Of Entities.RaceControlMessagesTable) Implements IBrivoVikContext.RaceControlMessagesTable
    Public Property TLWsTables As DbSet(Of Entities.TLWsTable) Implements IBrivoVikContext.TLWsTables
    Public Property YellowFlagSegmentsTable As DbSet(Of Entities.YellowFlagSegmentsTable) Implements IBrivoVikContext.YellowFlagSegmentsTable
    Public Property StintTyres As DbSet(Of Entities.StintTyre) Implements IBrivoVikContext.StintTyres
    Public Property SessionNotes As DbSet(Of Entities.SessionNote) Implements IBrivoVikContext.SessionNotes
    Public Property DbContextObject As DbContext Implements IBrivoVikContext.DbContextObject
        Get
            ' Returns this same context, so callers holding only the interface can reach DbContext
            ' members such as SaveChanges or Database.
            Return Me
        End Get
        Set(value As DbContext)
        End Set
    End Property

    Public Property CarTrackGpsPoints As DbSet(Of Entities.CarTrackGpsPoint) Implements IBrivoVikContext.CarTrackGpsPoints
    Public Property LapNumericTagTables As DbSet(Of Entities.LapNumericTag) Implements IBrivoVikContext.LapNumericTagTables
    Public Property StintNumericTags As DbSet(Of Entities.StintNumericTag) Implements IBrivoVikContext.StintNumericTags
End Class
