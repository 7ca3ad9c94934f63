/*
 * Carries the FilterObject that RaiseAddFilterToProject passes to AddFilterToProject subscribers.
 */
namespace BrivoVik.WinFormsControls.Filtering
{
    public class AddFilterToProjectEventArgs : EventArgs
    {
        public FilterObject FilterObject { get; set; }

        public AddFilterToProjectEventArgs(FilterObject aFilterObject)
        {
            this.FilterObject = aFilterObject;
        }
    }
}
