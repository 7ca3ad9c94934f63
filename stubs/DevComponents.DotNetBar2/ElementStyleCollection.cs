// Stand-in for DevComponents.DotNetBar.ElementStyleCollection (DevComponents DotNetBar): the named styles a control holds.
using System.Collections.ObjectModel;

namespace DevComponents.DotNetBar
{
    public class ElementStyleCollection : Collection<ElementStyle>
    {
        public ElementStyle this[string name]
        {
            get
            {
                foreach (ElementStyle s in this)
                    if (s.Name == name) return s;
                return null;
            }
        }
    }
}
