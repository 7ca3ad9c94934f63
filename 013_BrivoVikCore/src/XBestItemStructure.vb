''' <summary>
''' One value (a lap or sector time) held by the averaging classes until the database result that
''' may already contain it has arrived, with the ID of the row it came from.
''' </summary>
Public Structure XBestItemStructure(Of IdType)
    Public ItemID As IdType
    Public ItemValue As Double
End Structure
