// Part of the DevComponents DotNetBar stand-in: the parts that name DotNetBar's Padding (BrivoVikDesktop) and TabControl
// (BrivoVikStrategySimulation) see those internal types.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BrivoVikDesktop")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BrivoVikStrategySimulation")]
