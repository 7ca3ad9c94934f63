/*
 * Contract for any item exposing a readable and settable driver report name.
 */
using System;

namespace BrivoVik.WinFormsControls.ElementConfiguration;

public interface IItemWithDriverReportName
{
    #region Properties

    public String DriverReportName { set; get; }

    #endregion
}
