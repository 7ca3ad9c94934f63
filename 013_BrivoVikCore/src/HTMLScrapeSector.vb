''' <summary>
''' Describes one sector column of a scraped table by its index and name. Clone copies only those
''' two, so LastSectorTime goes back to -1.
''' </summary>
Public Class HTMLScrapeSector
  Public Property ColumnIndex As Integer
  Public Property SectorName As String
  Public Property LastSectorTime As Double = -1
  Public Sub New( aColumnIndex As Integer,  
                  aSectorName As String)
    ColumnIndex = aColumnIndex
    SectorName = aSectorName
  End Sub
  
  Public Function Clone() As Object
    Return New HTMLScrapeSector(ColumnIndex, SectorName)
  End Function

End Class
