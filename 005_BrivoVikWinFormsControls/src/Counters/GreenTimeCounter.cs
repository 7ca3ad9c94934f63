/*
 * Shows a session timer on a gradient background coloured by track status. ReceiveUIUpdateMessage
 * records yellow-type (FCY, slow zone yellow, speed limit yellow) and red flag segments keyed by
 * ID, and a reset message clears everything. PaintControl, driven by session status messages,
 * picks the time to display from those segments and then calls UpdateSessionStatus. That method
 * sets color1 and color2 and refreshes, so OnPaint draws the new gradient. Clicking the label
 * stops flashing until the status changes or the flash window ends.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Xml;

namespace BrivoVik.WinFormsControls.Counters
{
    public partial class GreenTimeCounter : System.Windows.Forms.UserControl, IUIUpdateControl, IWorksheetControl
    {
        public GreenTimeCounter()
        {
            InitializeComponent();
            this.SizeChanged += GreenTimeCounter_SizeChanged;
            lbl_SessionTimeCounter.MouseClick += Lbl_SessionTimeCounter_MouseClick;
            this.Dock = System.Windows.Forms.DockStyle.Fill;
            this.Name = "Green Timer";

        }

        /// <summary>
        /// Sets the flash block; PaintControl and UpdateSessionStatus clear it again.
        /// </summary>
        private void Lbl_SessionTimeCounter_MouseClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            myBlockFlash = true;
        }

        private void GreenTimeCounter_SizeChanged(object sender, EventArgs e)
        {
            // Keeps the auto-sizing label covering the whole control so its text scales with it.
            lbl_SessionTimeCounter.Location = new System.Drawing.Point(0, 0);
            lbl_SessionTimeCounter.Size = Size;
        }


        public bool CanBeSavedInLayout => true;

        public System.Guid ControlID => _controlID;

        public bool IsAddedToProject { get => false; set { } }

        public bool ReinitializationFlag { get; set; }

        public bool RenameAllowed => true;

        public bool RequiresPaint => true;

        public bool RunsInUIThread => true;

        public System.Windows.Forms.Control WorksheetControl => this;

        public System.Drawing.Icon WorksheetIcon => null;

        public string WorksheetName
        {
            get => Name;
            // WorksheetNameChanged is raised only on a real change, so assigning the current name
            // does nothing.
            set
            {
                if (value == Name)
                {
                    return;
                }
                Name = value;
                this.WorksheetNameChanged?.Invoke(this, value);
            }
        }

        public bool UseBulkInitialization => false;

        public event AddNewWorksheetEventHandler AddNewWorksheet;

        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;

        public event WorksheetNameChangedEventHandler WorksheetNameChanged;

        public List<IUIUpdateMessage> BroadcastUIUpdateMessages() => null;

        public bool CloseWorksheet() => true;
        public List<IUIDbMessage> GetDatabaseMessages() => null;

        public Core.Definitions.UIUpdate.Implementations.DatabaseRequest[] GetDatabaseRequests()
        {

            // Asks for a single SessionData request with no arguments, tagged with this control's
            // ID.
            return new[] { new Core.Definitions.UIUpdate.Implementations.DatabaseRequest(Core.Definitions.Enums.eDatabaseRequestType.SessionData, new string[] { }, ControlID) };
        }

        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID) => null;

        public HHRibbonBar[] GetRibbonBars() => null;

        public DevComponents.DotNetBar.RibbonBar[] GetRibbonBar() => null;

        public IProjectObject GetWorksheetProjectControl() => null;

        public void LoadFromXML(XmlElement parentXMLElement)
        {

        }

        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {

            // Black slow-zone and speed-limit states count as green when choosing the timer text;
            // the raw status is still passed to UpdateSessionStatus below for colouring.
            Core.Definitions.Enums.eTrackStatus status = aSessionUIUpdateMessage.TrackStatus;
            if (status == Core.Definitions.Enums.eTrackStatus.SlowZoneBlack || status == Core.Definitions.Enums.eTrackStatus.SpeedLimitBlack)
            {
                status = Core.Definitions.Enums.eTrackStatus.Green;
            }
            if(status != _currentTrackStatus)
            {
                myBlockFlash = false;
            }
            _currentTrackStatus = status;
            
            if (aSessionUIUpdateMessage.SessionType == eSessionType.Green)
            {
                // Under a yellow-type status the label shows the length of the green run that
                // ended with the latest yellow. With one segment that is its start time; otherwise
                // it is the latest start minus the previous segment's end, so segments 100–160 and
                // 400–… give 240. With no segment recorded yet, the text is left as it was.
                if(_currentTrackStatus == eTrackStatus.FCY || _currentTrackStatus == eTrackStatus.SlowZoneYellow || _currentTrackStatus == eTrackStatus.SpeedLimitYellow)
                {
                    if (_yellowFlagSegments.Count == 1)
                    {
                        lbl_SessionTimeCounter.Text = LapTimeStrings.GetTimeString(Math.Round(_yellowFlagSegments[0].StartTime));
                    }
                    else if (_yellowFlagSegments.Count > 1)
                    {
                        lbl_SessionTimeCounter.Text = LapTimeStrings.GetTimeString(Math.Round(_yellowFlagSegments[_yellowFlagSegments.Count - 1].StartTime - _yellowFlagSegments[_yellowFlagSegments.Count - 2].EndTime));
                    }

                }
                else if (_yellowFlagSegments.Count == 0)
                {
                    // With no yellow recorded, the green run is the whole session time.
                    lbl_SessionTimeCounter.Text = LapTimeStrings.GetTimeString(Math.Round(aSessionUIUpdateMessage.SessionTime));
                }
                else
                {
                    // Otherwise the run started when the last yellow ended; for example, session
                    // time 500 with a last end of 160 shows 340.
                    lbl_SessionTimeCounter.Text = LapTimeStrings.GetTimeString(Math.Round(aSessionUIUpdateMessage.SessionTime - _yellowFlagSegments.Last().EndTime));
                }
            }
            else
            {
                // Other session types show the session time minus the summed length of red
                // segments; for example, reds at 100–130 and 200–260 remove 90 from 1000, showing
                // 910.
                double red = 0;

                if(_redFlagSegments.Any())
                {
                    red = _redFlagSegments.Sum(x => x.EndTime - x.StartTime);
                }
                

                lbl_SessionTimeCounter.Text = LapTimeStrings.GetTimeString(Math.Round(aSessionUIUpdateMessage.SessionTime - red));
            }

            // Flashing is requested only when the status changed less than 10 seconds ago;
            // double.MaxValue means no change time is known.
            UpdateSessionStatus(aSessionUIUpdateMessage.TrackStatus, aFlashFlag, (aSessionUIUpdateMessage.SecondsSinceLastStatusChange != double.MaxValue && aSessionUIUpdateMessage.SecondsSinceLastStatusChange < 10));
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {

            // A reset clears all segments and flash state, shows the grey unknown-status gradient
            // and empties the label. Setting myIsCorrectBackColour to false makes the next
            // UpdateSessionStatus recolour.
            if (anUpdateMessage is ResetUIUpdateMessage)
            {
                _currentTrackStatus = Core.Definitions.Enums.eTrackStatus.Unknown;
                _currentTrackStatusForDrawing = Core.Definitions.Enums.eTrackStatus.Unknown;
                _yellowFlagSegments.Clear();
                _redFlagSegments.Clear();
                myBlockFlash = false;
                myIsCorrectBackColour = false;
                color1 = Color.Silver;
                color2 = Color.FromArgb(64, 64, 64);
                lbl_SessionTimeCounter.Text = "";
                lbl_SessionTimeCounter.ForeColor = Color.White;
                Refresh();
                return;
            }



            // Segment messages are upserted by ID: a new ID adds a segment, while a known one only
            // moves its EndTime. Both lists stay sorted by StartTime, so PaintControl's last and
            // second-to-last entries are the latest in time. Statuses other than the yellow types
            // and Red are ignored.
            if (anUpdateMessage is YellowFlagSegmentUIUpdateMessage yellowFlagMsg)
            {
                if(yellowFlagMsg.TrackStatus == eTrackStatus.FCY || yellowFlagMsg.TrackStatus == eTrackStatus.SpeedLimitYellow || yellowFlagMsg.TrackStatus == eTrackStatus.SlowZoneYellow)
                {
                    var segment = _yellowFlagSegments.FirstOrDefault(x => x.Id == yellowFlagMsg.ID);
                    if(segment == null)
                    {
                        segment = new YellowFlagSegment(yellowFlagMsg.ID, yellowFlagMsg.TrackStatus, yellowFlagMsg.StartTime, yellowFlagMsg.EndTime);
                        _yellowFlagSegments.Add(segment);
                    }
                    else
                    {
                        segment.EndTime = yellowFlagMsg.EndTime;
                    }

                    _yellowFlagSegments.Sort((x,y) => x.StartTime.CompareTo(y.StartTime));

                    
                }
                else if(yellowFlagMsg.TrackStatus == eTrackStatus.Red)
                {
                    var segment = _redFlagSegments.FirstOrDefault(x => x.Id == yellowFlagMsg.ID);
                    if (segment == null)
                    {
                        segment = new YellowFlagSegment(yellowFlagMsg.ID, yellowFlagMsg.TrackStatus, yellowFlagMsg.StartTime, yellowFlagMsg.EndTime);
                        _redFlagSegments.Add(segment);
                    }
                    else
                    {
                        segment.EndTime = yellowFlagMsg.EndTime;
                    }

                    _redFlagSegments.Sort((x, y) => x.StartTime.CompareTo(y.StartTime));
                }
                
            }

        }

        public void SaveToXML(XmlElement parentXMLElement)
        {

        }

        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            Graphics g1 = e.Graphics;
            // With no width or height (e.g. docked in a collapsed panel) there is nothing to paint, and
            // the gradient brush refuses an empty rectangle.
            if (Width <= 0 || Height <= 0) return;
            // Draws a 45-degree gradient from color1 to color2, the colours chosen by
            // UpdateSessionStatus.
            LinearGradientBrush linearGradientBrush1 = new LinearGradientBrush(new System.Drawing.Rectangle(new Point(0, 0), new Size(Width, this.Height)), color1, color2, 45);
            g1.FillRectangle(linearGradientBrush1, ClientRectangle);
        }

        public void UpdateSessionStatus(eTrackStatus aStatus, bool aFlag, bool aShouldFlash)
        {
            // A click block ends once the flash window is over or the status differs from the one
            // last drawn.
            if((myBlockFlash && !aShouldFlash) || _currentTrackStatusForDrawing != aStatus)
            {
                myBlockFlash = false;
            }


            // The control recolours when a new status with a positive underlying value arrives,
            // and on every call within the flash window so the colours can alternate with aFlag.
            // It also recolours while the flash-off colours are still showing.
            if ((aStatus != _currentTrackStatusForDrawing && aStatus > 0) || aShouldFlash || !myIsCorrectBackColour)
            {
                _currentTrackStatusForDrawing = aStatus;
                
                switch (aStatus)
                {
                    case eTrackStatus.Unknown:
                        this.color1 = Color.Silver;
                        this.color2 = Color.FromArgb(64, 64, 64);
                        break;
                    case eTrackStatus.Chequered:
                        // Chequered shows white with black text on the on phase, when not
                        // flashing, or when flashing is blocked; otherwise it shows black with
                        // white text.
                        if (aFlag || !aShouldFlash || myBlockFlash)
                        {
                            this.color1 = Color.White;
                            this.color2 = Color.White;
                            lbl_SessionTimeCounter.ForeColor = Color.Black;
                            myIsCorrectBackColour = true;
                        }
                        else
                        {
                            this.color1 = Color.Black;
                            this.color2 = Color.Black;
                            lbl_SessionTimeCounter.ForeColor = Color.White;
                            myIsCorrectBackColour = false;
                        }
                        break;
                    default:
                        Color startColor = WinFormsControlsUserOptions.GetTrackStatusColour(aStatus);
                        if (aFlag || !aShouldFlash || myBlockFlash)
                        {
                            color1 = startColor;
                            // The second gradient colour is each channel at 75%, so (255, 200, 0)
                            // becomes (191, 150, 0).
                            color2 = Color.FromArgb((int)(startColor.R * 0.75f), (int)(startColor.G * 0.75f), (int)(startColor.B * 0.75f));
                            lbl_SessionTimeCounter.ForeColor = Color.Black;
                            myIsCorrectBackColour = true;
                        }
                        else
                        {
                            this.color1 = Color.Black;
                            this.color2 = Color.Black;
                            lbl_SessionTimeCounter.ForeColor = startColor;
                            // The off phase shows a black background with the status colour as
                            // text; false forces the next call to redraw, so the normal colours
                            // return once flashing stops.
                            myIsCorrectBackColour = false;
                        }
                        break;
                }

                Refresh();
            }
            

        }
    }
}
