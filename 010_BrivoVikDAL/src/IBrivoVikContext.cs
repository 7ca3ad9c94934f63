/*
 * Abstracts the database context: callers reach each table through a typed DbSet and the
 * underlying DbContext through DbContextObject. Extending IDisposable lets a caller release the
 * context with a using block.
 */
using System;
using BrivoVik.DAL.Entities;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL
{
    public interface IBrivoVikContext : IDisposable
    {
        /// <summary>
        /// Each set queries and tracks one entity type; tracked changes are written only when
        /// SaveChanges runs on the context.
        /// </summary>
        DbSet<CategoryTable> CategoryTables { get; set; }
        DbSet<CompetitorTable> CompetitorTables { get; set; }
        DbSet<DatabaseInfo> DatabaseInfoes { get; set; }
        DbSet<DriverTable> DriverTables { get; set; }
        DbSet<EventTable> EventTables { get; set; }
        DbSet<LapSectorTable> LapSectorTables { get; set; }
        DbSet<LapTable> LapTables { get; set; }
        DbSet<LapNumericTag> LapNumericTagTables { get; set; }
        DbSet<PitStopTable> PitStopTables { get; set; }
        DbSet<RawMessagesTable> RawMessagesTables { get; set; }
        DbSet<SessionTable> SessionTables { get; set; }
        DbSet<SpeedTrapTable> SpeedTrapTables { get; set; }
        DbSet<Stint> Stints { get; set; }
        DbSet<StintNumericTag> StintNumericTags { get; set; }
        DbSet<TrackSectorTable> TrackSectorTables { get; set; }
        DbSet<TrackLoopTable> TrackLoopTables { get; set; }
        DbSet<TrackTable> TrackTables { get; set; }
        DbSet<SessionResultsTable> SessionResultsTables { get; set; }
        DbSet<RaceControlMessagesTable> RaceControlMessagesTable { get; set; }
        DbSet<TLWsTable> TLWsTables { get; set; }
        DbSet<YellowFlagSegmentsTable> YellowFlagSegmentsTable { get; set; }
        DbSet<StintTyre> StintTyres { get; set; }
        DbSet<SessionNote> SessionNotes { get; set; }
        DbSet<CarTrackGpsPoint> CarTrackGpsPoints { get; set; }
        
        /// <summary>
        /// Gives access to context members the interface lacks, such as SaveChanges, Database and
        /// transactions.
        /// </summary>
        DbContext DbContextObject { get; set; }
    }
}
