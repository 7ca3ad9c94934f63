/*
 * Describes one ribbon button as text, an untyped image object and a click callback, all fixed at
 * construction.
 */
namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    /// <summary>
    /// Callback for a button click, which receives only the sender.
    /// </summary>
    public delegate void HandleButtonClick(object sender);

    public class HHRibbonButton
    {
        public HHRibbonButton(string aButtonText, object aButtonImage, HandleButtonClick aCommand)
        {
            ButtonText = aButtonText;
            ButtonImage = aButtonImage;
            Command = aCommand;
        }

        public object ButtonImage { get; }

        public string ButtonText { get; }

        public HandleButtonClick Command { get; }
    }
}
