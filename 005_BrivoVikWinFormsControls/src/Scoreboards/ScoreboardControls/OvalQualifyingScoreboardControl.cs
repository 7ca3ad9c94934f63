/*
 * Shows a live oval qualifying scoreboard: a sortable binding list of per-car data containers,
 * ordered ascending by Position, is bound to a grid whose rows are tinted by car category colour.
 * Incoming UI update messages are routed by type. Car, position, category and reset messages go to
 * a car manager that creates rows, while driver and qualifying messages update existing rows found
 * by car ID. The number of qualifying laps is a property that raises change notification and is
 * saved to and restored from the control's XML settings.
 */
using System.ComponentModel;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;

#nullable enable

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls;

public class OvalQualifyingScoreboardControl:BaseScoreboardControl<OvalQualifyingScoreboardDataContainer>
{
	#region Properties
	/// <summary>
	/// Built with the list, a factory that makes a container from a car message's ID, colour,
	/// category and make, and a callback into AddNewItem, so rows for new cars are created through
	/// it; the grid also asks it for category colours.
	/// </summary>
	private UICarManager<OvalQualifyingScoreboardDataContainer> _uiCarManager;
	protected AdvBindingList<OvalQualifyingScoreboardDataContainer> _list;

	public int NumberOfQualifyingLaps { get => numberOfQualifyingLaps;
		set
		{
			// Returning early on an unchanged value stops OnPropertyChanged from firing for
			// assignments that change nothing, such as loading the same count from XML.
			if (numberOfQualifyingLaps == value)
				return;
			numberOfQualifyingLaps = value;
			OnPropertyChanged(nameof(NumberOfQualifyingLaps));
		}
	}
	#endregion

	#region Getters

	protected override OvalQualifyingScoreboardDataContainer GetNewDataContainer()
	{
		return null;
	}

	#endregion

	/// <summary>
	/// Holds 4 until the setter or LoadFromXML changes it.
	/// </summary>
	private int numberOfQualifyingLaps = 4;
	
	public OvalQualifyingScoreboardControl()
	{
		// The handlers below search OriginalList to find rows by car ID.
		_list = new AdvBindingList<OvalQualifyingScoreboardDataContainer>(new DefaultScoreboardSorter(ListSortDirection.Ascending), "Position", ListSortDirection.Ascending);
		_uiCarManager =
			new UICarManager<OvalQualifyingScoreboardDataContainer>(System.Drawing.Color.White,
				_list,
				x => new OvalQualifyingScoreboardDataContainer(x.ItemID, x.CarColor, x.CategoryString, x.CarMake),
				x => AddNewItem(x));


		var ScoreboardDGV =
			new ScoreboardDGV<OvalQualifyingScoreboardDataContainer>(_list, "", x => _uiCarManager.GetCategoryColour(x), true, false, false);

		SetListAndDGV(_list, ScoreboardDGV);
		SetAppearanceOptions();
		InitializeFiltering();
	}

	/// <summary>
	/// A bulk refresh is unwrapped and each inner message is dispatched with refresh disabled; any
	/// other message is dispatched with refresh allowed.
	/// </summary>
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

	public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage, bool anAllowRefresh)
	{

		#region Handle Generic Car UI Messages

		// Messages of any type not tested here fall through every branch and are ignored.
		if (aMessage is CarUIUpdateMessage)
		{
			HandleCarUIUpdateMessage((CarUIUpdateMessage) aMessage);
		}
		else if (aMessage is UserOptionsUIUpdateMessage)
		{
			HandleUserOptionsUIUpdateMessage((UserOptionsUIUpdateMessage)aMessage);
		}
		else if (aMessage is TrackUIUpdateMessage)
		{
			HandleTrackUIUpdateMessage((TrackUIUpdateMessage)aMessage);
		}
		else if (aMessage is CategoryUIUpdateMessage)
		{
			HandleCategoryUIUpdateMessage((CategoryUIUpdateMessage)aMessage);
		}
		else if (aMessage is IndyCarQualifyingUIUpdateMessage)
		{
			HandleIndyCarQualifyingUIUpdateMessage((IndyCarQualifyingUIUpdateMessage)aMessage);
		}
		else if (aMessage is PositionUIUpdateMessage)
		{
			_uiCarManager.HandlePositionUIUpdateMessage((PositionUIUpdateMessage)aMessage);
		}
		else if (aMessage is DriverUIUpdateMessage)
		{
			HandleDriverUIUpdateMessage((DriverUIUpdateMessage)aMessage);
		}
		else if (aMessage is ResetUIUpdateMessage)
		{
			// The base reset runs before the car manager's reset.
			HandleResetUIUpdateMessage();
			_uiCarManager.HandleResetUIUpdateMessage();
		}

		#endregion

	}

	private void HandleDriverUIUpdateMessage(DriverUIUpdateMessage message)
	{
		// A driver message carrying exactly this literal name is dropped; otherwise the name is
		// copied onto the matching row, and an unknown car ID is ignored.
		if(message.DriverName == "%^&*&^%"){return;}
		var carToUpdate = _list.OriginalList.FirstOrDefault(x => x.CarID == message.ItemID);
		if (carToUpdate == null){return;}
		carToUpdate.DriverName = message.DriverName;
	}

	private void HandleIndyCarQualifyingUIUpdateMessage(IndyCarQualifyingUIUpdateMessage indyCarQualifyingUIUpdateMessage)
	{
		var carInQuestion = _list.OriginalList.FirstOrDefault(x => x.CarID == indyCarQualifyingUIUpdateMessage.ItemID);
		if (carInQuestion == null)
		{
			return;
		}
		// An unknown car ID returns above, so updates apply only to rows the car manager already
		// created.
		UpdateTimeDataTypeValue(carInQuestion.Position, carInQuestion, "Position", indyCarQualifyingUIUpdateMessage.Position);
		// Missing warmup and lap times are stored as double.MaxValue rather than left unset.
		UpdateTimeDataTypeValue(carInQuestion.QualifyingWarmup, carInQuestion, "QualifyingWarmup", indyCarQualifyingUIUpdateMessage.WarmupTime ?? double.MaxValue);
		UpdateTimeDataTypeValue(carInQuestion.Lap1QualifyingTime, carInQuestion, "Lap1QualifyingTime", indyCarQualifyingUIUpdateMessage.Lap1QualifyingTime ?? double.MaxValue);
		UpdateTimeDataTypeValue(carInQuestion.Lap2QualifyingTime, carInQuestion, "Lap2QualifyingTime", indyCarQualifyingUIUpdateMessage.Lap2QualifyingTime ?? double.MaxValue);
		// The average is written only when both lap times are present, e.g. 40.1 and 40.3 give
		// (40.1 + 40.3) / 2 = 40.2; otherwise the previous average is kept.
		if (indyCarQualifyingUIUpdateMessage.Lap1QualifyingTime != null && indyCarQualifyingUIUpdateMessage.Lap2QualifyingTime != null)
		{
			UpdateTimeDataTypeValue(carInQuestion.AverageQualifyingTime, carInQuestion, "AverageQualifyingTime",
				(indyCarQualifyingUIUpdateMessage.Lap1QualifyingTime.Value + indyCarQualifyingUIUpdateMessage.Lap2QualifyingTime.Value)/2);
		}
	}

	private void HandleCategoryUIUpdateMessage(CategoryUIUpdateMessage aMessage)
	{
		_uiCarManager.HandleCategoryUIUpdateMessage(aMessage);
	}

	private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
	{
		var result = _uiCarManager.HandleCarUIUpdateMessage(aMessage);
		if(result == eCarMessageResult.ItemAdded)
		{
			// A count of 1 after an add means the first car has just arrived, so ResetBS runs for
			// it and not for later cars.
			if (_list.OriginalList.Count == 1)
			{
				ResetBS();
			}
		}
	}

	public override void SaveToXML(XmlElement parentXMLElement)
	{
		base.SaveToXML(parentXMLElement);
		XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "NumberOfQualifyingLaps",
			NumberOfQualifyingLaps.ToString(), parentXMLElement);
	}

	public override void LoadFromXML(XmlElement parentXMLElement)
	{
		base.LoadFromXML(parentXMLElement);
		// If several NumberOfQualifyingLaps elements exist, the last one that parses wins; text
		// that fails int.TryParse leaves the current value.
		foreach (XmlElement childNode in parentXMLElement.ChildNodes)
		{
			if(childNode.Name != "NumberOfQualifyingLaps"){continue;}
			if (int.TryParse(childNode.InnerText, out var number))
			{
				NumberOfQualifyingLaps = number;
			}
		}
	}
}
