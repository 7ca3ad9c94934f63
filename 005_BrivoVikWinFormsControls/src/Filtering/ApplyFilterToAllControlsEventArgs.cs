/*
 * Carries the filter as the XML string GetFilterString built when the event was raised.
 */
namespace BrivoVik.WinFormsControls.Filtering
{
    public class ApplyFilterToAllControlsEventArgs : EventArgs
    {
        public string FilterString { get; set; }
        public ApplyFilterToAllControlsEventArgs(string filterString)
        {
            FilterString = filterString;
        }
    }
}
