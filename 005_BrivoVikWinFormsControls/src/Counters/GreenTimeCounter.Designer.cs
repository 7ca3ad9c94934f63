using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Counters
{
    partial class GreenTimeCounter
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lbl_SessionTimeCounter = new BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(components);
            this.SuspendLayout();
            // 
            // lbl_SessionTimeCounter
            // 
            this.lbl_SessionTimeCounter.BackColor = System.Drawing.Color.Transparent;
            this.lbl_SessionTimeCounter.Font = new System.Drawing.Font("Microsoft Sans Serif", 45.34472F);
            this.lbl_SessionTimeCounter.Location = new System.Drawing.Point(-1, 0);
            this.lbl_SessionTimeCounter.Name = "lbl_SessionTimeCounter";
            this.lbl_SessionTimeCounter.ReferenceText = null;
            this.lbl_SessionTimeCounter.Size = new System.Drawing.Size(357, 158);
            this.lbl_SessionTimeCounter.TabIndex = 0;
            this.lbl_SessionTimeCounter.Text = "00:00:00";
            this.lbl_SessionTimeCounter.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // GreenTimeCounter
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lbl_SessionTimeCounter);
            this.Name = "GreenTimeCounter";
            this.Size = new System.Drawing.Size(586, 220);
            this.ResumeLayout(false);

        }

        #endregion

        // State storage


        private System.Drawing.Color color1 = System.Drawing.Color.White;
        private System.Drawing.Color color2 = System.Drawing.Color.White;
        private Guid _controlID = Guid.NewGuid();
        private bool myIsCorrectBackColour;
        private BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText lbl_SessionTimeCounter;
        private BrivoVik.Core.Definitions.Enums.eTrackStatus _currentTrackStatusForDrawing = Core.Definitions.Enums.eTrackStatus.Unknown;
        private BrivoVik.Core.Definitions.Enums.eTrackStatus _currentTrackStatus = Core.Definitions.Enums.eTrackStatus.Unknown;
        private bool myBlockFlash;
        private List<YellowFlagSegment> _yellowFlagSegments = new List<YellowFlagSegment>();
        private List<YellowFlagSegment> _redFlagSegments = new List<YellowFlagSegment>();

        private class YellowFlagSegment
        {
            public YellowFlagSegment(Guid id, BrivoVik.Core.Definitions.Enums.eTrackStatus trackStatus, double startTime, double endTime)
            {
                Id = id;
                TrackStatus = trackStatus;
                StartTime = startTime;
                EndTime = endTime;
            }
            public Guid Id { get; }
            public BrivoVik.Core.Definitions.Enums.eTrackStatus TrackStatus { get; }
            public double StartTime { get; }
            public double EndTime { get; set; }
        }
    }
}
