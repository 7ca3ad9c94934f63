using System;
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.UpDownItemManagement
{
    /// <summary>
    /// An element of a list kept by UpDownRemovableParameterManager: the control it shows, and the
    /// requests to remove it or move it one place up or down.
    /// </summary>
    public interface IUpDownRemovableParameter
    {
        Control ParameterDisplayControl { get; }

        event EventHandler<UpDownRemovableParameterChangeEventArgs> RemoveParameter;

        event EventHandler<UpDownRemovableParameterChangeEventArgs> MoveParameterUp;

        event EventHandler<UpDownRemovableParameterChangeEventArgs> MoveParameterDown;
    }
}
