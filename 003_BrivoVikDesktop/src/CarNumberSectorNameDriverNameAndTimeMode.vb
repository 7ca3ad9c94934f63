''' <summary>
''' Value key made of car ID, sector name, driver name and time mode, each set once in the
''' constructor, whose Equals and GetHashCode compare all four fields so equal keys match in hashed
''' collections.
''' </summary>
Public Class CarNumberSectorNameDriverNameAndTimeMode

#Region "Private Fields"

#End Region

#Region "Properties"

  Private myCarID As String
  Private mySectorName As String
  Private myDriverName As String
  Private myTimeMode As eLapAnalysisScoreboardTimeMode

#End Region

#Region "Constructor"

  Sub New(aCarID As String,
          aSectorName As String,
          aDriverName As String,
          aTimeMode As eLapAnalysisScoreboardTimeMode)

    myCarID = aCarID
    mySectorName = aSectorName
    myDriverName = aDriverName
    myTimeMode = aTimeMode

  End Sub

#End Region

#Region "Functions"

  Overrides Function GetHashCode() As Integer
    ' The hash comes from the concatenated text, so splits such as "AB"+"C" and "A"+"BC" collide,
    ' and Equals still tells them apart field by field.
    Return (myCarID & mySectorName & myDriverName & myTimeMode.ToString()).GetHashCode()
  End Function

  Overrides Function Equals(obj As Object) As Boolean
    ' IsAssignableFrom also accepts derived instances, which compare equal when their four fields
    ' match.
    If GetType(CarNumberSectorNameDriverNameAndTimeMode).IsAssignableFrom(obj.GetType) = False Then
      Return False
    Else
      Return (DirectCast(obj, CarNumberSectorNameDriverNameAndTimeMode).myCarID = myCarID _
              AndAlso DirectCast(obj, CarNumberSectorNameDriverNameAndTimeMode).mySectorName = mySectorName _
              AndAlso DirectCast(obj, CarNumberSectorNameDriverNameAndTimeMode).myDriverName = myDriverName _
              AndAlso DirectCast(obj, CarNumberSectorNameDriverNameAndTimeMode).myTimeMode = myTimeMode)
    End If

  End Function

#End Region

End Class
