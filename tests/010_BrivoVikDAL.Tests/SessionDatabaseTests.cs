/*
 * Checks that session, driver and lap rows written through an EF Core context to a SQLite file are
 * read back intact, and that the driver table refuses a second row with the same key. Each test
 * writes with one context and then reads or retries with a second one. That way values come from
 * the file, not from the first context's tracked entities. Every test instance works on its own
 * file, which Dispose deletes when the test ends.
 */
using System;
using System.IO;
using System.Linq;
using BrivoVik.DAL;
using BrivoVik.DAL.Entities;
using Microsoft.EntityFrameworkCore;
using Xunit;

namespace BrivoVik.DAL.Tests
{
    public class SessionDatabaseTests : IDisposable
    {
        /// <summary>Opened like the program's BrivoVikContext_Local: SQLite file, keys from [PrimaryKey].</summary>
        private class SessionContext : DbContext
        {
            private readonly string _connectionString;
            public SessionContext(string connectionString) { _connectionString = connectionString; }
            /// <summary>
            /// OnConfiguring runs when the context first needs its options, which is after the
            /// constructor has stored the connection string.
            /// </summary>
            protected override void OnConfiguring(DbContextOptionsBuilder optionsBuilder) => optionsBuilder.UseSqlite(_connectionString);
            protected override void OnModelCreating(ModelBuilder modelBuilder) => modelBuilder.ApplyPrimaryKeyAttributes();
            public DbSet<SessionTable> SessionTables { get; set; }
            public DbSet<DriverTable> DriverTables { get; set; }
            public DbSet<LapTable> LapTables { get; set; }
        }

        /// <summary>
        /// xUnit creates a new instance of the class for each test, so the GUID gives every test
        /// its own database file.
        /// </summary>
        private readonly string _file = Path.Combine(Path.GetTempPath(), "dal010_" + Guid.NewGuid().ToString("N") + ".db");

        private SessionContext Open() => new SessionContext("Data Source=" + _file);

        public void Dispose()
        {
            if (File.Exists(_file)) File.Delete(_file);
        }

        [Fact]
        public void SessionSavedToSqliteFileIsReadBackWithItsLapsAndDrivers()
        {
            var sessionId = Guid.NewGuid().ToString();
            using (var db = Open())
            {
                // The file is new, so EnsureCreated builds the schema for the three DbSets before
                // any row is added.
                db.Database.EnsureCreated();
                db.SessionTables.Add(new SessionTable { ID = sessionId, SessionName = "Race 1", SessionStartTime = new DateTime(2024, 5, 26, 12, 0, 0) });
                db.DriverTables.Add(new DriverTable { SessionID = sessionId, CarID = "7", DriverID = "d1", Categorisation = "Gold", LastName = "Smith" });
                db.LapTables.Add(new LapTable { LapID = "L1", SessionID = sessionId, CarID = "7", Laptime = 91.25, LapNumber = 1, StintID = Guid.NewGuid(), EnabledForCalculations = true });
                db.SaveChanges();
            }
            using (var db = Open())
            {
                var session = db.SessionTables.Single(x => x.ID == sessionId);
                Assert.Equal("Race 1", session.SessionName);
                // The start time must come through the write to SQLite and the read back
                // unchanged.
                Assert.Equal(new DateTime(2024, 5, 26, 12, 0, 0), session.SessionStartTime);
                Assert.Equal("Smith", db.DriverTables.Single(x => x.SessionID == sessionId && x.CarID == "7").LastName);
                var lap = db.LapTables.Single(x => x.SessionID == sessionId);
                Assert.Equal(91.25, lap.Laptime);
                Assert.True(lap.EnabledForCalculations);
            }
        }

        [Fact]
        public void DriverMayHoldOneRowPerCategorisationButNotTwoWithTheSameKey()
        {
            using (var db = Open())
            {
                db.Database.EnsureCreated();
                db.DriverTables.Add(new DriverTable { SessionID = "s", CarID = "7", DriverID = "d1", Categorisation = "Gold" });
                // This row differs from the first only in Categorisation, and both rows are saved.
                db.DriverTables.Add(new DriverTable { SessionID = "s", CarID = "7", DriverID = "d1", Categorisation = "Silver" });
                db.SaveChanges();
            }
            using (var db = Open())
            {
                Assert.Equal(2, db.DriverTables.Count());
                // This row repeats the first row's key. The fresh context does not track the
                // stored row, so Add succeeds, and the clash only shows up as a DbUpdateException
                // when SQLite rejects the insert.
                db.DriverTables.Add(new DriverTable { SessionID = "s", CarID = "7", DriverID = "d1", Categorisation = "Gold" });
                Assert.Throws<DbUpdateException>(() => db.SaveChanges());
            }
        }
    }
}
