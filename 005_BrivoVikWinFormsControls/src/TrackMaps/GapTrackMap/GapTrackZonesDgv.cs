/*
 * A grid of GapTrackMapZone rows built on OptionsDGV. The container constructor registers the
 * grid, so it is disposed along with that container, which is how the edit form creates it.
 */
using BeldeVel.Core;
using BeldeVel.Core.WinForms;
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.TrackMaps.GapTrackMap
{
    public class GapTrackZonesDgv : OptionsDGV<GapTrackMapZone>
    {
        public GapTrackZonesDgv()
        {
            InitializeComponent();
        }
        public GapTrackZonesDgv(IContainer container)
        {
            container.Add(this);
            InitializeComponent();
        }
        private IContainer components;
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }
    }
}
