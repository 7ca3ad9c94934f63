/*
 * Tells FilterChanged subscribers the source: Code for setters and applies, GlobalFilter for
 * string loads and throttled updates.
 */
namespace BrivoVik.WinFormsControls.Filtering
{
    public class FilterChangedEventArgs : EventArgs
    {
        public eFilterObjectUpdateSource FilterObjectUpdateSource { get; set; }

        public FilterChangedEventArgs(eFilterObjectUpdateSource aFilterObjectUpdateSource)
        {
            this.FilterObjectUpdateSource = aFilterObjectUpdateSource;
        }
    }
}
