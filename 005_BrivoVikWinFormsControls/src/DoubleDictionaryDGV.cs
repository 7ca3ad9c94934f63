/*
 * Fixes the dictionary grid's value type to double, so each row pairs a string key with a double
 * that is saved and parsed in invariant culture.
 */
using System.ComponentModel;

namespace BrivoVik.WinFormsControls;

public class DoubleDictionaryDGV : DictionaryDGV<double>
{
    private IContainer components;

    public DoubleDictionaryDGV()
    {
        InitializeComponent();
    }

    public DoubleDictionaryDGV(IContainer container)
    {
        container.Add(this);

        InitializeComponent();
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        components = new Container();
    }
}
