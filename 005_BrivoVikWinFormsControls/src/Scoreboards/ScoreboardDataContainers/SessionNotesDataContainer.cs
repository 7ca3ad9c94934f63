/*
 * Holds one session note: its ID, a car, free-text comments and the session time the note belongs
 * to, with car and comments edited as textbox columns. There are two ways to change the car and
 * the comments. The CarID and Comments setters raise SessionNoteChanged with the note and then
 * raise the column event. SetCarID and SetComments update the value and raise only the column
 * event. The note's identity is its Guid, which stays fixed when the car or comments change.
 */
using System.ComponentModel;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.WinFormsControls.Scoreboards;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
{
    /// <summary>
    /// The event data carries the changed note itself, so handlers can read all of its current
    /// values.
    /// </summary>
    public class SessionNoteChangedEventArgs : EventArgs
    {
        public SessionNotesDataContainer SessionNote { get; set;}

        public SessionNoteChangedEventArgs(SessionNotesDataContainer aSessionNote)
        {
            SessionNote = aSessionNote;
        }
    }
    
    public class SessionNotesDataContainer : INotifyColumnChanged, IIdentifiableDataContainer
    {
        public event EventHandler<SessionNoteChangedEventArgs>? SessionNoteChanged;

        /// <summary>
        /// Rebuilds a note from a known ID, car and comments, keeping the given ID rather than
        /// creating a new one.
        /// </summary>
        public SessionNotesDataContainer(Guid aNoteId, string aCarId, string aComments, double aSessionTime)
        {
            _noteId = aNoteId;
            _carId = aCarId;
            _comments = aComments;
            _sessionTime = aSessionTime;
        }

        /// <summary>
        /// Starts a blank note at a session time, with a fresh Guid and an empty car and comments.
        /// </summary>
        public SessionNotesDataContainer(double aSessionTime)
        {
            _noteId = Guid.NewGuid();
            _carId = "";
            _comments = "";
            _sessionTime = aSessionTime;
        }

        [Browsable(false)]
        public Guid NoteId => _noteId;

        /// <summary>
        /// The session time is set at construction; an update of the note from another
        /// client moves it with SetElapsedTime.
        /// </summary>
        public double GetElapsedTime() => _sessionTime;

        public void SetElapsedTime(double aSessionTime) => _sessionTime = aSessionTime;
        
        //Fields
        private Guid _noteId;
        private string _carId;
        private string _comments;
        private double _sessionTime;

        /// <summary>
        /// Gets or sets the car number.
        /// </summary>
        /// <value>The car number.</value>
        [DisplayName("Car #")]
        [ColumnType(eColumnType.Textbox)]
        public string CarID
        {
            get
            {
                return _carId;
            }
            set
            {
                // An equal value returns early, so assigning the same car raises neither event.
                if (_carId == value)
                    return;
                // While the stored car ID equals this fixed marker string, the setter ignores
                // every value; only SetCarID, which has no such check, can replace it.
                if (_carId == "%^&*&^%")
                    return;

                _carId = value;

                // SessionNoteChanged fires before the column event, and it fires only from this
                // setter, never from SetCarID.
                SessionNoteChanged?.Invoke(this, new SessionNoteChangedEventArgs(this));
                RaiseNotifyColumnChangedEvent("CarID");
            }
        }

        /// <summary>
        /// Updates the car and raises only the column event, so SessionNoteChanged handlers are not
        /// told of this change.
        /// </summary>
        public void SetCarID(string aCarId)
        {
            if (aCarId == _carId)
                return;

            _carId = aCarId;
            RaiseNotifyColumnChangedEvent("CarID");
        }

        /// <summary>
        /// Gets the event comments.
        /// </summary>
        /// <value>The event comments.</value>
        [ColumnType(eColumnType.Textbox)]
        public string Comments
        {
            get
            {
                return _comments;
            }
            set
            {
                if( _comments == value )
                    return;
                // Same marker check as in CarID: while the comments hold the marker, the setter
                // ignores assignments, though SetComments can still change them.
                if( _comments == "%^&*&^%")
                    return;

                _comments = value;

                SessionNoteChanged?.Invoke(this, new SessionNoteChangedEventArgs(this));
                RaiseNotifyColumnChangedEvent("Comments");
            }
        }
        
        /// <summary>
        /// The column-only counterpart of the Comments setter, with the same early return on an
        /// equal value.
        /// </summary>
        public void SetComments(string aComments)
        {
            if (aComments == _comments)
                return;

            _comments = aComments;
            RaiseNotifyColumnChangedEvent("Comments");
        }

        [Browsable(false)]
        public string ItemID
        {
            // The note Guid as text, so the row keeps its identity across edits to the car and
            // comments.
            get { return _noteId.ToString(); }
        }

        [Browsable(false)]
        public string SecondarySortID
        {
            // Notes that tie on the primary sort are ordered by car ID.
            get { return _carId;}
        }

        public event NotifyColumnChangedEventEventHandler? NotifyColumnChangedEvent;
        public void RaiseNotifyColumnChangedEvent(string aName)
        {
            NotifyColumnChangedEvent?.Invoke(aName);
        }
    }
}
