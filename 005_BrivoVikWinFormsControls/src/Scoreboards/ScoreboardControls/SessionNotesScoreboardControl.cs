/*
 * Keeps a time-ordered list of session notes, shown in a grid, in step with other views and with a
 * SessionNotes database table. Incoming messages set the current session ID and time, create or
 * update notes by note ID, remove notes, or reset the list. Local changes go the other way: each
 * note created here has its SessionNoteChanged event wired to a handler that appends a Create UI
 * message and an insert-or-update database message to two lists supplied by the constructor's
 * caller. User deletions append delete messages to the same lists. The nested sorter orders cell
 * values, with special handling for placeholders, time strings and numbers.
 */
using System.ComponentModel;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;

#nullable enable

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls;

public class SessionNotesScoreboardControl:BaseScoreboardControl<SessionNotesDataContainer>
{
	private Guid _sessionId;
	private Guid _controlId;
	private AdvBindingList<SessionNotesDataContainer> _list;
	/// <summary>
	/// The caller's list objects themselves are kept, so messages appended here are visible to the
	/// caller, who is left to consume them.
	/// </summary>
	private List<IUIUpdateMessage> _uiMessages;
	private List<IUIDbMessage> _dbMessages;
	/// <summary>
	/// Stays -1 until a session status message arrives; AddNewSessionNote stamps new notes with
	/// whatever value is current.
	/// </summary>
	private double _sessionTime = -1;
	protected override SessionNotesDataContainer GetNewDataContainer()
	{
		return null;
	}

	public SessionNotesScoreboardControl(Guid aControlId, List<IUIUpdateMessage> aListOfUIMessages, List<IUIDbMessage> aListOfDbMessages)
	{
		_controlId = aControlId;
		_uiMessages = aListOfUIMessages;
		_dbMessages = aListOfDbMessages;
		// Rows are sorted ascending by ElapsedTime with the nested sorter.
		_list = new AdvBindingList<SessionNotesDataContainer>(new SessionNotesScoreboardSorter(ListSortDirection.Ascending), "ElapsedTime", ListSortDirection.Ascending);


		var ScoreboardDGV =
			new ScoreboardDGV<SessionNotesDataContainer>(_list, "", x => System.Drawing.Color.Empty, true, false, true);

		SetListAndDGV(_list, ScoreboardDGV);
		SetAppearanceOptions();
	}

	public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage)
	{
		if (aMessage is BulkRefreshDataUIUpdateMessage)
		{
			foreach (var message in (aMessage as BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages)
			{
				ReceiveUIUpdateMessage(message, false);
			}
		}
		else
		{
			ReceiveUIUpdateMessage(aMessage, true);
		}
	}

	/// <summary>
	/// Only session status, session notes and reset messages are handled; the refresh flag reaches
	/// only note creation.
	/// </summary>
	public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage, bool anAllowRefresh)
	{
		if (aMessage is SessionStatusUIUpdateMessage)
		{
			HandleSessionStatusUIUpdateMessage((SessionStatusUIUpdateMessage)aMessage);
		}
		else if (aMessage is SessionNotesUIUpdateMessage message)
		{
			HandleSessionNotesUIUpdateMessage(message, anAllowRefresh);
		}
		else if (aMessage is ResetUIUpdateMessage)
		{
			// reset all SessionNotes unsubscribe from event that might be double counted.
			foreach (var sessionNote in _list.OriginalList)
			{
				sessionNote.SessionNoteChanged -= HandleSessionNoteChanged;
			}
			// then reset the base refresh
			HandleResetUIUpdateMessage();
		}
	}

	private void HandleSessionStatusUIUpdateMessage(SessionStatusUIUpdateMessage aMessage)
	{
		_sessionTime = aMessage.SessionTime;
		_sessionId = aMessage.SessionID;
	}
	
	private void HandleSessionNotesUIUpdateMessage(SessionNotesUIUpdateMessage aMessage, bool anAllowRefresh)
	{
		// Looking up by note ID lets a repeated Create update the existing note instead of adding
		// a duplicate.
		var existingMatchingSessionNote = _list.FirstOrDefault(x => x.NoteId == aMessage.NoteID);
		// Any operation other than Create is treated as a removal, and a removal for an unknown
		// note ID does nothing.
		if (aMessage.SessionNoteOperation == eSessionNoteOperation.Create)
		{
			if (existingMatchingSessionNote == null)
			{
				var newNote = new SessionNotesDataContainer(aMessage.NoteID, aMessage.ItemID, aMessage.Comments,
					aMessage.SessionTime);
				// Subscribing before adding means later edits to this note produce outgoing UI and
				// database messages.
				newNote.SessionNoteChanged += HandleSessionNoteChanged;
				AddNewItem(newNote, anAllowRefresh);
				_list.RefreshSort();
			}
			else
			{
				//just update
				existingMatchingSessionNote.SetCarID(aMessage.ItemID);
				existingMatchingSessionNote.SetComments(aMessage.Comments);
				existingMatchingSessionNote.SetElapsedTime(aMessage.SessionTime);
				// The list is re-sorted because the elapsed time, the sort key, may have changed.
				_list.RefreshSort();
			}
		}
		else if (existingMatchingSessionNote != null)
		{
			_list.Remove(existingMatchingSessionNote);
		}
	}

	public void AddNewSessionNote()
	{
		var newSessionNote = new SessionNotesDataContainer(_sessionTime);
		newSessionNote.SessionNoteChanged += HandleSessionNoteChanged;
		AddNewItem(newSessionNote);
		_list.RefreshSort();
		// The change handler is called directly so the new note is announced and written to the
		// database at once, without waiting for an edit.
		HandleSessionNoteChanged(this, new SessionNoteChangedEventArgs(newSessionNote));
	}

	public void DeleteSelectedSessionNote()
	{
		// Returns without prompting when nothing is selected.
		if (ScoreboardDGV.SelectedRows.Count == 0 && ScoreboardDGV.SelectedCells.Count == 0) return;
		var result = MessageBox.Show("Are you sure you want to delete the selected notes", "Confirm delete",
			MessageBoxButtons.YesNo, MessageBoxIcon.Question);
		if (result == DialogResult.Yes)
		{
			var list = new List<SessionNotesDataContainer>();
			foreach (DataGridViewRow row in ScoreboardDGV.SelectedRows)
			{
				if(row.DataBoundItem is not null)
				{
					if (row.DataBoundItem is SessionNotesDataContainer scoreboardDataContainer)
					{
						list.Add(scoreboardDataContainer);
					}
				}
			}
			// Notes selected only through cells are gathered too; the Contains check keeps a note
			// whose row and cells are both selected from being handled twice.
			foreach (DataGridViewCell selectedCell in ScoreboardDGV.SelectedCells)
			{
				if (selectedCell.OwningRow.DataBoundItem is not null)
				{
					if (selectedCell.OwningRow.DataBoundItem is SessionNotesDataContainer container)
					{
						if(!list.Contains(container))
						{
							list.Add(container);
						}
					}
				}
			}

			foreach (SessionNotesDataContainer dataContainer in list)
			{
				// For each chosen note, a parameterised delete, a Delete UI message carrying this
				// control's ID and removal from the list happen in that order.
				_dbMessages.Add(new DbDeleteMessage("DELETE FROM SessionNotes WHERE NoteID = @NoteID", new List<KeyValuePair<string, object>>()
				{
					new ("@NoteID", dataContainer.NoteId.ToString())
				}));
				_uiMessages.Add(new SessionNotesUIUpdateMessage(dataContainer.CarID, Guid.Empty, _controlId, dataContainer.NoteId, dataContainer.Comments, dataContainer.GetElapsedTime(), eSessionNoteOperation.Delete));
				_list.Remove(dataContainer);
			}
		}
	}

	private void HandleSessionNoteChanged(object sender, SessionNoteChangedEventArgs e)
	{
		// The Create operation is used for new and edited notes alike; on this control's own
		// incoming path, a Create for a known note ID updates that note in place.
		_uiMessages.Add(new SessionNotesUIUpdateMessage(e.SessionNote.CarID, Guid.Empty, _controlId, e.SessionNote.NoteId, e.SessionNote.Comments, e.SessionNote.GetElapsedTime(), eSessionNoteOperation.Create));


		#region Set up insert
		var insertStatement = "INSERT INTO SessionNotes (NoteID, SessionID, CarID, SessionTime, Comments) VALUES (@NoteID, @SessionID, @CarID, @SessionTime, @Comments)";
		var insertParamValues = new List<KeyValuePair<string, object>>()
		{
			new KeyValuePair<string, object>("@NoteID", e.SessionNote.NoteId.ToString()),
			new KeyValuePair<string, object>("@SessionID", _sessionId.ToString()),
			new KeyValuePair<string, object>("@CarID", e.SessionNote.CarID),
			new KeyValuePair<string, object>("@SessionTime", e.SessionNote.GetElapsedTime()),
			new KeyValuePair<string, object>("@Comments", e.SessionNote.Comments)
		};
		#endregion

		#region Set up update
		var updateStatement = "UPDATE SessionNotes SET SessionID=@SessionID, CarID=@CarID, SessionTime=@SessionTime, Comments=@Comments WHERE (NoteID=@NoteID)";
		#endregion

		// One parameter list serves both statements, so the update matches on NoteID and rewrites
		// the other four columns from the same values.
		var dbMessage = new DbInsertUpdateMessage(insertStatement, insertParamValues, updateStatement, insertParamValues);
		_dbMessages.Add(dbMessage);

		_list.RefreshSort();
	}

	/// <summary>
	/// Compares grid cell values for the binding list. Direction affects only TimeDataType pairs
	/// and placeholder cells (empty or "--"); every other branch returns an ascending result.
	/// </summary>
	private class SessionNotesScoreboardSorter : IDirectionalComparer, IComparer<object>
	{

		public SessionNotesScoreboardSorter()
		{
			Direction = ListSortDirection.Ascending;
		}

		public SessionNotesScoreboardSorter(ListSortDirection aDirection)
		{
			Direction = aDirection;
		}

		public ListSortDirection Direction { get; set; }


		public int Compare(object? x, object? y)
		{
			#region Handle empty strings and --

			if (x is int && y is int)
			{
				return Convert.ToInt32(x).CompareTo((Convert.ToInt32(y)));
			}

			if (x is TimeDataType && y is TimeDataType)
			{
				return ((TimeDataType)x).CompareTo((TimeDataType)y, Direction);
			}

			// Two empty values or two "--" values count as equal; a placeholder compared with a
			// real value goes last when ascending and first when descending.
			if ((string.IsNullOrEmpty(x.ToString()) && string.IsNullOrEmpty(y.ToString())) ||
			   (x.ToString() == "--" && y.ToString() == "--"))
			{
				return 0;
			}

			if ((string.IsNullOrEmpty(x.ToString()) && y.ToString() == "--") ||
			   (x.ToString() == "--" && string.IsNullOrEmpty(y.ToString())))
			{
				if (Direction == ListSortDirection.Ascending)
				{ 
					return 1;
				}
				return -1;
			}

			if ((string.IsNullOrEmpty(x.ToString()) || x.ToString() == "--"))
			{
				if (Direction == ListSortDirection.Ascending)
				{
					return 1;
				}
				return -1;
			}

			if ((string.IsNullOrEmpty(y.ToString()) || y.ToString() == "--"))
			{
				if (Direction == ListSortDirection.Ascending)
				{
					return -1;
				}
				return 1;
			}

			#endregion

			/* handle times in string form */
			if (x.ToString().Contains(':') && y.ToString().Contains(':'))
			{
				// Strings that both contain ':' and both convert to non-negative values are
				// compared by converted value; otherwise they fall through to the numeric and
				// string tests.
				if (LapTimeStrings.ConvertTimeStringToDouble(x.ToString()) >= 0 &&
				   LapTimeStrings.ConvertTimeStringToDouble(y.ToString()) >= 0)
				{
					var numX2 = LapTimeStrings.ConvertTimeStringToDouble(x.ToString());
					var numY2 = LapTimeStrings.ConvertTimeStringToDouble(y.ToString());

					return numX2.CompareTo(numY2);
				}
			}

			var dblTest = -1.0;
			// If either value fails double.TryParse, the two are compared as strings; if both
			// parse, they compare numerically, so "12" sorts after "9.5" even though string order
			// would put it first.
			if (!(double.TryParse(x.ToString(), out dblTest) && double.TryParse(y.ToString(), out dblTest)))
			{
				if (string.IsNullOrEmpty(x.ToString()))
				{
					if (Direction == ListSortDirection.Ascending)
					{
						return 1;
					}
					return -1;
				}
				if (string.IsNullOrEmpty(y.ToString()))
				{
					if (Direction == ListSortDirection.Ascending)
					{
						return -1;
					}
					return 1;
				}
				return string.Compare(x.ToString(), y.ToString());
			}
			return Convert.ToDouble(x).CompareTo(Convert.ToDouble(y));
		}
	}
}
