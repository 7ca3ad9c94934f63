''' <summary>
''' How much past data the Al Kamel V2 parser asks the server for. None, No and False are the
''' same "no history" value under the spellings its callers use; modes are compared with &gt;.
''' </summary>
Public Enum eReadHistory
    None = 0
    No = None
    [False] = None
    [True] = 1
    Enhanced = 2
End Enum
