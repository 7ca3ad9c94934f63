/*
 * Object comparer whose sort direction can be read and changed.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.Scoreboards;

public interface IDirectionalComparer: IComparer<object>
{
    ListSortDirection Direction { get; set; }
}
