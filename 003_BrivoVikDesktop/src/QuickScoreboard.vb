''' <summary>
''' Exposes NumberOfItemsToShow as a plain auto-implemented integer property that starts at zero.
''' </summary>
Public Class QuickScoreboard

    Property NumberOfItemsToShow As Integer

End Class
