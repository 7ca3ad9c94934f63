/*
 * Read-only identifiers: a stint Guid plus driver, car, category and item string IDs.
 */
using System;

namespace BrivoVik.WinFormsControls.Scoreboards;
public interface IDegradeBest
{
    Guid StintID { get; }
    string DriverID { get; }
    string CarID { get; }
    string CategoryID { get; }
    string ItemID { get; }
}
