/*
 * A WinForms strategy chart control: it takes UI update messages, keeps one StrategyOverviewCar
 * per car ID in ElementOwners, and feeds those cars stints, pit stops, tyre and driver changes and
 * category colours. ProcessMessage is the entry point. It sends each message type to a handler
 * that finds the matching car and sets the refresh flag only when something changed and the
 * message is not part of a bulk load. Ribbon checkboxes, text boxes and a combo are bound either
 * to this control's properties or to RaceVisualiserOptions, whose PropertyChanged handler rebuilds
 * stint caches and requests a redraw. A right click on a stint opens a shared context menu whose
 * Tag carries that stint; its edit handlers update the stint, broadcast a UI message and raise
 * SubmitDBInsertMessage for storage.
 */
using DevComponents.DotNetBar;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.InteractiveShapes;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.Workbook;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

public class StrategyOverview : StrategyOverviewDesignable
{
	/// <summary>
	/// Signature of AddNewCarScoreboard; the argument is the CarID of the car that was
	/// double-clicked.
	/// </summary>
	public delegate void AddNewCarScoreboardEventHandler(string aCarID);

	private eStragyShowMode myFutureStrategyDisplayMode;

	/// <summary>
	/// Starts true, so the bound checkbox starts checked and cars created before any toggle draw
	/// their future stints.
	/// </summary>
	private bool myShowFutureStints = true;

	/// <summary>
	/// Starts true; GetNewCar receives this value when a car is created, and the setter pushes
	/// later changes to existing cars.
	/// </summary>
	private bool myShowAlternateStrategy = true;

	/// <summary>
	/// Driver names from DriverUIUpdateMessage, in order of first arrival; a repeated name is found
	/// by a linear scan and not added again.
	/// </summary>
	private List<string> myDriverNames = new List<string>();

	/// <summary>
	/// Category ID to colour, filled by CategoryUIUpdateMessage; it keeps the colour so that a car
	/// added after its category message can still pick it up.
	/// </summary>
	private readonly Dictionary<string, Color> myCategoryColours = new Dictionary<string, Color>();

	/// <summary>
	/// The parent whose Scroll and SizeChanged events are subscribed; it is kept so those handlers
	/// can be removed when the control moves to another parent.
	/// </summary>
	private System.Windows.Forms.Control _currentParent;

	/// <summary>
	/// One menu shared by every stint; HandleStintClicked stores the clicked stint in its Tag
	/// before showing it.
	/// </summary>
	private ContextMenuStrip myStintContextMenu;

	private System.ComponentModel.IContainer components;

	public ItemContainer ItemContainer12;

	public ItemContainer ItemContainer233;

	public ItemContainer ItemContainer500;

	public CheckBoxItem chb_FutureStints;

	public CheckBoxItem chb_ShowAlternateStrategy;

	public ItemContainer ItemContainer1;

	public RibbonBar RibbonBar2;

	public ItemContainer ItemContainer13;

	public LabelItem LabelItem1;

	public ItemContainer ItemContainer14;

	public ComboBoxItem cmb_ColourMode;

	public DevComponents.Editors.ComboItem ComboItem1;

	public DevComponents.Editors.ComboItem ComboItem2;

	public DevComponents.Editors.ComboItem ComboItem3;

	public ButtonItem btn_OpenConfigForm;

	public RibbonBar RibbonBar1;

	internal RibbonBar RibbonBar3;

	internal ItemContainer ItemContainer3;

	internal ButtonItem btn_EditAnnotations;

	internal ItemContainer ItemContainer4;

	internal CheckBoxItem chb_ShowAnnotationMarkers;

	internal CheckBoxItem chb_ShowAnnotationLabels;

	private ItemContainer itemContainer2;

	private ItemContainer itemContainer5;

	private CheckBoxItem chb_ColourTyresBySpecification;

	private ItemContainer itemContainer7;

	public ItemContainer itemContainer6;

	public LabelItem labelItem2;

	/// <summary>
	/// Filled from eStrategyOverviewStintColourMode in the constructor, not in InitializeComponent.
	/// </summary>
	public ComboBoxItem cmb_StintColourMode;

	public LabelItem labelItem3;

	/// <summary>
	/// Text is bound with formatting to LowerThresholdForHeatMap, so typed text is converted to
	/// that property's type; the label gives it as a percentage.
	/// </summary>
	private TextBoxItem tb_HeatMapRedThreshold;

	private ItemContainer itemContainer8;

	public LabelItem labelItem4;

	/// <summary>
	/// Text is bound with formatting to DatumForDegradationHeatMap; the label gives the datum in
	/// seconds.
	/// </summary>
	private TextBoxItem tb_DegradationHeatMapDatum;

	/// <summary>
	/// The setter raises the change notification only when the value actually differs, so a binding
	/// that writes back the same value does not fire again.
	/// </summary>
	public eStragyShowMode FutureStrategyDisplayMode
	{
		get
		{
			return myFutureStrategyDisplayMode;
		}
		set
		{
			if (myFutureStrategyDisplayMode != value)
			{
				myFutureStrategyDisplayMode = value;
				OnPropertyChanged("FutureStrategyDisplayMode");
			}
		}
	}

	public bool ShowFutureStints
	{
		get
		{
			return myShowFutureStints;
		}
		set
		{
			if (myShowFutureStints != value)
			{
				// The new value goes to every car in ElementOwners and the control repaints at
				// once. The checkbox binding writes here on each click because it uses
				// DataSourceUpdateMode.OnPropertyChanged.
				myShowFutureStints = value;
				OnPropertyChanged("ShowFutureStints");
				foreach (StrategyOverviewCar elementOwner in ElementOwners)
				{
					elementOwner.DrawFutureStints = myShowFutureStints;
				}
				Refresh();
			}
		}
	}

	public bool ShowAlternateStrategy
	{
		get
		{
			return myShowAlternateStrategy;
		}
		set
		{
			if (myShowAlternateStrategy != value)
			{
				// Works the same way as ShowFutureStints: the value is pushed to each car's
				// ShowAlternateStrategy, then the control repaints.
				myShowAlternateStrategy = value;
				OnPropertyChanged("ShowAlternateStrategy");
				foreach (StrategyOverviewCar elementOwner in ElementOwners)
				{
					elementOwner.ShowAlternateStrategy = myShowAlternateStrategy;
				}
				Refresh();
			}
		}
	}

	/// <summary>
	/// Raised when a car is double-clicked, and only if there are subscribers.
	/// </summary>
	public event AddNewCarScoreboardEventHandler AddNewCarScoreboard;

	/// <summary>
	/// Carries database messages from tyre edits, driver overrides and SendDbMessage; each raise
	/// copies the handler into a local before the null check.
	/// </summary>
	public event EventHandler<SubmitDBMessageEventArgs> SubmitDBInsertMessage;

	/// <summary>
	/// Parameterless constructor: it only passes fixed values to the base and runs none of the
	/// setup done in the other constructor.
	/// </summary>
	public StrategyOverview()
		: base(6.0, 50)
	{
	}

	/// <summary>
	/// aSessionLength is in hours and is converted to seconds for the base; for example, 6 becomes
	/// 6 × 3600 = 21600.
	/// </summary>
	public StrategyOverview(double aSessionLength, int raceDurationLaps)
		: base(aSessionLength * 3600.0, raceDurationLaps)
	{
		// InitializeComponent must run first, because the bindings below use the ribbon items it
		// creates.
		InitializeComponent();
		// Double buffering and painting everything in WM_PAINT reduce flicker while the chart
		// redraws.
		SetStyle(ControlStyles.OptimizedDoubleBuffer, value: true);
		SetStyle(ControlStyles.AllPaintingInWmPaint, value: true);
		DoubleBuffered = true;
		AutoHorizontalScale = true;
		// These four checkboxes bind to properties of this control itself. OnPropertyChanged
		// writes the property as soon as the check state changes.
		chb_FutureStints.DataBindings.Add(new System.Windows.Forms.Binding("CheckedBindable", this, "ShowFutureStints", formattingEnabled: false, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
		chb_ShowAlternateStrategy.DataBindings.Add(new System.Windows.Forms.Binding("CheckedBindable", this, "ShowAlternateStrategy", formattingEnabled: false, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
		chb_ShowAnnotationMarkers.DataBindings.Add(new System.Windows.Forms.Binding("CheckedBindable", this, "ShowAnnotationMarkers", formattingEnabled: false, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
		chb_ShowAnnotationLabels.DataBindings.Add(new System.Windows.Forms.Binding("CheckedBindable", this, "ShowAnnotationLabels", formattingEnabled: false, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
		// These bind to RaceVisualiserOptions rather than to this control, so their changes reach
		// RaceVisualiserOptions_PropertyChanged.
		chb_ColourTyresBySpecification.DataBindings.Add("CheckedBindable", RaceVisualiserOptions, "ColourTyresBySpecification", formattingEnabled: false, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged);
		tb_HeatMapRedThreshold.DataBindings.Add("Text", RaceVisualiserOptions, "LowerThresholdForHeatMap", formattingEnabled: true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged);
		tb_DegradationHeatMapDatum.DataBindings.Add("Text", RaceVisualiserOptions, "DatumForDegradationHeatMap", formattingEnabled: true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged);
		// The combo lists each eStrategyOverviewStintColourMode value by its DisplayAttribute
		// Name, with the enum value itself as the value. SelectedValue is then bound to
		// StrategyOverviewStintColourMode.
		cmb_StintColourMode.DisplayMember = "Name";
		cmb_StintColourMode.ComboBoxEx.ValueMember = "Value";
		((System.Windows.Forms.ComboBox)cmb_StintColourMode.ComboBoxEx).DataSource = (from x in Enum.GetValues(typeof(eStrategyOverviewStintColourMode)).Cast<Enum>()
			select new { Name = x.GetAttribute<DisplayAttribute>().Name, Value = x }).ToList();
		((System.Windows.Forms.Control)(object)cmb_StintColourMode.ComboBoxEx).DataBindings.Add("SelectedValue", RaceVisualiserOptions, "StrategyOverviewStintColourMode", formattingEnabled: false, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged);
		// The stint menu is built once here and reused for every stint click.
		myStintContextMenu = new ContextMenuStrip();
		BuildStintContextMenu(myStintContextMenu);
		// The parent's events are attached later, in StrategyOverview_ParentChanged, because there
		// is no parent yet during construction.
		SizeChanged += StrategyOverview_SizeChanged;
		base.ParentChanged += StrategyOverview_ParentChanged;
		btn_OpenConfigForm.Click += btn_OpenConfigForm_Click;
		RaceVisualiserOptions.PropertyChanged += RaceVisualiserOptions_PropertyChanged;
	}

	/// <summary>
	/// Colouring tyres by specification changes the cached tyre text of each stint, so every stint
	/// cache is rebuilt before the redraw is requested. The colour mode and the two heat-map
	/// settings only need the refresh flag. Any other property name is ignored.
	/// </summary>
	private void RaceVisualiserOptions_PropertyChanged(object sender, PropertyChangedEventArgs e)
	{
		if (e.PropertyName == "ColourTyresBySpecification")
		{
			foreach (StrategyOverviewCar elementOwner in ElementOwners)
			{
				foreach (StrategyOverviewStint drawableElement in elementOwner.DrawableElements)
				{
					drawableElement.RefreshTyresUsedCacheStringValue();
				}
			}
			SetRefreshFlag();
		}
		else if (e.PropertyName == "StrategyOverviewStintColourMode" || e.PropertyName == "LowerThresholdForHeatMap" || e.PropertyName == "DatumForDegradationHeatMap")
		{
			SetRefreshFlag();
		}
	}

	/// <summary>
	/// Moves the Scroll and SizeChanged subscriptions from the old parent to the new one, so no
	/// handler stays attached to a parent the control has left. A null new parent only detaches.
	/// </summary>
	private void StrategyOverview_ParentChanged(object sender, EventArgs e)
	{
		if (_currentParent != null)
		{
			if (_currentParent is ScrollableControl scrollableControl)
			{
				scrollableControl.Scroll -= StrategyOverview_Scroll;
			}
			_currentParent.SizeChanged -= _currentParent_SizeChanged;
		}
		_currentParent = base.Parent;
		if (_currentParent != null)
		{
			if (_currentParent is ScrollableControl scrollableControl2)
			{
				scrollableControl2.Scroll += StrategyOverview_Scroll;
				// Calls the scroll handler once, so the control repaints as soon as it is attached
				// instead of waiting for the first scroll.
				StrategyOverview_Scroll(null, null);
			}
			_currentParent.SizeChanged += _currentParent_SizeChanged;
		}
	}

	/// <summary>
	/// A resize of the parent goes through the same HandleSizeChanged path as a resize of this
	/// control.
	/// </summary>
	private void _currentParent_SizeChanged(object sender, EventArgs e)
	{
		HandleSizeChanged(sender, e);
	}

	/// <summary>
	/// Scrolling the parent invalidates this control and its children; the event arguments are not
	/// used, which is why the handler can be called with nulls.
	/// </summary>
	private void StrategyOverview_Scroll(object sender, ScrollEventArgs e)
	{
		Invalidate(invalidateChildren: true);
	}

	private void StrategyOverview_SizeChanged(object sender, EventArgs e)
	{
		HandleSizeChanged(sender, e);
	}

	/// <summary>
	/// Virtual so derived controls can build a different menu. The Click handler of each item reads
	/// the target stint from the Tag of the menu that owns the item.
	/// </summary>
	protected virtual void BuildStintContextMenu(ContextMenuStrip aMenu)
	{
		System.Windows.Forms.ToolStripItem toolStripItem = null;
		toolStripItem = new System.Windows.Forms.ToolStripDropDownButton();
		toolStripItem.Text = "Edit Tyres";
		toolStripItem.Click += HandleContextMenuEditTyresForStint;
		aMenu.Items.Add(toolStripItem);
		toolStripItem = null;
		toolStripItem = new System.Windows.Forms.ToolStripDropDownButton();
		toolStripItem.Text = "Edit Driver";
		toolStripItem.Click += HandleContextMenuOverrideDriverForStint;
		aMenu.Items.Add(toolStripItem);
	}

	/// <summary>
	/// Tells the base to create StrategyOverviewOptions as its options object.
	/// </summary>
	protected override StrategyOverviewOptions GetNewOptionsInstance()
	{
		return new StrategyOverviewOptions();
	}

	/// <summary>
	/// Hides the three ribbon bars declared here and also rbn_1 from the base class.
	/// </summary>
	public void HideRibbonBars()
	{
		RibbonBar1.Visible = false;
		RibbonBar2.Visible = false;
		RibbonBar3.Visible = false;
		rbn_1.Visible = false;
	}

	/// <summary>
	/// Base close runs first; after it, only the future-stints checkbox has its bindings cleared
	/// here.
	/// </summary>
	public override void Close()
	{
		base.Close();
		chb_FutureStints.DataBindings.Clear();
	}

	/// <summary>
	/// After the base has updated TimeInSeconds, each car receives the new lap time.
	/// </summary>
	protected override void HandleLapTimeInSecondsChanged()
	{
		base.HandleLapTimeInSecondsChanged();
		foreach (StrategyOverviewCar elementOwner in ElementOwners)
		{
			elementOwner.UpdateLapTimeInSeconds(TimeInSeconds);
		}
	}

	protected override double GetRightMostPointFromScale()
	{
		// Widens the right edge of the base scale by WidthForRaceResults when ShowRaceResults is
		// set, plus AdditionalWidthToShowAtRight. For example, a base of 1000 with a results width
		// of 200 and an extra 50 gives 1250; without results it gives 1050.
		return base.GetRightMostPointFromScale() + (float)(RaceVisualiserOptions.ShowRaceResults ? RaceVisualiserOptions.WidthForRaceResults : 0) + (float)RaceVisualiserOptions.AdditionalWidthToShowAtRight;
	}

	/// <summary>
	/// Searches ElementOwners.OriginalList for the car's ItemID. A known car handles the message
	/// and then re-applies any stored category colour, and a refresh is requested if either step
	/// reports a change. An unknown ID creates a car only for an Add message; any other message for
	/// an unknown ID is dropped.
	/// </summary>
	private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage, bool anAllowRefresh)
	{
		foreach (StrategyOverviewCar originalElement in ElementOwners.OriginalList)
		{
			if (originalElement.ItemID == aMessage.ItemID)
			{
				bool flag = originalElement.HandleCarMessage(aMessage);
				if (ApplyKnownCategoryColour(originalElement))
				{
					flag = true;
				}
				if (flag)
				{
					SetRefreshFlag();
				}
				// Returns after the first match, so each message updates at most one car.
				return;
			}
		}
		if (aMessage.CarMessageType == CarUIUpdateMessage.MessageType.Add)
		{
			StrategyOverviewCar strategyOverviewCar = GetNewCar(aMessage.ItemID, aMessage.CategoryString, aMessage.CarColor, myShowAlternateStrategy);
			// Gives the new car a category colour whose message may have arrived before the car
			// existed.
			ApplyKnownCategoryColour(strategyOverviewCar);
			strategyOverviewCar.DrawFutureStints = ShowFutureStints;
			strategyOverviewCar.StrategyShowMode = eStragyShowMode.EstimatedStints;
			strategyOverviewCar.HandleCarDoubleClick += HandleCarDoubleClick;
			strategyOverviewCar.StintClicked += HandleStintClicked;
			ElementOwners.Add(strategyOverviewCar);
			ListOfInteractiveShapes.Add(strategyOverviewCar);
			// In a bulk load anAllowRefresh is false, so the filter, sort and redraw steps are
			// skipped for each added car.
			if (anAllowRefresh)
			{
				SetRefreshFilterFlag();
				ElementOwners.RefreshSort();
				SetRefreshFlag();
			}
		}
	}

	private void HandleDriverUIUpdateMessage(DriverUIUpdateMessage aMessage)
	{
		// Linear scan for an exact, case-sensitive match; a name that is already present leaves
		// the list unchanged.
		foreach (string myDriverName in myDriverNames)
		{
			if (myDriverName == aMessage.DriverName)
			{
				return;
			}
		}
		myDriverNames.Add(aMessage.DriverName);
	}

	/// <summary>
	/// Virtual factory for cars. The track length passed to the car is 0.0 when no track definition
	/// has been set.
	/// </summary>
	protected virtual StrategyOverviewCar GetNewCar(string aCarID, string aCategory, Color aColor, bool aShowAlternateStrategy)
	{
		double aTrackLengthKm = 0.0;
		if (_trackDefinition != null)
		{
			aTrackLengthKm = _trackDefinition.TrackLength;
		}
		return new StrategyOverviewCar(aCarID, aCategory, aColor, RaceVisualiserOptions, aShowAlternateStrategy, aTrackLengthKm);
	}

	private void HandleCarDoubleClick(object sender, EventArgs e)
	{
		// The sender is cast to StrategyOverviewCar to read its CarID; nothing is raised when
		// AddNewCarScoreboard has no subscribers.
		if (this.AddNewCarScoreboard != null)
		{
			this.AddNewCarScoreboard(((StrategyOverviewCar)sender).CarID);
		}
	}

	private void HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage aMessage, bool anAllowRefresh)
	{
		foreach (StrategyOverviewCar originalElement in ElementOwners.OriginalList)
		{
			if (originalElement.ItemID == aMessage.ItemID)
			{
				// The non-short-circuit & means the car always handles the message, even when
				// refresh is not allowed; only the refresh depends on both.
				if (originalElement.HandleDriverOptionsUIUpdateMessage(aMessage) & anAllowRefresh)
				{
					SetRefreshFlag();
				}
				break;
			}
		}
	}

	private void HandleStintUIUpdateMessage(StintUIUpdateMessage aMessage, bool anAllowRefresh)
	{
		foreach (StrategyOverviewCar originalElement in ElementOwners.OriginalList)
		{
			if (originalElement.ItemID == aMessage.ItemID)
			{
				HandleStintUIUpdateMessageForCar(aMessage, originalElement, anAllowRefresh);
				break;
			}
		}
	}

	/// <summary>
	/// The car's Y coordinate is looked up first so the car can place a stint. A non-null result is
	/// a new stint, and it is added to ListOfInteractiveShapes beside the cars.
	/// </summary>
	protected void HandleStintUIUpdateMessageForCar(StintUIUpdateMessage aMessage, StrategyOverviewCar aCar, bool anAllowRefresh)
	{
		int yCoordinateOfElementOwner = GetYCoordinateOfElementOwner(aCar);
		StrategyOverviewStint strategyOverviewStint = aCar.HandleStintMessage(aMessage, RaceVisualiserOptions, TimeInSeconds, yCoordinateOfElementOwner);
		if (strategyOverviewStint != null)
		{
			ListOfInteractiveShapes.Add(strategyOverviewStint);
		}
		if (anAllowRefresh)
		{
			SetRefreshFlag();
		}
	}

	/// <summary>
	/// One-argument overload that always allows a refresh.
	/// </summary>
	private void HandleEstimatedTimeRemainingMessage(EstimatedTimeRemainingUIUpdateMessage aMessage)
	{
		HandleEstimatedTimeRemainingMessage(aMessage, anAllowRefresh: true);
	}

	private void HandleEstimatedTimeRemainingMessage(EstimatedTimeRemainingUIUpdateMessage aMessage, bool anAllowRefresh)
	{
		foreach (StrategyOverviewCar originalElement in ElementOwners.OriginalList)
		{
			if (originalElement.ItemID == aMessage.ItemID)
			{
				originalElement.HandleEstimatedTimeRemainingMessage(aMessage, RaceVisualiserOptions, TimeInSeconds, GetYCoordinateOfElementOwner(originalElement));
				if (anAllowRefresh)
				{
					SetRefreshFlag();
				}
				break;
			}
		}
	}

	/// <summary>
	/// Every car whose ItemID matches receives the pit message; this handler sets no refresh flag.
	/// </summary>
	private void HandlePitStopUIUpdateMessage(PitstopUIUpdateMessage aMessage)
	{
		foreach (StrategyOverviewCar originalElement in ElementOwners.OriginalList)
		{
			if (originalElement.ItemID == aMessage.ItemID)
			{
				originalElement.HandlePitMessage(aMessage);
			}
		}
	}

	/// <summary>
	/// Searches ElementOwners itself rather than its OriginalList.
	/// </summary>
	public bool IsCarInList(string anID)
	{
		foreach (StrategyOverviewCar elementOwner in ElementOwners)
		{
			if (elementOwner.ItemID == anID)
			{
				return true;
			}
		}
		return false;
	}

	/// <summary>
	/// After the base records the session time, each car sets the length of its current stint from
	/// that time.
	/// </summary>
	protected override void UpdateCurrentSessionTime(double aSessionTime)
	{
		base.UpdateCurrentSessionTime(aSessionTime);
		foreach (StrategyOverviewCar elementOwner in ElementOwners)
		{
			elementOwner.SetCurrentStintLength(aSessionTime);
		}
	}

	/// <summary>
	/// Base processing always runs first. Each message then goes to at most one handler, chosen by
	/// the first matching type test, and !isBulk becomes the allow-refresh flag. The driver,
	/// pit-stop, category and user-options handlers take no such flag.
	/// </summary>
	protected override void ProcessMessage(IUIUpdateMessage anUpdateMessage, bool isBulk)
	{
		base.ProcessMessage(anUpdateMessage, isBulk);
		if (anUpdateMessage is CarUIUpdateMessage)
		{
			HandleCarUIUpdateMessage((CarUIUpdateMessage)anUpdateMessage, !isBulk);
		}
		else if (anUpdateMessage is DriverUIUpdateMessage)
		{
			HandleDriverUIUpdateMessage((DriverUIUpdateMessage)anUpdateMessage);
		}
		else if (anUpdateMessage is StintUIUpdateMessage)
		{
			HandleStintUIUpdateMessage((StintUIUpdateMessage)anUpdateMessage, !isBulk);
		}
		else if (anUpdateMessage is EstimatedTimeRemainingUIUpdateMessage)
		{
			HandleEstimatedTimeRemainingMessage((EstimatedTimeRemainingUIUpdateMessage)anUpdateMessage, !isBulk);
		}
		else if (anUpdateMessage is PitstopUIUpdateMessage)
		{
			HandlePitStopUIUpdateMessage((PitstopUIUpdateMessage)anUpdateMessage);
		}
		else if (anUpdateMessage is DriverOptionsUIUpdateMessage)
		{
			HandleDriverOptionsUIUpdateMessage((DriverOptionsUIUpdateMessage)anUpdateMessage, !isBulk);
		}
		else if (anUpdateMessage is StintTyresUIUpdateMessage)
		{
			HandleStintTyresUIUpdateMessage((StintTyresUIUpdateMessage)anUpdateMessage, !isBulk);
		}
		else if (anUpdateMessage is CategoryUIUpdateMessage categoryUIUpdateMessage)
		{
			HandleCategoryMessage(categoryUIUpdateMessage);
		}
		else if (anUpdateMessage is UserOptionsUIUpdateMessage userOptionsUIUpdateMessage)
		{
			HandleUserOptionsUIUpdateMessage(userOptionsUIUpdateMessage);
		}
	}

	/// <summary>
	/// The colour is stored even when no car has this category yet, so cars added later can use it;
	/// a second message for the same ID replaces the first. The flag is set if any car reports a
	/// change.
	/// </summary>
	private void HandleCategoryMessage(CategoryUIUpdateMessage categoryMessage)
	{
		myCategoryColours[categoryMessage.ItemID] = categoryMessage.CategoryColour;
		bool flag = false;
		foreach (StrategyOverviewCar originalElement in ElementOwners.OriginalList)
		{
			if (originalElement.HandleCategoryMessage(categoryMessage))
			{
				flag = true;
			}
		}
		if (flag)
		{
			SetRefreshFlag();
		}
	}

	/// <summary>
	/// Returns true only when a colour is stored for the car's CategoryID and the car reports that
	/// applying it changed something. A null CategoryID is skipped before the lookup.
	/// </summary>
	private bool ApplyKnownCategoryColour(StrategyOverviewCar aCar)
	{
		if (aCar.CategoryID != null && myCategoryColours.TryGetValue(aCar.CategoryID, out var value))
		{
			return aCar.ApplyCategoryColour(value);
		}
		return false;
	}

	private void HandleUserOptionsUIUpdateMessage(UserOptionsUIUpdateMessage userOptionsMessage)
	{
		foreach (StrategyOverviewCar elementOwner in ElementOwners)
		{
			elementOwner.HandleUserOptionsUIUpdateMessage(userOptionsMessage);
		}
	}

	/// <summary>
	/// Matches on CarID rather than ItemID and keeps scanning after a match. The &amp;&amp; order
	/// means only matching cars handle the message, and SetRefreshFlag runs only when the car
	/// reports a change and updates are allowed.
	/// </summary>
	private void HandleStintTyresUIUpdateMessage(StintTyresUIUpdateMessage aMessage, bool anAllowUpdate)
	{
		foreach (StrategyOverviewCar elementOwner in ElementOwners)
		{
			if (elementOwner.CarID == aMessage.ItemID && elementOwner.HandleStintTyresUIUpdateMessage(aMessage) && anAllowUpdate)
			{
				SetRefreshFlag();
			}
		}
	}

	/// <summary>
	/// The title is taken from the parent's WorksheetName only when the parent implements
	/// IWorksheetControlInternal. The result is always an array with one element that holds every
	/// car in ElementOwners.
	/// </summary>
	public JSONBaseD3Item[] GetJSONChartItem()
	{
		JSONStrategyOverview jSONStrategyOverview = new JSONStrategyOverview();
		if (base.Parent != null && typeof(IWorksheetControlInternal).IsAssignableFrom(base.Parent.GetType()))
		{
			jSONStrategyOverview.title = ((IWorksheetControlInternal)base.Parent).WorksheetName;
		}
		foreach (StrategyOverviewCar elementOwner in ElementOwners)
		{
			jSONStrategyOverview.cars.Add(elementOwner.GetJSONOverviewCar());
		}
		return new JSONBaseD3Item[1] { jSONStrategyOverview };
	}

	/// <summary>
	/// Detaches the double-click and stint-click handlers from each car before resetting it, so
	/// reset cars no longer call into this control.
	/// </summary>
	protected override void HandleReset()
	{
		base.HandleReset();
		foreach (StrategyOverviewCar elementOwner in ElementOwners)
		{
			elementOwner.HandleCarDoubleClick -= HandleCarDoubleClick;
			elementOwner.StintClicked -= HandleStintClicked;
			elementOwner.HandleReset();
		}
	}

	/// <summary>
	/// The 16 names offered by the parameter config form; derived controls can override the list.
	/// </summary>
	protected virtual string[] GetPossibleParametersToShowOnStrategyOverview()
	{
		return new string[16]
		{
			"Driver Name", "Sanitized Avg Lap Time", "Number of Laps in Stint", "Number of Green Laps in Stint", "Best Lap Time", "Best Theoretical Lap Time", "Lap Time Degradation", "Tyres Used", "Stint Start Time", "Stint End Time",
			"Stint Time", "Pit Stop Duration", "Energy Consumed in Stint", "Energy average", "Energy average Green Laps", "Energy average Yellow Laps"
		};
	}

	/// <summary>
	/// Opens the form with the current and possible parameters. Only OK writes the chosen list back
	/// to the options and requests a redraw.
	/// </summary>
	private void btn_OpenConfigForm_Click(object sender, EventArgs e)
	{
		StrategyOverviewConfigForm strategyOverviewConfigForm = new StrategyOverviewConfigForm(RaceVisualiserOptions.ParametersToShow.ToArray(), GetPossibleParametersToShowOnStrategyOverview());
		if (strategyOverviewConfigForm.ShowDialog() == System.Windows.Forms.DialogResult.OK)
		{
			List<string> strategyOverviewParameters = strategyOverviewConfigForm.GetStrategyOverviewParameters();
			RaceVisualiserOptions.UpdateListOfParametersToShow(strategyOverviewParameters);
			SetRefreshFlag();
		}
	}

	/// <summary>
	/// On OK the annotations are written to the options and also passed to UpdateListOfAnnotations
	/// before the redraw; cancel changes nothing.
	/// </summary>
	private void btn_EditAnnotations_Click(object sender, EventArgs e)
	{
		StrategyOverviewAnnotationConfigForm strategyOverviewAnnotationConfigForm = new StrategyOverviewAnnotationConfigForm(RaceVisualiserOptions.Annotations.ToArray());
		if (strategyOverviewAnnotationConfigForm.ShowDialog() == System.Windows.Forms.DialogResult.OK)
		{
			List<string> strategyOverviewAnnotations = strategyOverviewAnnotationConfigForm.GetStrategyOverviewAnnotations();
			RaceVisualiserOptions.UpdateListOfAnnotations(strategyOverviewAnnotations);
			UpdateListOfAnnotations(strategyOverviewAnnotations);
			SetRefreshFlag();
		}
	}

	/// <summary>
	/// ModifyContextMenuForStint runs on every stint click, but the menu is shown only for a single
	/// right click. The Tag is set just before Show so the menu handlers act on this stint.
	/// </summary>
	public void HandleStintClicked(object sender, StintClickedEventArgs e)
	{
		StrategyOverviewStint stint = e.ClickedStint;
		ModifyContextMenuForStint(myStintContextMenu, stint);
		if (e.MouseEventArgs.Button == MouseButtons.Right && e.MouseEventArgs.Clicks == 1)
		{
			myStintContextMenu.Tag = stint;
			((ToolStripDropDown)myStintContextMenu).Show((System.Windows.Forms.Control)this, e.MouseEventArgs.Location);
		}
	}

	/// <summary>
	/// Finds the stint in its car's DrawableElements by reference and returns the element before
	/// it. Returns null when the stint is first or is not found.
	/// </summary>
	private StrategyOverviewStint GetPreviousStint(StrategyOverviewStint aStint)
	{
		for (int num = 0; num < aStint.OwningCar.DrawableElements.Count(); num++)
		{
			if (aStint.OwningCar.DrawableElements[num] == aStint)
			{
				if (num == 0)
				{
					return null;
				}
				return aStint.OwningCar.DrawableElements[num - 1];
			}
		}
		return null;
	}

	/// <summary>
	/// Gets the stint back from the Tag of the menu that owns the clicked item. The form edits a
	/// clone of the stint's tyres and shows the previous stint's tyres, or null, for reference, so
	/// cancel leaves the stint unchanged.
	/// </summary>
	private void HandleContextMenuEditTyresForStint(object sender, EventArgs e)
	{
		StrategyOverviewStint strategyOverviewStint = (StrategyOverviewStint)((ContextMenuStrip)((System.Windows.Forms.ToolStripItem)sender).Owner).Tag;
		StrategyOverviewStint previousStint = GetPreviousStint(strategyOverviewStint);
		CarTyreSelectionForm carTyreSelectionForm = new CarTyreSelectionForm(strategyOverviewStint.StintTyres.Clone(), previousStint?.StintTyres);
		if (carTyreSelectionForm.ShowDialog() == System.Windows.Forms.DialogResult.OK)
		{
			StintTyresUIUpdateMessage stintTyresUIUpdateMessage = new StintTyresUIUpdateMessage(strategyOverviewStint.OwningCar.CarID, strategyOverviewStint.ID, strategyOverviewStint.StintIndex, carTyreSelectionForm.StintTyreSet, Guid.Empty, ControlID, new Guid[0]);
			// The owning car applies the message before it is broadcast, and the database message
			// below is built afterwards from the stint's StintTyres for all four corners.
			strategyOverviewStint.OwningCar.HandleStintTyresUIUpdateMessage(stintTyresUIUpdateMessage);
			SendUIUpdateMessage(stintTyresUIUpdateMessage);
			DbStintTyreMessage anAddDbMessage = new DbStintTyreMessage(strategyOverviewStint.ID, strategyOverviewStint.StintTyres.FLTyre.TyreID, strategyOverviewStint.StintTyres.FLTyre.TyreType, strategyOverviewStint.StintTyres.FLTyre.IsNew, strategyOverviewStint.StintTyres.FLTyre.AgeLifetime, strategyOverviewStint.StintTyres.FRTyre.TyreID, strategyOverviewStint.StintTyres.FRTyre.TyreType, strategyOverviewStint.StintTyres.FRTyre.IsNew, strategyOverviewStint.StintTyres.FRTyre.AgeLifetime, strategyOverviewStint.StintTyres.RLTyre.TyreID, strategyOverviewStint.StintTyres.RLTyre.TyreType, strategyOverviewStint.StintTyres.RLTyre.IsNew, strategyOverviewStint.StintTyres.RLTyre.AgeLifetime, strategyOverviewStint.StintTyres.RRTyre.TyreID, strategyOverviewStint.StintTyres.RRTyre.TyreType, strategyOverviewStint.StintTyres.RRTyre.IsNew, strategyOverviewStint.StintTyres.RRTyre.AgeLifetime);
			EventHandler<SubmitDBMessageEventArgs> submitDBInsertMessage = this.SubmitDBInsertMessage;
			if (submitDBInsertMessage != null)
			{
				submitDBInsertMessage(this, new SubmitDBMessageEventArgs(anAddDbMessage));
			}
			Refresh();
		}
	}

	/// <summary>
	/// On OK the override is broadcast, then two parameterised updates are raised with the same
	/// parameter list: one for the Stint row and one for the LapTable rows with this StintID. Only
	/// after that are the stint's DriverID and DriverReportName set locally.
	/// </summary>
	private void HandleContextMenuOverrideDriverForStint(object sender, EventArgs e)
	{
		StrategyOverviewStint strategyOverviewStint = (StrategyOverviewStint)((ContextMenuStrip)((System.Windows.Forms.ToolStripItem)sender).Owner).Tag;
		DriverSelectionForm driverSelectionForm = new DriverSelectionForm(strategyOverviewStint, strategyOverviewStint.OwningCar.GetDriverIDs());
		if (driverSelectionForm.ShowDialog() == System.Windows.Forms.DialogResult.OK)
		{
			DriverOverrideUIUpdateMessage driverOverrideUIUpdateMessage = new DriverOverrideUIUpdateMessage(strategyOverviewStint.OwningCar.CarID, Guid.Empty, strategyOverviewStint.ID, strategyOverviewStint.StintIndex, driverSelectionForm.DriverName);
			SendUIUpdateMessage(driverOverrideUIUpdateMessage);
			List<KeyValuePair<string, object>> list = new List<KeyValuePair<string, object>>();
			list.Add(new KeyValuePair<string, object>("@DriverName", driverSelectionForm.DriverName));
			list.Add(new KeyValuePair<string, object>("@StintID", strategyOverviewStint.ID.ToString()));
			DbUpdateMessage anAddDbMessage = new DbUpdateMessage("UPDATE Stint SET DriverID = @DriverName WHERE StintID = @StintID", list);
			EventHandler<SubmitDBMessageEventArgs> submitDBInsertMessage = this.SubmitDBInsertMessage;
			if (submitDBInsertMessage != null)
			{
				submitDBInsertMessage(this, new SubmitDBMessageEventArgs(anAddDbMessage));
			}
			anAddDbMessage = new DbUpdateMessage("UPDATE LapTable SET DriverID = @DriverName WHERE StintID = @StintID", list);
			EventHandler<SubmitDBMessageEventArgs> submitDBInsertMessage2 = this.SubmitDBInsertMessage;
			if (submitDBInsertMessage2 != null)
			{
				submitDBInsertMessage2(this, new SubmitDBMessageEventArgs(anAddDbMessage));
			}
			strategyOverviewStint.DriverID = driverSelectionForm.DriverName;
			strategyOverviewStint.DriverReportName = driverSelectionForm.DriverName;
		}
	}

	/// <summary>
	/// Hook for derived controls to change the stint menu before it may be shown; it does nothing
	/// here.
	/// </summary>
	protected virtual void ModifyContextMenuForStint(ContextMenuStrip menu, StrategyOverviewStint stint)
	{
	}

	/// <summary>
	/// Before each paint, copies the four tyre colours from application settings into
	/// RaceVisualiserOptions wherever they differ. Any change rebuilds the cached tyre text of
	/// every stint, so this paint already uses the new colours.
	/// </summary>
	protected override void OnPaint(PaintEventArgs e)
	{
		bool flag = false;
		if (RaceVisualiserOptions.NewTyreColour != Properties.Settings.Default.NewTyreColour)
		{
			RaceVisualiserOptions.NewTyreColour = Properties.Settings.Default.NewTyreColour;
			flag = true;
		}
		if (RaceVisualiserOptions.UsedTyreColour != Properties.Settings.Default.UsedTyreColour)
		{
			RaceVisualiserOptions.UsedTyreColour = Properties.Settings.Default.UsedTyreColour;
			flag = true;
		}
		if (RaceVisualiserOptions.UnchangedTyreColour != Properties.Settings.Default.UnchangedTyreColour)
		{
			RaceVisualiserOptions.UnchangedTyreColour = Properties.Settings.Default.UnchangedTyreColour;
			flag = true;
		}
		if (RaceVisualiserOptions.UsedInPreviousSessionTyreColour != Properties.Settings.Default.UsedInPreviousSessionTyreColour)
		{
			RaceVisualiserOptions.UsedInPreviousSessionTyreColour = Properties.Settings.Default.UsedInPreviousSessionTyreColour;
			flag = true;
		}
		// When the specification colours differ, the dictionary is cleared and refilled, not
		// merged, so keys removed from the user options also disappear here.
		if (!StringDictionaryComparer.Compare(RaceVisualiserOptions.TyreSpecificationColours, WinFormsControlsUserOptions.CustomTyreSpecificationColours))
		{
			RaceVisualiserOptions.TyreSpecificationColours.Clear();
			foreach (string key in WinFormsControlsUserOptions.CustomTyreSpecificationColours.Keys)
			{
				RaceVisualiserOptions.TyreSpecificationColours.Add(key, WinFormsControlsUserOptions.CustomTyreSpecificationColours[key]);
			}
			flag = true;
		}
		if (flag)
		{
			foreach (StrategyOverviewCar elementOwner in ElementOwners)
			{
				foreach (StrategyOverviewStint drawableElement in elementOwner.DrawableElements)
				{
					drawableElement.RefreshTyresUsedCacheStringValue();
				}
			}
		}
		base.OnPaint(e);
	}

	/// <summary>
	/// Lets derived controls raise SubmitDBInsertMessage; nothing happens when there are no
	/// subscribers.
	/// </summary>
	protected void SendDbMessage(IUIDbMessage aMessage)
	{
		EventHandler<SubmitDBMessageEventArgs> submitDBInsertMessage = this.SubmitDBInsertMessage;
		if (submitDBInsertMessage != null)
		{
			submitDBInsertMessage(this, new SubmitDBMessageEventArgs(aMessage));
		}
	}

	[System.Diagnostics.DebuggerNonUserCode]
	protected override void Dispose(bool disposing)
	{
		// The finally block makes sure the base is disposed even if disposing components throws.
		try
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
		}
		finally
		{
			base.Dispose(disposing);
		}
	}

	/// <summary>
	/// Creates the ribbon items, nests them in containers and adds RibbonBar1 to RibbonBar3 to
	/// Controls. The Edit Annotations click is wired here, while the config button is wired in the
	/// constructor. Each SetChildIndex(…, 0) brings a control to the front, so rbn_1, set last,
	/// ends up frontmost.
	/// </summary>
	[System.Diagnostics.DebuggerStepThrough]
	private void InitializeComponent()
	{
		this.ItemContainer1 = new DevComponents.DotNetBar.ItemContainer();
		this.ItemContainer233 = new DevComponents.DotNetBar.ItemContainer();
		this.chb_FutureStints = new DevComponents.DotNetBar.CheckBoxItem();
		this.ItemContainer500 = new DevComponents.DotNetBar.ItemContainer();
		this.chb_ShowAlternateStrategy = new DevComponents.DotNetBar.CheckBoxItem();
		this.RibbonBar2 = new DevComponents.DotNetBar.RibbonBar();
		this.btn_OpenConfigForm = new DevComponents.DotNetBar.ButtonItem();
		this.itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
		this.itemContainer5 = new DevComponents.DotNetBar.ItemContainer();
		this.chb_ColourTyresBySpecification = new DevComponents.DotNetBar.CheckBoxItem();
		this.itemContainer6 = new DevComponents.DotNetBar.ItemContainer();
		this.labelItem2 = new DevComponents.DotNetBar.LabelItem();
		this.cmb_StintColourMode = new DevComponents.DotNetBar.ComboBoxItem();
		this.itemContainer7 = new DevComponents.DotNetBar.ItemContainer();
		this.labelItem3 = new DevComponents.DotNetBar.LabelItem();
		this.tb_HeatMapRedThreshold = new DevComponents.DotNetBar.TextBoxItem();
		this.itemContainer8 = new DevComponents.DotNetBar.ItemContainer();
		this.labelItem4 = new DevComponents.DotNetBar.LabelItem();
		this.tb_DegradationHeatMapDatum = new DevComponents.DotNetBar.TextBoxItem();
		this.ItemContainer13 = new DevComponents.DotNetBar.ItemContainer();
		this.LabelItem1 = new DevComponents.DotNetBar.LabelItem();
		this.ItemContainer14 = new DevComponents.DotNetBar.ItemContainer();
		this.cmb_ColourMode = new DevComponents.DotNetBar.ComboBoxItem();
		this.ComboItem1 = new DevComponents.Editors.ComboItem();
		this.ComboItem2 = new DevComponents.Editors.ComboItem();
		this.ComboItem3 = new DevComponents.Editors.ComboItem();
		this.RibbonBar1 = new DevComponents.DotNetBar.RibbonBar();
		this.RibbonBar3 = new DevComponents.DotNetBar.RibbonBar();
		this.ItemContainer3 = new DevComponents.DotNetBar.ItemContainer();
		this.btn_EditAnnotations = new DevComponents.DotNetBar.ButtonItem();
		this.ItemContainer4 = new DevComponents.DotNetBar.ItemContainer();
		this.chb_ShowAnnotationLabels = new DevComponents.DotNetBar.CheckBoxItem();
		this.chb_ShowAnnotationMarkers = new DevComponents.DotNetBar.CheckBoxItem();
		base.SuspendLayout();
		this.rbn_1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_1.Location = new System.Drawing.Point(201, 116);
		this.rbn_1.Size = new System.Drawing.Size(1084, 100);
		this.rbn_1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer1.ItemSpacing = 4;
		this.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
		this.ItemContainer1.Name = "ItemContainer1";
		this.ItemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[2] { this.ItemContainer233, this.ItemContainer500 });
		this.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer233.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer233.Name = "ItemContainer233";
		this.ItemContainer233.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[1] { this.chb_FutureStints });
		this.ItemContainer233.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.chb_FutureStints.GlobalItem = false;
		this.chb_FutureStints.Name = "chb_FutureStints";
		this.chb_FutureStints.Text = "Show Future Stints";
		this.ItemContainer500.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer500.Name = "ItemContainer500";
		this.ItemContainer500.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[1] { this.chb_ShowAlternateStrategy });
		this.ItemContainer500.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.chb_ShowAlternateStrategy.GlobalItem = false;
		this.chb_ShowAlternateStrategy.Name = "chb_ShowAlternateStrategy";
		this.chb_ShowAlternateStrategy.Text = "Show Alternate Strategy";
		this.RibbonBar2.AutoOverflowEnabled = true;
		this.RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar2.ContainerControlProcessDialogKey = true;
		this.RibbonBar2.DragDropSupport = true;
		this.RibbonBar2.Items.AddRange(new DevComponents.DotNetBar.BaseItem[2] { this.btn_OpenConfigForm, this.itemContainer2 });
		this.RibbonBar2.ItemSpacing = 3;
		this.RibbonBar2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
		this.RibbonBar2.Location = new System.Drawing.Point(68, 276);
		this.RibbonBar2.Name = "RibbonBar2";
		this.RibbonBar2.Size = new System.Drawing.Size(347, 98);
		this.RibbonBar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
		this.RibbonBar2.TabIndex = 10;
		this.RibbonBar2.Text = "Configuration";
		this.RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.btn_OpenConfigForm.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Configuration_48;
		this.btn_OpenConfigForm.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
		this.btn_OpenConfigForm.Name = "btn_OpenConfigForm";
		this.btn_OpenConfigForm.SubItemsExpandWidth = 14;
		this.btn_OpenConfigForm.Text = "Select\r\nParameters";
		this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.itemContainer2.ItemSpacing = 0;
		this.itemContainer2.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
		this.itemContainer2.Name = "itemContainer2";
		this.itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[4] { this.itemContainer5, this.itemContainer6, this.itemContainer7, this.itemContainer8 });
		this.itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.itemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.itemContainer5.Name = "itemContainer5";
		this.itemContainer5.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[1] { this.chb_ColourTyresBySpecification });
		this.itemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.chb_ColourTyresBySpecification.GlobalItem = false;
		this.chb_ColourTyresBySpecification.Name = "chb_ColourTyresBySpecification";
		this.chb_ColourTyresBySpecification.Text = "Colour Tyres By Spec";
		this.itemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.itemContainer6.Name = "itemContainer6";
		this.itemContainer6.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[2] { this.labelItem2, this.cmb_StintColourMode });
		this.itemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.labelItem2.Name = "labelItem2";
		this.labelItem2.Text = "Colour Mode:";
		this.cmb_StintColourMode.ComboWidth = 140;
		this.cmb_StintColourMode.DropDownHeight = 106;
		this.cmb_StintColourMode.GlobalItem = false;
		this.cmb_StintColourMode.Name = "cmb_StintColourMode";
		this.cmb_StintColourMode.Text = "Predicted Strategy Type";
		this.itemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.itemContainer7.Name = "itemContainer7";
		this.itemContainer7.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[2] { this.labelItem3, this.tb_HeatMapRedThreshold });
		this.itemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.labelItem3.Name = "labelItem3";
		this.labelItem3.Text = "Heatmap Threshold (%):";
		this.tb_HeatMapRedThreshold.GlobalItem = false;
		this.tb_HeatMapRedThreshold.Name = "tb_HeatMapRedThreshold";
		this.tb_HeatMapRedThreshold.Text = "textBoxItem1";
		this.tb_HeatMapRedThreshold.WatermarkColor = System.Drawing.SystemColors.GrayText;
		this.itemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.itemContainer8.Name = "itemContainer8";
		this.itemContainer8.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[2] { this.labelItem4, this.tb_DegradationHeatMapDatum });
		this.itemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.labelItem4.Name = "labelItem4";
		this.labelItem4.Text = "Degradation Heatmap Datum (s)";
		this.tb_DegradationHeatMapDatum.GlobalItem = false;
		this.tb_DegradationHeatMapDatum.Name = "tb_DegradationHeatMapDatum";
		this.tb_DegradationHeatMapDatum.Text = "tb_DegradationHeatMapDatum";
		this.tb_DegradationHeatMapDatum.WatermarkColor = System.Drawing.SystemColors.GrayText;
		this.ItemContainer13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer13.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
		this.ItemContainer13.Name = "ItemContainer13";
		this.ItemContainer13.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[1] { this.LabelItem1 });
		this.ItemContainer13.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.LabelItem1.Name = "LabelItem1";
		this.LabelItem1.Stretch = true;
		this.LabelItem1.Text = "Colour Mode";
		this.LabelItem1.TextAlignment = System.Drawing.StringAlignment.Center;
		this.ItemContainer14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer14.Name = "ItemContainer14";
		this.ItemContainer14.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[1] { this.cmb_ColourMode });
		this.ItemContainer14.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.cmb_ColourMode.ComboWidth = 120;
		this.cmb_ColourMode.DropDownHeight = 106;
		this.cmb_ColourMode.DropDownWidth = 120;
		this.cmb_ColourMode.GlobalItem = false;
		this.cmb_ColourMode.Items.AddRange(new object[3] { this.ComboItem1, this.ComboItem2, this.ComboItem3 });
		this.cmb_ColourMode.Name = "cmb_ColourMode";
		this.cmb_ColourMode.Text = "ComboBoxItem1";
		this.ComboItem1.Text = "Category";
		this.ComboItem2.Text = "Car";
		this.ComboItem3.Text = "Tyre Manufacturer";
		this.RibbonBar1.AutoOverflowEnabled = true;
		this.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar1.ContainerControlProcessDialogKey = true;
		this.RibbonBar1.DragDropSupport = true;
		this.RibbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[1] { this.ItemContainer1 });
		this.RibbonBar1.ItemSpacing = 3;
		this.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
		this.RibbonBar1.Location = new System.Drawing.Point(421, 276);
		this.RibbonBar1.Name = "RibbonBar1";
		this.RibbonBar1.Size = new System.Drawing.Size(334, 98);
		this.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
		this.RibbonBar1.TabIndex = 11;
		this.RibbonBar1.Text = "Strategy Projection";
		this.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar3.AutoOverflowEnabled = true;
		this.RibbonBar3.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar3.ContainerControlProcessDialogKey = true;
		this.RibbonBar3.DragDropSupport = true;
		this.RibbonBar3.Items.AddRange(new DevComponents.DotNetBar.BaseItem[2] { this.ItemContainer3, this.ItemContainer4 });
		this.RibbonBar3.ItemSpacing = 3;
		this.RibbonBar3.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
		this.RibbonBar3.Location = new System.Drawing.Point(894, 222);
		this.RibbonBar3.Name = "RibbonBar3";
		this.RibbonBar3.Size = new System.Drawing.Size(366, 100);
		this.RibbonBar3.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
		this.RibbonBar3.TabIndex = 13;
		this.RibbonBar3.Text = "Strategy Annotations";
		this.RibbonBar3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.RibbonBar3.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer3.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
		this.ItemContainer3.Name = "ItemContainer3";
		this.ItemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[1] { this.btn_EditAnnotations });
		this.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.btn_EditAnnotations.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Tag;
		this.btn_EditAnnotations.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
		this.btn_EditAnnotations.Name = "btn_EditAnnotations";
		this.btn_EditAnnotations.SubItemsExpandWidth = 14;
		this.btn_EditAnnotations.Text = "Edit Annotations";
		this.btn_EditAnnotations.Click += new System.EventHandler(this.btn_EditAnnotations_Click);
		this.ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.ItemContainer4.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
		this.ItemContainer4.Name = "ItemContainer4";
		this.ItemContainer4.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[2] { this.chb_ShowAnnotationLabels, this.chb_ShowAnnotationMarkers });
		this.ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.chb_ShowAnnotationLabels.GlobalItem = false;
		this.chb_ShowAnnotationLabels.Name = "chb_ShowAnnotationLabels";
		this.chb_ShowAnnotationLabels.Text = "Show Labels";
		this.chb_ShowAnnotationMarkers.GlobalItem = false;
		this.chb_ShowAnnotationMarkers.Name = "chb_ShowAnnotationMarkers";
		this.chb_ShowAnnotationMarkers.Text = "Show Markers";
		base.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
		base.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		base.Controls.Add(this.RibbonBar3);
		base.Controls.Add(this.RibbonBar1);
		base.Controls.Add(this.RibbonBar2);
		base.HorizontalResolution = 0.42069434989788973;
		base.Name = "StrategyOverview";
		base.Size = new System.Drawing.Size(1549, 666);
		base.Controls.SetChildIndex(this.RibbonBar2, 0);
		base.Controls.SetChildIndex(this.RibbonBar1, 0);
		base.Controls.SetChildIndex(this.RibbonBar3, 0);
		base.Controls.SetChildIndex(this.rbn_1, 0);
		base.ResumeLayout(false);
	}
}
