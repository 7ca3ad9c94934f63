/*
 * Holds the application's display colours and user preferences in one static place. The best-time
 * and track-status colours live in static fields; LoadSettings fills them from
 * Properties.Settings.Default and SaveSettings writes them back before persisting, while the
 * User_settings properties read and write the settings object directly. Colour setters turn
 * Color.Empty into Color.Transparent, and each track-status setter raises
 * TrackStatusColoursChanged so listeners can repaint. Until LoadSettings runs, the colour fields
 * hold default(Color), which is Color.Empty.
 */
using System;
using System.Drawing;

using BeldeVel.Core.NETStandard.Helpers;

using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.WinFormsControls
{
  public static class WinFormsControlsUserOptions
  {
    #region Colours_for_GUI

    /// <summary>
    /// These are in-memory copies of the colour settings and reach disk only through SaveSettings.
    /// </summary>
    private static Color _slowerProjectedTimeColour;
    private static Color _bestTimeOverallColour;
    private static Color _bestTimeInClassColour;
    private static Color _bestTimeForCarColour;
    private static Color _bestTimeForDriverColour;
    private static Color _bestTimeForStintColour;

    /// <summary>
    /// There are six track-status colours; TrackStatusCode120Colour has no field of its own.
    /// </summary>
    private static Color _trackStatusYellowColour;
    private static Color _trackStatusFCYColour;
    private static Color _trackStatusVSCColour;
    private static Color _trackStatusPrepareForFCYColour;
    private static Color _trackStatusCode60Colour;
    private static Color _trackStatusSlowZoneColour;

    /// <summary>
    /// Like the colours, this is kept in memory and synced with the settings only by LoadSettings
    /// and SaveSettings.
    /// </summary>
    private static bool _globalInvertHeatMap = false;

    /// <summary>
    /// Raised with a null sender and empty args on every track-status setter call, even when the
    /// colour does not change; a subscriber that never unsubscribes stays referenced by this static
    /// event for the life of the process.
    /// </summary>
    public static event EventHandler TrackStatusColoursChanged;

    public static Color BestTimeOverallColour
    {
      get { return _bestTimeOverallColour; }
      set
      {
        // Empty is stored as Transparent, so an unset colour reads back as Transparent rather than
        // Empty; the other best-time setters follow the same rule.
        if (value == System.Drawing.Color.Empty)
          value = System.Drawing.Color.Transparent;
        _bestTimeOverallColour = value;
      }
    }

    public static Color BestTimeInClassColour
    {
      get { return _bestTimeInClassColour; }
      set
      {
        if (value == System.Drawing.Color.Empty)
          value = System.Drawing.Color.Transparent;
        _bestTimeInClassColour = value;
      }
    }

    public static Color BestTimeForCarColour
    {
      get { return _bestTimeForCarColour; }
      set
      {
        if (value == System.Drawing.Color.Empty)
          value = System.Drawing.Color.Transparent;
        _bestTimeForCarColour = value;
      }
    }

    public static Color BestTimeForDriverColour
    {
      get { return _bestTimeForDriverColour; }
      set
      {
        if (value == System.Drawing.Color.Empty)
          value = System.Drawing.Color.Transparent;
        _bestTimeForDriverColour = value;
      }
    }

    public static Color BestTimeForStintColour
    {
      get { return _bestTimeForStintColour; }
      set
      {
        if (value == System.Drawing.Color.Empty)
          value = System.Drawing.Color.Transparent;
        _bestTimeForStintColour = value;
      }
    }

    public static Color SlowerProjectedTimeColour
    {
      get { return _slowerProjectedTimeColour; }
      set
      {
        if (value == System.Drawing.Color.Empty)
          value = System.Drawing.Color.Transparent;
        _slowerProjectedTimeColour = value;
      }
    }

    /// <summary>
    /// This is a plain pass-through with no normalisation and no event.
    /// </summary>
    public static bool GlobalInvertHeatMap { get => _globalInvertHeatMap; set => _globalInvertHeatMap = value; }

    #region TrackStatusColours
    public static Color TrackStatusYellowColour { get => _trackStatusYellowColour;
      set
      {
        // The same Empty-to-Transparent rule applies here, and the event fires after the field is
        // updated, so handlers read the new value.
        _trackStatusYellowColour = value == Color.Empty ? Color.Transparent : value;
        TrackStatusColoursChanged?.Invoke(null, EventArgs.Empty);
      }
    }
    public static Color TrackStatusFCYColour { get => _trackStatusFCYColour;
      set
      {
        _trackStatusFCYColour = value == Color.Empty ? Color.Transparent : value;
        TrackStatusColoursChanged?.Invoke(null, EventArgs.Empty);
      }
    }
    public static Color TrackStatusVSCColour { get => _trackStatusVSCColour;
      set
      {
        _trackStatusVSCColour = value == Color.Empty ? Color.Transparent : value;
        TrackStatusColoursChanged?.Invoke(null, EventArgs.Empty);
      }
    }
    public static Color TrackStatusPrepareForFCYColour { get => _trackStatusPrepareForFCYColour;
      set
      {
        _trackStatusPrepareForFCYColour = value == Color.Empty ? Color.Transparent : value;
        TrackStatusColoursChanged?.Invoke(null, EventArgs.Empty);
      }
    }
    public static Color TrackStatusCode60Colour { get => _trackStatusCode60Colour;
      set
      {
        _trackStatusCode60Colour = value == Color.Empty ? Color.Transparent : value;
        TrackStatusColoursChanged?.Invoke(null, EventArgs.Empty);
      }
    }
    public static Color TrackStatusSlowZoneColour { get => _trackStatusSlowZoneColour;
      set
      {
        _trackStatusSlowZoneColour = value == Color.Empty ? Color.Transparent : value;
        TrackStatusColoursChanged?.Invoke(null, EventArgs.Empty);
      }
    }
    /// <summary>
    /// This alias forwards both ways to the slow-zone colour, so setting it also raises
    /// TrackStatusColoursChanged.
    /// </summary>
    [Obsolete("Use TrackStatusSlowZoneColour instead.")]
    public static Color TrackStatusCode120Colour { get => TrackStatusSlowZoneColour; set => TrackStatusSlowZoneColour = value; }

    /// <summary>
    /// Green and Chequered share Color.Green, and Red is fixed at Color.Red; none of these can be
    /// configured. Code120 and ESC both use the slow-zone colour, and any status not listed gets
    /// Transparent. Before LoadSettings, the configurable entries return Color.Empty.
    /// </summary>
    public static Color GetTrackStatusColour(eTrackStatus trackStatus)
    {
      return trackStatus switch
      {
        eTrackStatus.Green => Color.Green,
        eTrackStatus.Chequered => Color.Green,
        eTrackStatus.Yellow => TrackStatusYellowColour,
        eTrackStatus.Red => Color.Red,
        eTrackStatus.FCY => TrackStatusFCYColour,
        eTrackStatus.VSC => TrackStatusVSCColour,
        eTrackStatus.YellowFCYReady => TrackStatusPrepareForFCYColour,
        eTrackStatus.Code120 => TrackStatusSlowZoneColour,
        eTrackStatus.Code60 => TrackStatusCode60Colour,
        eTrackStatus.ESC => TrackStatusSlowZoneColour,
        _ => Color.Transparent
      };
    }

    #endregion TrackStatusColours
    #endregion Colours_for_GUI

    #region User_settings

    /// <summary>
    /// Properties in this region read and write Properties.Settings.Default directly, so a set is
    /// seen at once by every reader but is written to disk only when Save runs, through
    /// SaveSettings or the lazy dictionary getters below.
    /// </summary>
    public static System.Drawing.Font DefaultScoreboardFont { get => Properties.Settings.Default.DefaultScoreboardFont; set => Properties.Settings.Default.DefaultScoreboardFont = value; }

    public static bool DefaultScoreboardDisplaySeconds { get => Properties.Settings.Default.DefaultScoreboardInSeconds; set => Properties.Settings.Default.DefaultScoreboardInSeconds = value; }

    public static bool DefaultScoreboardBlackBackground { get => Properties.Settings.Default.DefaultScoreboardBlackBackground; set => Properties.Settings.Default.DefaultScoreboardBlackBackground = value; }

    public static bool DefaultScoreboardAutosizeColumns { get => Properties.Settings.Default.DefaultScoreboardAutosizeColumns; set => Properties.Settings.Default.DefaultScoreboardAutosizeColumns = value; }

    public static string DefaultReferenceCar { get => Properties.Settings.Default.DefaultReferenceCar; set => Properties.Settings.Default.DefaultReferenceCar = value; }

    public static bool RefuelCompensatedPitTimesEnabled { get => Properties.Settings.Default.RefuelCompensatedPitTimesEnabled; set => Properties.Settings.Default.RefuelCompensatedPitTimesEnabled = value; }

    public static double SecondsToAddPerLapOfFuelUsed { get => Properties.Settings.Default.SecondsToAddPerLapOfFuelUsed; set => Properties.Settings.Default.SecondsToAddPerLapOfFuelUsed = value; }

    public static double TimeForTyreAndDriverChange { get => Properties.Settings.Default.TimeForTyreAndDriverChange; set => Properties.Settings.Default.TimeForTyreAndDriverChange = value; }

    /// <summary>
    /// Tyre colours pass through unchanged, unlike the GUI colours above, so Empty is not turned
    /// into Transparent here.
    /// </summary>
    public static Color NewTyreColour { get => Properties.Settings.Default.NewTyreColour; set => Properties.Settings.Default.NewTyreColour = value; }

    public static Color UsedTyreColour { get => Properties.Settings.Default.UsedTyreColour; set => Properties.Settings.Default.UsedTyreColour = value; }

    public static Color UnchangedTyreColour { get => Properties.Settings.Default.UnchangedTyreColour; set => Properties.Settings.Default.UnchangedTyreColour = value; }

    public static Color UsedInPreviousSessionTyreColour { get => Properties.Settings.Default.UsedInPreviousSessionTyreColour; set => Properties.Settings.Default.UsedInPreviousSessionTyreColour = value; }

    /// <summary>
    /// The enum is stored as an int, and the cast does not validate, so a stored number with no
    /// matching member comes back as that raw value.
    /// </summary>
    public static eUnitsScheme UnitsScheme { get => (eUnitsScheme)Properties.Settings.Default.UnitsScheme; set => Properties.Settings.Default.UnitsScheme = (int)value; }

    public static eProjectedLapCalculationMode ProjectedLapTimeCalculationMode { get => (eProjectedLapCalculationMode)Properties.Settings.Default.ProjectedLapTimeCalculationMode; set => Properties.Settings.Default.ProjectedLapTimeCalculationMode = (int)value; }

    public static int FormulaEDefaultPower { get => Properties.Settings.Default.FormulaEDefaultPower; set => Properties.Settings.Default.FormulaEDefaultPower = value; }

    public static int FormulaEPowerMode { get => Properties.Settings.Default.FormulaEPowerMode; set => Properties.Settings.Default.FormulaEPowerMode = value; }

    public static int FomulaEAttackModeLength { get => Properties.Settings.Default.FomulaEAttackModeLength; set => Properties.Settings.Default.FomulaEAttackModeLength = value; }

    public static int FomulaENumberOfActivations { get => Properties.Settings.Default.FomulaENumberOfActivations; set => Properties.Settings.Default.FomulaENumberOfActivations = value; }

    public static double ExtraTimeSessionElapsedTimeLimit { get => Properties.Settings.Default.ExtraTimeSessionElapsedTimeLimit; set => Properties.Settings.Default.ExtraTimeSessionElapsedTimeLimit = value; }

    public static double MaximumExtratime { get => Properties.Settings.Default.MaximumExtratime; set => Properties.Settings.Default.MaximumExtratime = value; }

    public static bool ForceCarsOnTrackAtSectors
    {
      get { return Properties.Settings.Default.ForceCarsOnTrackAtSectors; }
      set { Properties.Settings.Default.ForceCarsOnTrackAtSectors = value; }
    }

    public static SerializableStringDictionary CustomCarMakesOrTeamsColours
    {
      get
      {
        // A missing dictionary is created and saved at once; Save persists every pending setting,
        // so a first read here also commits any unsaved changes made elsewhere.
        if (Properties.Settings.Default.CustomCarMakesOrTeamsColours == null)
        {
          Properties.Settings.Default.CustomCarMakesOrTeamsColours = new SerializableStringDictionary();
          Properties.Settings.Default.Save();
        }

        return Properties.Settings.Default.CustomCarMakesOrTeamsColours;
      }

      set { Properties.Settings.Default.CustomCarMakesOrTeamsColours = value; }
    }

    public static eDefaultColouringMode DefaultColouringMode
    {
      get { return (eDefaultColouringMode)Properties.Settings.Default.DefaultColouringMode; }
      set { Properties.Settings.Default.DefaultColouringMode = (int)value; }
    }

    public static SerializableStringDictionary CustomTyreSpecificationColours
    {
      get
      {
        // Backed by the CustomTyreSpecificationColours2 setting, with the same create-and-save on
        // first read as the car colours.
        if (Properties.Settings.Default.CustomTyreSpecificationColours2 == null)
        {
          Properties.Settings.Default.CustomTyreSpecificationColours2 = new SerializableStringDictionary();
          Properties.Settings.Default.Save();
        }

        return Properties.Settings.Default.CustomTyreSpecificationColours2;
      }

      set { Properties.Settings.Default.CustomTyreSpecificationColours2 = value; }
    }

    #endregion

    /// <summary>
    /// The in-memory colours must be copied into the settings object before Save, or the stored
    /// values stay as they were; User_settings values need no copy because they already live there.
    /// </summary>
    public static void SaveSettings()
    {
      Properties.Settings.Default.BestTimeOverallColour = BestTimeOverallColour;
      Properties.Settings.Default.BestTimeInClassColour = BestTimeInClassColour;
      Properties.Settings.Default.BestTimeForCarColour = BestTimeForCarColour;
      Properties.Settings.Default.BestTimeForDriverColour = BestTimeForDriverColour;
      Properties.Settings.Default.BestTimeForStintColour = BestTimeForStintColour;
      Properties.Settings.Default.SlowerProjectedTimeColour = SlowerProjectedTimeColour;
      Properties.Settings.Default.GlobalInvertHeatMap = GlobalInvertHeatMap;
      Properties.Settings.Default.TrackStatusYellowColour = TrackStatusYellowColour;
      Properties.Settings.Default.TrackStatusFCYColour = TrackStatusFCYColour;
      Properties.Settings.Default.TrackStatusVSCColour = TrackStatusVSCColour;
      Properties.Settings.Default.TrackStatusPrepareForFCYColour = TrackStatusPrepareForFCYColour;
      Properties.Settings.Default.TrackStatusCode60Colour = TrackStatusCode60Colour;
      Properties.Settings.Default.TrackStatusSlowZoneColour = TrackStatusSlowZoneColour;

      Properties.Settings.Default.Save();
    }

    /// <summary>
    /// Delegates to the settings Upgrade call, which brings in values stored by an earlier
    /// installation; calling it before LoadSettings makes the loaded colours reflect those values.
    /// </summary>
    public static void UpgradeSettings()
    {
      Properties.Settings.Default.Upgrade();
    }

    /// <summary>
    /// Every stored colour is copied through its property setter, so the Empty-to-Transparent rule
    /// applies on load and each track-status assignment raises TrackStatusColoursChanged.
    /// </summary>
    public static void LoadSettings()
    {
      // Best-time colours get no fallback, so a stored Empty loads as Transparent and stays that
      // way.
      BestTimeOverallColour = Properties.Settings.Default.BestTimeOverallColour;
      BestTimeInClassColour = Properties.Settings.Default.BestTimeInClassColour;
      BestTimeForCarColour = Properties.Settings.Default.BestTimeForCarColour;
      BestTimeForDriverColour = Properties.Settings.Default.BestTimeForDriverColour;
      BestTimeForStintColour = Properties.Settings.Default.BestTimeForStintColour;
      SlowerProjectedTimeColour = Properties.Settings.Default.SlowerProjectedTimeColour;
      GlobalInvertHeatMap = Properties.Settings.Default.GlobalInvertHeatMap;
      TrackStatusYellowColour = Properties.Settings.Default.TrackStatusYellowColour;
      TrackStatusFCYColour = Properties.Settings.Default.TrackStatusFCYColour;
      TrackStatusVSCColour = Properties.Settings.Default.TrackStatusVSCColour;
      TrackStatusPrepareForFCYColour = Properties.Settings.Default.TrackStatusPrepareForFCYColour;
      TrackStatusCode60Colour = Properties.Settings.Default.TrackStatusCode60Colour;
      TrackStatusSlowZoneColour = Properties.Settings.Default.TrackStatusSlowZoneColour;

      _ = BestTimeOverallColour;

      // A stored Empty has already become Transparent in the setter, so both Empty and Transparent
      // load as Yellow or Fuchsia, and each replaced colour raises the event a second time. Color
      // equality also compares the named-colour state, so a zero-alpha colour built from ARGB
      // values does not match and is kept.
      if (TrackStatusYellowColour == Color.Transparent)
        TrackStatusYellowColour = Color.Yellow;
      if (TrackStatusFCYColour == Color.Transparent)
        TrackStatusFCYColour = Color.Fuchsia;
      if (TrackStatusVSCColour == Color.Transparent)
        TrackStatusVSCColour = Color.Fuchsia;
      if (TrackStatusPrepareForFCYColour == Color.Transparent)
        TrackStatusPrepareForFCYColour = Color.Yellow;
      if (TrackStatusCode60Colour == Color.Transparent)
        TrackStatusCode60Colour = Color.Fuchsia;
      if (TrackStatusSlowZoneColour == Color.Transparent)
        TrackStatusSlowZoneColour = Color.Fuchsia;
    }
  }
}
