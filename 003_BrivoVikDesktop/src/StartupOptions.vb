' Command-line options parsed by CommandLine: -p/--proj names a project file, and -m/--cm allows
' parallel instances.
Imports CommandLine

Public Class StartupOptions
  <[Option]("p"c, "proj",
 Required:=False, HelpText:="Path to project file to load")>
  Public Property ProjectFilePath As String

  <[Option]("m"c, "cm",
 Required:=False, HelpText:="Allow multiple instances to run in parallel")>
  Public Property AllowParallelInstances As Boolean = False

End Class
