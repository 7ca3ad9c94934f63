// Part of the DevComponents DotNetBar stand-in: the program (BrivoVikDesktop) may see the internal DotNetBar Padding its designer names.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BrivoVikDesktop")]
