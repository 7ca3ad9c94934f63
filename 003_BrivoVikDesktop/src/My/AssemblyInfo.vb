Imports System.Reflection

' The program's version, which a project records when it is created and checks when it is opened
' (MINIMUM_SOFTWARE_VERSION_OF_PROJECT); the release the program calls itself, Globals.CURRENT_VERSION_NUMBER.
<Assembly: AssemblyVersion("0.9.0.0")>
<Assembly: AssemblyFileVersion("0.9.0.0")>
