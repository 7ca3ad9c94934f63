/*
 * Dialog that edits the four StintTyre entries of a stint's tyre set, one row of controls per
 * corner in the order AllTyres returns them. ShowTyres copies a set into the controls, and
 * ApplyTyres copies the controls back into the set given to the constructor, which StintTyreSet
 * exposes. ShowTyres runs once at construction and again, for the previous stint's set, when "As
 * previous stint" is clicked. ApplyTyres runs only from the OK button's Click, so Cancel or
 * closing the window leaves the set untouched even after the previous stint's values were shown.
 */
using BrivoVik.Core.Definitions.DataContainers;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

/// <summary>
/// Edits the four tyres of a stint (ID, type, new and lifetime age per corner). The form works on
/// the set it is given; OK writes the fields back into it and StintTyreSet hands it on. "As previous
/// stint" fills the fields from the previous stint's set, when there is one.
/// </summary>
public class CarTyreSelectionForm : Form
{
    /// <summary>
    /// Row labels; index i must match the corner at position i of AllTyres, because every loop here
    /// pairs them by the same i.
    /// </summary>
    private static readonly string[] CornerNames = { "Front left", "Front right", "Rear left", "Rear right" };

    private readonly StintTyreSet myPreviousStintTyres;
    /// <summary>
    /// Parallel arrays indexed by corner 0 to 3: element i of each array belongs to row i.
    /// </summary>
    private readonly TextBox[] myTyreIDs = new TextBox[4];
    private readonly TextBox[] myTyreTypes = new TextBox[4];
    private readonly CheckBox[] myIsNew = new CheckBox[4];
    private readonly NumericUpDown[] myAges = new NumericUpDown[4];

    public CarTyreSelectionForm(StintTyreSet aStintTyreSet, StintTyreSet aPreviousStintTyres)
    {
        StintTyreSet = aStintTyreSet;
        myPreviousStintTyres = aPreviousStintTyres;

        Text = "Stint tyres";
        FormBorderStyle = FormBorderStyle.FixedDialog;
        StartPosition = FormStartPosition.CenterParent;
        MinimizeBox = false;
        MaximizeBox = false;
        ClientSize = new Size(520, 200);

        string[] headers = { "Tyre ID", "Type", "New", "Age" };
        // X positions of the four header columns, reused for each row's controls so every header
        // sits above its column.
        int[] columns = { 100, 220, 340, 400 };
        for (int i = 0; i < headers.Length; i++)
        {
            Controls.Add(new Label { Text = headers[i], Left = columns[i], Top = 8, AutoSize = true });
        }

        for (int i = 0; i < 4; i++)
        {
            // Rows start at y 30 and are 28 pixels apart: row 3 sits at 30 + 3 * 28 = 114, which
            // leaves room for the buttons at 150.
            int top = 30 + i * 28;
            Controls.Add(new Label { Text = CornerNames[i], Left = 8, Top = top + 3, AutoSize = true });
            myTyreIDs[i] = new TextBox { Left = columns[0], Top = top, Width = 110 };
            myTyreTypes[i] = new TextBox { Left = columns[1], Top = top, Width = 110 };
            myIsNew[i] = new CheckBox { Left = columns[2], Top = top, Width = 40 };
            // Minimum stays at the NumericUpDown default of 0, so a negative age can't be entered;
            // Maximum is raised from the default of 100.
            myAges[i] = new NumericUpDown { Left = columns[3], Top = top, Width = 70, Maximum = 100000 };
            Controls.AddRange(new Control[] { myTyreIDs[i], myTyreTypes[i], myIsNew[i], myAges[i] });
        }

        // Disabled when there is no previous set, so the Click handler below is never reached with
        // a null set.
        Button previousButton = new Button { Text = "As previous stint", Left = 8, Top = 150, Width = 130, Enabled = aPreviousStintTyres != null };
        previousButton.Click += (s, e) => ShowTyres(myPreviousStintTyres);
        // The DialogResult closes the dialog, but the Click handler still runs before ShowDialog
        // returns, so the set is updated by then.
        Button okButton = new Button { Text = "OK", Left = 340, Top = 150, Width = 75, DialogResult = DialogResult.OK };
        okButton.Click += (s, e) => ApplyTyres();
        Button cancelButton = new Button { Text = "Cancel", Left = 425, Top = 150, Width = 75, DialogResult = DialogResult.Cancel };
        Controls.AddRange(new Control[] { previousButton, okButton, cancelButton });
        AcceptButton = okButton;
        CancelButton = cancelButton;

        ShowTyres(aStintTyreSet);
    }

    public StintTyreSet StintTyreSet { get; }

    private void ShowTyres(StintTyreSet aTyreSet)
    {
        StintTyre[] tyres = aTyreSet.AllTyres();
        for (int i = 0; i < 4; i++)
        {
            myTyreIDs[i].Text = tyres[i].TyreID;
            myTyreTypes[i].Text = tyres[i].TyreType;
            myIsNew[i].Checked = tyres[i].IsNew;
            // Assigning below the control's Minimum of 0 would throw ArgumentOutOfRangeException,
            // so a negative lifetime age is shown as 0.
            myAges[i].Value = Math.Max(0, tyres[i].AgeLifetime);
        }
    }

    private void ApplyTyres()
    {
        // Always targets the set given to the constructor, never the previous stint's set that the
        // button may have shown.
        StintTyre[] tyres = StintTyreSet.AllTyres();
        for (int i = 0; i < 4; i++)
        {
            tyres[i].TyreID = myTyreIDs[i].Text;
            tyres[i].TyreType = myTyreTypes[i].Text;
            tyres[i].IsNew = myIsNew[i].Checked;
            // Value lies between 0 and 100000, so the cast to int cannot overflow.
            tyres[i].AgeLifetime = (int)myAges[i].Value;
        }
    }
}
