/*
 * Empty component with designer container handling: the second constructor registers it in a
 * supplied container, and Dispose releases its private components container.
 */
using System.ComponentModel;

namespace BrivoVik.WinFormsControls;

public class Component1 : Component
{
    private IContainer components;

    public Component1()
    {
        InitializeComponent();
    }

    public Component1(IContainer container)
    {
        // Registering first lets the owning container dispose this component with its other
        // members.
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
