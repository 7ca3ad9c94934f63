''' <summary>
''' Holds a GUID and display name set at construction and exposed read-only; IDString returns the
''' GUID's default hyphenated text form.
''' </summary>
Public Class LapNumericTagInfo
   Private _ID As Guid

   Private _Name As String

   Public Sub New(ByVal iD As Guid, ByVal name As String)
      _ID = iD
      _Name = name
   End Sub

   Public ReadOnly Property ID() As Guid
      Get
         Return _ID
      End Get
   End Property

   Public ReadOnly Property IDString As String
      Get
         Return ID.ToString
      End Get
   End Property

   Public ReadOnly Property Name() As String
      Get
         Return _Name
      End Get
   End Property
End Class
