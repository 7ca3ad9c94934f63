''' <summary>
''' The bits of what a DataScoreboard handler did (its FunctionReturn value) that DataDistribution
''' acts on: bit 1 a new item (UI update and database insert), bit 2 a database insert, bit 4 a
''' database update.
''' </summary>
<Flags>
Public Enum eDataScoreboardModificationNotices
    MODIFICATION_AND_DB_INSERT_REQUIRED = 1
    DB_INSERT_REQUIRED = 2
    DB_UPDATE_REQUIRED = 4
End Enum
