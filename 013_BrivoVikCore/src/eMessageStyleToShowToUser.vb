''' <summary>
''' How the window shows a message that a background process of DataDistribution hands back.
''' </summary>
Public Enum eMessageStyleToShowToUser
    ShowMessageBox
    Toast
End Enum
