// Stand-in for DevExpress.LookAndFeel.DefaultLookAndFeel (DevExpress): the component that sets the skin all DevExpress
// controls of the program draw with. It keeps the skin name it is given; the stand-in controls draw plainly.
using System.ComponentModel;

namespace DevExpress.LookAndFeel
{
    [ToolboxItem(false)]
    public class DefaultLookAndFeel : Component
    {
        public DefaultLookAndFeel()
        {
        }

        public DefaultLookAndFeel(IContainer container) : this()
        {
            container?.Add(this);
        }

        public UserLookAndFeel LookAndFeel => UserLookAndFeel.Default;
    }
}
