namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

/// <summary>
/// Picks the driver of a stint from the car's drivers; a name not in the list may be typed.
/// DriverName is the chosen (or typed) name.
/// </summary>
public class DriverSelectionForm : Form
{
    private readonly ComboBox myDrivers;

    public DriverSelectionForm(StrategyOverviewStint aStint, List<string> aDriverIDs)
    {
        Text = "Stint driver";
        FormBorderStyle = FormBorderStyle.FixedDialog;
        StartPosition = FormStartPosition.CenterParent;
        MinimizeBox = false;
        MaximizeBox = false;
        ClientSize = new Size(300, 90);

        Controls.Add(new Label { Text = "Driver", Left = 8, Top = 15, AutoSize = true });
        myDrivers = new ComboBox { Left = 70, Top = 12, Width = 220, DropDownStyle = ComboBoxStyle.DropDown };
        myDrivers.Items.AddRange(aDriverIDs.Cast<object>().ToArray());
        myDrivers.Text = aStint.DriverID;
        Button okButton = new Button { Text = "OK", Left = 130, Top = 52, Width = 75, DialogResult = DialogResult.OK };
        Button cancelButton = new Button { Text = "Cancel", Left = 215, Top = 52, Width = 75, DialogResult = DialogResult.Cancel };
        Controls.AddRange(new Control[] { myDrivers, okButton, cancelButton });
        AcceptButton = okButton;
        CancelButton = cancelButton;
    }

    public string DriverName
    {
        get { return myDrivers.Text; }
    }
}
