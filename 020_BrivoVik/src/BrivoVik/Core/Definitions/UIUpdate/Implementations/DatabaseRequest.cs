/*
 * Holds one database request: its request type, the item IDs, the requesting control and an
 * optional routing Guid. Clone gives a copy whose ID array is separate from the original's.
 */
using BrivoVik.Core.Definitions.Enums;
using System;
using System.Linq;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations
{
    public class DatabaseRequest
    {
        private string[] myIDs;
        private eDatabaseRequestType myDatabaseRequestType;
        private Guid myControlID;
        /// <summary>
        /// Set only by the four-argument constructor; the three-argument constructor leaves it
        /// Guid.Empty.
        /// </summary>
        public Guid RoutingId { get; } = Guid.Empty;
        public eDatabaseRequestType DatabaseRequestType
        {
            get
            {
                return myDatabaseRequestType;
            }
        }

        public string[] IDs
        {
            get
            {
                // This returns the same array passed to the constructor, so any change made
                // through it is seen by every holder of the request.
                return myIDs;
            }
        }

        public Guid ControlID
        {
            get
            {
                return myControlID;
            }
        }

        public DatabaseRequest(eDatabaseRequestType aDatabaseRequestType, string[] anIDs, Guid aControlID)
        {
            myIDs = anIDs;
            myDatabaseRequestType = aDatabaseRequestType;
            myControlID = aControlID;
        }

        public DatabaseRequest(eDatabaseRequestType aDatabaseRequestType, string[] anIDs, Guid aControlID, Guid rountingId)
        {
            RoutingId = rountingId;
            myIDs = anIDs;
            myDatabaseRequestType = aDatabaseRequestType;
            myControlID = aControlID;
        }

        public DatabaseRequest Clone()
        {
            // ToArray builds a new array, so the clone's IDs can change without touching this
            // request. It throws ArgumentNullException if the request was built with a null array.
            return new DatabaseRequest(myDatabaseRequestType, myIDs.ToArray(), myControlID, this.RoutingId);
        }
    }
}
