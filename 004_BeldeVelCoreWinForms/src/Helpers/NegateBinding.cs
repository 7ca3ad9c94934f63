/*
 * Wraps a WinForms Binding that shows and stores the inverse of a bool member, converting
 * implicitly so it can be passed to DataBindings.Add.
 */
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.Helpers
{
    public class NegateBinding
    {
        string propertyName;
        object dataSource;
        string dataMember;

        public NegateBinding(string propertyName, object dataSource, string dataMember)
        {
            this.propertyName = propertyName;
            this.dataSource = dataSource;
            this.dataMember = dataMember;
        }

        public static implicit operator Binding(NegateBinding eb)
        {
            Binding b = new Binding(eb.propertyName, eb.dataSource, eb.dataMember, false, DataSourceUpdateMode.OnPropertyChanged);
            // One handler serves both directions, so a data value of true shows as false and a
            // control value of false writes true back.
            b.Parse += new ConvertEventHandler(negate);
            b.Format += new ConvertEventHandler(negate);
            return b;
        }

        private static void negate(object sender, ConvertEventArgs e)
        {
            // The value must be a boxed bool; anything else throws.
            e.Value = !(bool)e.Value;
        }
    }
}
