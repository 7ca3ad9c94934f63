// The settings store that 005's WinFormsControlsUserOptions and controls read and write
// (Properties.Settings.Default), in the form Visual Studio's settings designer gives it.
using System.Configuration;

namespace BrivoVik.WinFormsControls.Properties
{
    internal sealed partial class Settings : ApplicationSettingsBase
    {
        /// <summary>
        /// Synchronized wraps the new instance so that reads and writes of its values go through a
        /// lock. The static field is set once, on first use of the type, giving the one store
        /// everything shares.
        /// </summary>
        private static Settings defaultInstance = (Settings)Synchronized(new Settings());

        /// <summary>
        /// Every caller gets this same instance; values changed on it live in memory and are
        /// written out only when Save is called.
        /// </summary>
        public static Settings Default => defaultInstance;

        // Mono's settings provider writes a setting still at its default (never set) with an empty
        // value, which loads again as Color.Empty, 0 or "": each such setting takes its value first.
        public Settings()
        {
            // SettingsSaving is raised on each Save before any value is written, so the loop below
            // runs just ahead of every write.
            SettingsSaving += (sender, e) =>
            {
                foreach (SettingsPropertyValue value in PropertyValues)
                {
                    // Read first: Mono knows a value is its default only once it has been read.
                    object currentValue = value.PropertyValue;
                    // Assigning the value it already holds clears UsingDefaultValue and marks the
                    // entry dirty. The real value, for example Purple for BestTimeOverallColour,
                    // is then written instead of an empty one.
                    if (value.UsingDefaultValue) value.PropertyValue = currentValue;
                }
            };
        }

        /// <summary>
        /// Every setting below follows one pattern. The indexer key must match the property name
        /// exactly, and the getter's cast must match the property type. When no stored value
        /// exists, the DefaultSettingValue string is converted to that type, for example "Purple"
        /// to the named Color.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("Purple")]
        public Color BestTimeOverallColour
        {
            // The indexer returns object, so the cast unboxes or converts the reference; a stored
            // value of another type would throw here.
            get => (Color)this["BestTimeOverallColour"];
            set => this["BestTimeOverallColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Blue")]
        public Color BestTimeInClassColour
        {
            get => (Color)this["BestTimeInClassColour"];
            set => this["BestTimeInClassColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Green")]
        public Color BestTimeForCarColour
        {
            get => (Color)this["BestTimeForCarColour"];
            set => this["BestTimeForCarColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Yellow")]
        public Color BestTimeForDriverColour
        {
            get => (Color)this["BestTimeForDriverColour"];
            set => this["BestTimeForDriverColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Orange")]
        public Color BestTimeForStintColour
        {
            get => (Color)this["BestTimeForStintColour"];
            set => this["BestTimeForStintColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Red")]
        public Color SlowerProjectedTimeColour
        {
            get => (Color)this["SlowerProjectedTimeColour"];
            set => this["SlowerProjectedTimeColour"] = value;
        }

        /// <summary>
        /// Bool defaults are the strings "True" and "False", parsed by the bool converter.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool GlobalInvertHeatMap
        {
            get => (bool)this["GlobalInvertHeatMap"];
            set => this["GlobalInvertHeatMap"] = value;
        }

        /// <summary>
        /// Every track status colour defaults to Transparent, a colour with alpha 0.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("Transparent")]
        public Color TrackStatusYellowColour
        {
            get => (Color)this["TrackStatusYellowColour"];
            set => this["TrackStatusYellowColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Transparent")]
        public Color TrackStatusFCYColour
        {
            get => (Color)this["TrackStatusFCYColour"];
            set => this["TrackStatusFCYColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Transparent")]
        public Color TrackStatusVSCColour
        {
            get => (Color)this["TrackStatusVSCColour"];
            set => this["TrackStatusVSCColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Transparent")]
        public Color TrackStatusPrepareForFCYColour
        {
            get => (Color)this["TrackStatusPrepareForFCYColour"];
            set => this["TrackStatusPrepareForFCYColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Transparent")]
        public Color TrackStatusCode60Colour
        {
            get => (Color)this["TrackStatusCode60Colour"];
            set => this["TrackStatusCode60Colour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Transparent")]
        public Color TrackStatusSlowZoneColour
        {
            get => (Color)this["TrackStatusSlowZoneColour"];
            set => this["TrackStatusSlowZoneColour"] = value;
        }

        /// <summary>
        /// The default string goes through the Font type converter and becomes an 8.25-point font
        /// of that family.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("Microsoft Sans Serif, 8.25pt")]
        public System.Drawing.Font DefaultScoreboardFont
        {
            get => (System.Drawing.Font)this["DefaultScoreboardFont"];
            set => this["DefaultScoreboardFont"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool DefaultScoreboardInSeconds
        {
            get => (bool)this["DefaultScoreboardInSeconds"];
            set => this["DefaultScoreboardInSeconds"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool DefaultScoreboardBlackBackground
        {
            get => (bool)this["DefaultScoreboardBlackBackground"];
            set => this["DefaultScoreboardBlackBackground"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("True")]
        public bool DefaultScoreboardAutosizeColumns
        {
            get => (bool)this["DefaultScoreboardAutosizeColumns"];
            set => this["DefaultScoreboardAutosizeColumns"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("True")]
        public bool DefaultScoreboardShowHeaderRow
        {
            get => (bool)this["DefaultScoreboardShowHeaderRow"];
            set => this["DefaultScoreboardShowHeaderRow"] = value;
        }

        /// <summary>
        /// An empty default string gives an empty string as the starting value.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string DefaultReferenceCar
        {
            get => (string)this["DefaultReferenceCar"];
            set => this["DefaultReferenceCar"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool RefuelCompensatedPitTimesEnabled
        {
            get => (bool)this["RefuelCompensatedPitTimesEnabled"];
            set => this["RefuelCompensatedPitTimesEnabled"] = value;
        }

        /// <summary>
        /// A "0" default becomes zero of the property's own type, int or double. Each getter's cast
        /// must name that exact type, since unboxing a boxed int as double, or the reverse, throws.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public double SecondsToAddPerLapOfFuelUsed
        {
            get => (double)this["SecondsToAddPerLapOfFuelUsed"];
            set => this["SecondsToAddPerLapOfFuelUsed"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public double TimeForTyreAndDriverChange
        {
            get => (double)this["TimeForTyreAndDriverChange"];
            set => this["TimeForTyreAndDriverChange"] = value;
        }

        /// <summary>
        /// The tyre colours default to named colours, converted from their names in the same way as
        /// the best-time colours.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("Green")]
        public Color NewTyreColour
        {
            get => (Color)this["NewTyreColour"];
            set => this["NewTyreColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Orange")]
        public Color UsedTyreColour
        {
            get => (Color)this["UsedTyreColour"];
            set => this["UsedTyreColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Gray")]
        public Color UnchangedTyreColour
        {
            get => (Color)this["UnchangedTyreColour"];
            set => this["UnchangedTyreColour"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("Yellow")]
        public Color UsedInPreviousSessionTyreColour
        {
            get => (Color)this["UsedInPreviousSessionTyreColour"];
            set => this["UsedInPreviousSessionTyreColour"] = value;
        }

        /// <summary>
        /// These int settings are stored and read back as plain numbers, with 0 as the default.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public int UnitsScheme
        {
            get => (int)this["UnitsScheme"];
            set => this["UnitsScheme"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public int ProjectedLapTimeCalculationMode
        {
            get => (int)this["ProjectedLapTimeCalculationMode"];
            set => this["ProjectedLapTimeCalculationMode"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public int FormulaEDefaultPower
        {
            get => (int)this["FormulaEDefaultPower"];
            set => this["FormulaEDefaultPower"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public int FormulaEPowerMode
        {
            get => (int)this["FormulaEPowerMode"];
            set => this["FormulaEPowerMode"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public int FomulaEAttackModeLength
        {
            // The key must stay spelled exactly as the property name; any change to it reads as a
            // different setting, which starts from its default and leaves the saved value behind.
            get => (int)this["FomulaEAttackModeLength"];
            set => this["FomulaEAttackModeLength"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public int FomulaENumberOfActivations
        {
            get => (int)this["FomulaENumberOfActivations"];
            set => this["FomulaENumberOfActivations"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public double ExtraTimeSessionElapsedTimeLimit
        {
            get => (double)this["ExtraTimeSessionElapsedTimeLimit"];
            set => this["ExtraTimeSessionElapsedTimeLimit"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public double MaximumExtratime
        {
            get => (double)this["MaximumExtratime"];
            set => this["MaximumExtratime"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool ForceCarsOnTrackAtSectors
        {
            get => (bool)this["ForceCarsOnTrackAtSectors"];
            set => this["ForceCarsOnTrackAtSectors"] = value;
        }

        /// <summary>
        /// Unlike the settings around it, this one has no DefaultSettingValue, so callers cannot
        /// count on a dictionary being there before one has been saved.
        /// </summary>
        [UserScopedSetting]
        public BeldeVel.Core.NETStandard.Helpers.SerializableStringDictionary CustomCarMakesOrTeamsColours
        {
            get => (BeldeVel.Core.NETStandard.Helpers.SerializableStringDictionary)this["CustomCarMakesOrTeamsColours"];
            set => this["CustomCarMakesOrTeamsColours"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public int DefaultColouringMode
        {
            get => (int)this["DefaultColouringMode"];
            set => this["DefaultColouringMode"] = value;
        }

        /// <summary>
        /// Also has no DefaultSettingValue, so the same holds for this dictionary.
        /// </summary>
        [UserScopedSetting]
        public BeldeVel.Core.NETStandard.Helpers.SerializableStringDictionary CustomTyreSpecificationColours2
        {
            get => (BeldeVel.Core.NETStandard.Helpers.SerializableStringDictionary)this["CustomTyreSpecificationColours2"];
            set => this["CustomTyreSpecificationColours2"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string IndycarTelemetryBaseExportDirectory
        {
            get => (string)this["IndycarTelemetryBaseExportDirectory"];
            set => this["IndycarTelemetryBaseExportDirectory"] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public double IndycarTelemetryTimezoneOffset
        {
            // A double with a "0" default; the getter's cast must stay double to match the stored
            // type.
            get => (double)this["IndycarTelemetryTimezoneOffset"];
            set => this["IndycarTelemetryTimezoneOffset"] = value;
        }

        /// <summary>
        /// The default "Auto" is converted to the enum member with that name, so renaming that
        /// member would break the default. The fully qualified type name must match the enum's
        /// namespace.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("Auto")]
        public BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing.eTelemetrySource IndycarTelemetrySource
        {
            get => (BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing.eTelemetrySource)this["IndycarTelemetrySource"];
            set => this["IndycarTelemetrySource"] = value;
        }
    }
}
