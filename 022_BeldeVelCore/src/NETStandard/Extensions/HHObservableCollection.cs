using System.Collections.ObjectModel;

namespace BeldeVel.Core.NETStandard.Extensions;

/// <summary>
/// The program's observable collection; its callers (the X2 loop configuration, read and written as
/// JSON) only add, enumerate and bind to it.
/// </summary>
public class HHObservableCollection<T> : ObservableCollection<T>
{
}
