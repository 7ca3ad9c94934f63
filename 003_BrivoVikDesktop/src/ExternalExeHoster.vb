''' <summary>
''' The worksheet type that ProjectFactory maps IProjectObjectTypes.ExternalExeHoster to. The
''' factory only names the type; no creator registers it, so nothing more is called on it.
''' </summary>
Public Class ExternalExeHoster
    Inherits UserControl
End Class
