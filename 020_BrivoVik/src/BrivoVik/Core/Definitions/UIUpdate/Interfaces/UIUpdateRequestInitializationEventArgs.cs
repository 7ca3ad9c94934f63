/*
 * Event data for setting up UI updates: the control that sent it, an ID, and the database requests
 * to run. All three are set once in the constructor.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Interfaces
{
    public class UIUpdateRequestInitializationEventArgs: EventArgs
    {
        public DatabaseRequest[] DatabaseRequests { get;  } 
        public IUIUpdateControl Sender { get;  }

        public Guid Id { get; }

        public UIUpdateRequestInitializationEventArgs(IUIUpdateControl sender, Guid id, DatabaseRequest [] databaseRequests)
        {
            Sender = sender;
            Id = id;
            // The array is stored as given, not copied.
            DatabaseRequests = databaseRequests;
        }
    }
}
