/*
 * Holds the display options of a scoreboard grid and hands each change to whichever view
 * subscribes, using one dedicated delegate event per option. Private fields are seeded from
 * application settings. Most option setters store a value and raise their event only when the
 * value really differs. PushOptions replays the current values so a freshly attached view can
 * catch up. SaveToXML and LoadFromXML use the same element names under a
 * "ScoreboardAppearanceOptions" child, and loading goes through the setters. The Execute methods
 * raise parameterless command events, and ScoreboardColumnOptions is a plain per-column record.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text.Json;
using System.Windows.Forms;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using static BrivoVik.WinFormsControls.Scoreboards.ScoreboardAppearanceViewModel;
using BrivoVik.WinFormsControls.Properties;
using BrivoVik.Core.Definitions;
using PropertyChanged;

namespace BrivoVik.WinFormsControls.Scoreboards {
    public class ScoreboardAppearanceViewModel: INotifyPropertyChanged {

        private static readonly BeldeVel.Core.NETStandard.Logging.ExtendedLogger logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        /// <summary>
        /// These visibility flags are plain auto-properties that raise no event, so changing one
        /// after a view has read it notifies nobody. All default to true except
        /// ColorWithTrackStatusVisible, which starts false.
        /// </summary>
        public bool UnhighlightAllRowsVisible { get; set; } = true;
        public bool HighlightAllRowsVisible { get; set; } = true;
        public bool ColumnConfigVisible { get; set; } = true;
        public bool AutoSizeColumnsCheckboxVisible { get; set; } = true;
        public bool AutoSizeColumnsButtonVisible { get; set; } = true;
        public bool AutoSizeRowsButtonVisible { get; set; } = true;
        public bool CopyToClipboardVisible { get; set; } = true;
        public bool ColorWithTrackStatusVisible { get; set; }

        /// <summary>
        /// This is only stored here; callers invoke it to obtain the current column parameters from
        /// whoever built this view model.
        /// </summary>
        public Func<ColumnOptionsFormParameters> GetColumnOptionsFormParameters { get; }

        /// <summary>
        /// These initial values are read from Settings.Default once, at construction; later changes
        /// to the settings do not reach an existing instance. The row-number option is the
        /// exception and always starts off.
        /// </summary>
        private bool myBlackBackground = Settings.Default.DefaultScoreboardBlackBackground;
        private bool myLaptimeInSeconds = Settings.Default.DefaultScoreboardInSeconds;
        private bool myShowRowNumber = false;
        private bool myAutoSizeColumnsToggle = Settings.Default.DefaultScoreboardAutosizeColumns;
        private Font myFont = Settings.Default.DefaultScoreboardFont;
        private bool myShowHeaderRow = Settings.Default.DefaultScoreboardShowHeaderRow;

        public ScoreboardAppearanceViewModel(Func<ColumnOptionsFormParameters> aGetColumnOptionsFormParameters) {
            this.GetColumnOptionsFormParameters = aGetColumnOptionsFormParameters;
        }
        
        /// <summary>
        /// myFont must be non-null when the setter runs, because Equals is called on it.
        /// </summary>
        public Font Font {
            get { return myFont; }
            set {
                // Font.Equals compares by value, so assigning a different Font instance with the
                // same family, size, style and unit counts as no change and raises nothing.
                if (!myFont.Equals(value)) {
                    myFont = value;
                    if (ChangeDGVFont != null) {
                        ChangeDGVFont(value);
                    }
                }
            }
        }

        /// <summary>
        /// Same guard as the other option setters: assigning the current value does nothing. For
        /// example, loading "True" while the field is already true fires no event, which is why
        /// PushOptions exists.
        /// </summary>
        public bool BlackBackground {
            get { return myBlackBackground; }
            set {
                if (myBlackBackground != value) {
                    myBlackBackground = value;
                    if (ChangeBlackBackground != null) {
                        ChangeBlackBackground(myBlackBackground);
                    }
                }
            }
        }
        public bool LaptimeInSeconds {
            get { return myLaptimeInSeconds; }
            set {
                if (myLaptimeInSeconds != value) {
                    myLaptimeInSeconds = value;
                    if (ChangeLaptimeInSeconds != null) {
                        ChangeLaptimeInSeconds(myLaptimeInSeconds);
                    }
                }
            }
        }
        
        public bool AutoSizeColumnsToggle {
            get { return myAutoSizeColumnsToggle; }
            set {
                if (myAutoSizeColumnsToggle != value) {
                    myAutoSizeColumnsToggle = value;
                    if (AutosizeColumnsToggleChanged != null) {
                        AutosizeColumnsToggleChanged(myAutoSizeColumnsToggle);
                    }
                }
            }
        }
        
        public bool ShowHeaderRow {
            get { return myShowHeaderRow; }
            set {
                if (myShowHeaderRow != value) {
                    myShowHeaderRow = value;
                    if (ShowHeaderRowChanged != null) {
                        ShowHeaderRowChanged(myShowHeaderRow);
                    }
                }
            }
        }

        public bool ShowRowNumber {
            get { return myShowRowNumber; }
            set {
                if (myShowRowNumber != value) {
                    myShowRowNumber = value;
                    if (ShowRowNumberChanged != null) {
                        ShowRowNumberChanged(myShowRowNumber);
                    }
                }
            }
        }

        /// <summary>
        /// Each of these events receives the new value, not the old one.
        /// </summary>
        public event ChangeBlackBackgroundEventHandler ChangeBlackBackground;
        public event ChangeLaptimeInSecondsEventHandler ChangeLaptimeInSeconds;
        public event AutosizeColumnsToggleChangedEventHandler AutosizeColumnsToggleChanged;
        public event ShowHeaderRowChangedEventHandler ShowHeaderRowChanged;
        public event ShowRowNumberChangedEventHandler ShowRowNumberChanged;
        /// <summary>
        /// This carries no detail about what changed. Only LaptimeInSpeed and PushOptions raise it.
        /// </summary>
        public event EventHandler ScoreboardAppearanceOptionsChanged;

        /// <summary>
        /// Copied from the global flag at construction; later changes to the global do not update
        /// this field.
        /// </summary>
        private bool _lapTimeInSpeed = BrivoVikCoreGlobals.ShowLapTimesAsSpeed;
        public bool LaptimeInSpeed {
            get { return _lapTimeInSpeed ; }
            set {
                if (_lapTimeInSpeed  != value) {
                    _lapTimeInSpeed  = value;
                    // This is the only property in the class that raises PropertyChanged. The
                    // generic options event is raised first, then the named property notification.
                    ScoreboardAppearanceOptionsChanged?.Invoke(this, new EventArgs());
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LaptimeInSpeed)));
                }
            }
        }
        /// <summary>
        /// Raises every value-carrying event with the current state, whether or not anything
        /// changed, so a view that subscribes late or after a load gets in sync. ShowRowNumber is
        /// not replayed here; a subscriber learns of it only through its setter.
        /// </summary>
        public void PushOptions() {
            
            if (ChangeBlackBackground != null) {
                ChangeBlackBackground(myBlackBackground);
            }
            if (ChangeLaptimeInSeconds != null) {
                ChangeLaptimeInSeconds(myLaptimeInSeconds);
            }
            if (ChangeDGVFont != null) {
                ChangeDGVFont(this.Font);
            }
            if (ShowHeaderRowChanged != null) {
                ShowHeaderRowChanged(myShowHeaderRow);
            }
            if (ColorWithTrackStatusChanged != null) {
                ColorWithTrackStatusChanged(_colorWithTrackStatus);
            }
            if (AutosizeColumnsToggleChanged != null) {
                AutosizeColumnsToggleChanged(myAutoSizeColumnsToggle);
            }
            
            // The generic notification comes last, so its listeners see every specific update
            // already applied.
            ScoreboardAppearanceOptionsChanged?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// This default comes from the code, not from Settings.Default.
        /// </summary>
        private bool _colorWithTrackStatus = true;
        public bool ColorWithTrackStatus {
            get { return this._colorWithTrackStatus; }
            set {
                if (this._colorWithTrackStatus != value) {
                    this._colorWithTrackStatus = value;
                    if (this.ColorWithTrackStatusChanged != null) {
                        this.ColorWithTrackStatusChanged(this._colorWithTrackStatus);
                    }
                }
            }
        }

        public event ColorWithTrackStatusChangedEventHandler ColorWithTrackStatusChanged;
        public event AutosizeColumnsEventHandler AutosizeColumns;
        public event AutosizeRowsEventHandler AutosizeRows;
        public event ChangeDGVFontEventHandler ChangeDGVFont;

        /// <summary>
        /// The new element is created through the parent's owner document, so it can be appended to
        /// that parent. Calling this twice appends two elements; LoadFromXML would then apply both
        /// in document order, and the later values win.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement) {
            XmlDocument xmldoc = parentXMLElement.OwnerDocument;
            XmlElement xmlElem = null;
            xmlElem = xmldoc.CreateElement("ScoreboardAppearanceOptions");


            // bool.ToString writes "True" or "False", which bool.Parse in LoadFromXML reads back.
            // LaptimeInSpeed is not written.
            XMLHelperFunctions.WriteToXML(xmldoc, "BlackBackground", (this.BlackBackground).ToString(), xmlElem);
            XMLHelperFunctions.WriteToXML(xmldoc, "LaptimeInSeconds", (this.LaptimeInSeconds).ToString(), xmlElem);
            XMLHelperFunctions.WriteToXML(xmldoc, "AutoSizeColumnsToggle", (this.AutoSizeColumnsToggle).ToString(), xmlElem);
            XMLHelperFunctions.WriteToXML(xmldoc, "ShowHeaderRow", (myShowHeaderRow).ToString(), xmlElem);
            XMLHelperFunctions.WriteToXML(xmldoc, "ShowRowNumber", (myShowRowNumber).ToString(), xmlElem);
            XMLHelperFunctions.WriteToXML(xmldoc, "ColorWithTrackStatus", (this._colorWithTrackStatus).ToString(), xmlElem);

            // The invariant conversion keeps the stored text independent of the current culture,
            // for example the decimal separator in the size, so a file saved under one culture
            // loads under another.
            TypeConverter converter = TypeDescriptor.GetConverter(typeof(Font));
            XMLHelperFunctions.WriteToXML(xmldoc, "Font", converter.ConvertToInvariantString(this.Font), xmlElem);

            parentXMLElement.AppendChild(xmlElem);
        }

        /// <summary>
        /// Every child named "ScoreboardAppearanceOptions" is processed, and unknown element names
        /// are ignored. An option with no element keeps its current value. Values go through the
        /// setters, so events fire only for values that differ.
        /// </summary>
        public void LoadFromXML(XmlElement parentXMLElement) {
            foreach (XmlNode saveNode in parentXMLElement.ChildNodes) {
                if (saveNode.Name == "ScoreboardAppearanceOptions") {
                    foreach (XmlNode xmlNode in saveNode.ChildNodes) {
                        switch (xmlNode.Name) {
                            case "BlackBackground":
                                // bool.Parse throws FormatException on text other than true or
                                // false, in any casing. That exception leaves the method, so
                                // options already read stay applied and the rest are skipped. Only
                                // the font has its own error handling.
                                this.BlackBackground = bool.Parse(xmlNode.InnerText);

                                break;
                            case "LaptimeInSeconds":
                                this.LaptimeInSeconds = bool.Parse(xmlNode.InnerText);
                                break;
                            case "AutoSizeColumnsToggle":
                                this.AutoSizeColumnsToggle = bool.Parse(xmlNode.InnerText);
                                break;
                            case "Font":
                                TypeConverter converter = TypeDescriptor.GetConverter(typeof(Font));
                                try {
                                    // If conversion fails, the exception is logged and the current
                                    // font is kept, so one unreadable font string does not stop
                                    // the other options from loading.
                                    this.Font = (Font)converter.ConvertFromInvariantString(xmlNode.InnerText);
                                } catch (Exception ex) {
                                    logger.Error(ex, "{A65BD732-E9D9-47B8-B9AF-0A687A5E388C}", $@"Error loading font from XML file: {xmlNode.InnerText}");
                                }
                                break;
                            case "ShowHeaderRow":
                                this.ShowHeaderRow = bool.Parse(xmlNode.InnerText);
                                break;
                            case "ShowRowNumber":
                                this.ShowRowNumber = bool.Parse(xmlNode.InnerText);
                                break;

                            case "ColorWithTrackStatus":
                                this.ColorWithTrackStatus = bool.Parse(xmlNode.InnerText);
                                break;
                        }
                    }
                }
            }
            
        }

        /// <summary>
        /// The bool parameter of each of these delegates is the option's new value.
        /// </summary>
        public delegate void ColorWithTrackStatusChangedEventHandler(bool colorWithTrackStatus);
        public delegate void AutosizeColumnsEventHandler();
        public delegate void AutosizeRowsEventHandler();
        public delegate void ChangeDGVFontEventHandler(Font aFont);
        public delegate void ChangeBlackBackgroundEventHandler(bool aBlackBackground);
        public delegate void ChangeLaptimeInSecondsEventHandler(bool aLaptimeInSeconds);
        public delegate void AutosizeColumnsToggleChangedEventHandler(bool anAutoSizeColumnsToggle);
        public delegate void ShowHeaderRowChangedEventHandler(bool showHeaderRow);
        public delegate void ShowRowNumberChangedEventHandler(bool showRowNumber);

        public event HighlightAllRowsEventHandler HighlightAllRows;
        public delegate void HighlightAllRowsEventHandler();

        public event UnhighlightAllRowsEventHandler UnhighlightAllRows;
        public delegate void UnhighlightAllRowsEventHandler();

        public event CopyToClipboardEventHandler CopyToClipboard;
        public delegate void CopyToClipboardEventHandler();

        /// <summary>
        /// These command methods only raise their parameterless event; with no subscriber nothing
        /// happens. The work itself, such as resizing or copying, is done by the handler.
        /// </summary>
        public void ExecuteAutoSizeColumns() {
            this.AutosizeColumns?.Invoke();
        }

        public void ExecuteAutoSizeRows() {
            this.AutosizeRows?.Invoke();
        }
        public void ExecuteHighlightAllRows() {
            this.HighlightAllRows?.Invoke();
        }

        public void ExecuteUnhighlightAllRows() {
            this.UnhighlightAllRows?.Invoke();
        }

        public void ExecuteCopyToClipboard() {
            this.CopyToClipboard?.Invoke();
        }


        public event EventHandler<UpdateScoreboardColumnsEventArgs> UpdateScoreboardColumns;

        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// The given parameters are wrapped unchanged in the event args, and a null is passed
        /// through as is.
        /// </summary>
        public void ExecuteUpdateScoreboardColumns(ColumnOptionsFormParameters p) {
            this.UpdateScoreboardColumns?.Invoke(this, new UpdateScoreboardColumnsEventArgs {ColumnOptionsFormParameters = p});
        }
    }
    
    /// <summary>
    /// The PropertyChanged attribute makes the Fody PropertyChanged weaver add
    /// INotifyPropertyChanged to these auto-properties at build time, so bound editors see changes
    /// without hand-written setters.
    /// </summary>
    [Serializable]
    [AddINotifyPropertyChangedInterface]
    public class ScoreboardColumnOptions {

        public bool ColumnVisible { get; set; }

        public string ColumnDisplayName { get; set; }

        public string ColumnOriginalDisplayName { get; set; }

        public int ColumnOrder { get; set; }
        public string AdditionalInformation { get; set; }

        public string ColumnName { get; set; }

        public int GroupID { get; set; }

        /// <summary>
        /// IsDeltaAble marks a column that may take part in a delta comparison, and IsInDelta marks
        /// one that currently does. DeltaReference is stored as given.
        /// </summary>
        public bool IsInDelta { get; set; }
        public bool IsDeltaAble { get; set; }
        public string DeltaReference { get; set; }
        public bool IsColumnInScoreboard { get; set; }

        public ScoreboardColumnOptions(bool aColumnVisible, string aColumnDisplayName, string anOriginalColumnDisplayName, int aColumnIndex, int aColumnOrder, string anAdditionalInformation, int aGroupID, string aColumnName, bool aIsInDelta, bool aIsDeltaAble, string aDeltaReference,
        bool aIsColumnInScoreboard) {
            this.ColumnVisible = aColumnVisible;
            this.ColumnDisplayName = aColumnDisplayName;
            this.ColumnOriginalDisplayName = anOriginalColumnDisplayName;
            this.ColumnOrder = aColumnOrder;
            this.AdditionalInformation = anAdditionalInformation;
            this.GroupID = aGroupID;
            this.ColumnName = aColumnName;
            this.IsDeltaAble = aIsDeltaAble;
            this.IsInDelta = aIsInDelta;
            this.DeltaReference = aDeltaReference;
            this.IsColumnInScoreboard = aIsColumnInScoreboard;
        }

        /// <summary>
        /// List controls that show these objects without a display member use ToString, so they
        /// show the user-facing name. A null display name shows as empty.
        /// </summary>
        public override string ToString() {
            return ColumnDisplayName;
        }
    }
}
