/*
 * Event data carrying an IUpDownRemovableParameter, which handlers can read or replace through the
 * setter.
 */
using System;

namespace BeldeVel.Core.WinForms.UpDownItemManagement
{
    public class UpDownRemovableParameterChangeEventArgs : EventArgs
    {
        public IUpDownRemovableParameter Parameter { get; set; }

        public UpDownRemovableParameterChangeEventArgs(IUpDownRemovableParameter aParameter)
        {
            this.Parameter = aParameter;
        }
    }
}
