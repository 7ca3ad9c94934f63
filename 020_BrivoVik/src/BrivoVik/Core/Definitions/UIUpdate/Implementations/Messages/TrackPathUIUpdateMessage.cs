/*
 * Carries a track path string and whether it is a plugin parameter, addressed to all items or to
 * one item id. The path can be set only through a constructor or a derived class. Clone keeps the
 * item id, so a clone of an "All" message stays "All".
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TrackPathUIUpdateMessage : BaseUIUpdateMessage
    {
        protected string myPath;

        public string Path
        {
            get { return myPath; }
        }

        public bool IsPluginParameter { get; set; }

        public TrackPathUIUpdateMessage(string path, bool isPlugin) : base("All")
        {
            myPath = path;
            this.IsPluginParameter = isPlugin;
        }
        
        public TrackPathUIUpdateMessage(string anID, string path, bool isPlugin) : base(anID)
        {
            myPath = path;
            this.IsPluginParameter = isPlugin;
        }

        public override IUIUpdateMessage Clone()
        {
            return new TrackPathUIUpdateMessage(myItemID, this.myPath, this.IsPluginParameter);
        }
    }
}
