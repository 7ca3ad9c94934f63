' Wraps a session project item as a selectable entry: the constructor copies its name and ID and
' starts it unselected. SessionName, SessionID and IsSelected raise PropertyChanged only when
' their value actually changes, so bound views refresh without redundant notifications.
Imports Newtonsoft.Json
Imports BrivoVik.Core

Public Class ReportSessionConfigItem
  Implements System.ComponentModel.INotifyPropertyChanged

  Private mySessionName As String
  Private mySessionID As Guid
  Private myIsSelected As Boolean

  Public Property SessionName As String
    Get
      Return mySessionName
    End Get
    Set(value As String)
      If mySessionName <> value Then
        mySessionName = value
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SessionName"))
      End If
    End Set
  End Property

  Public Property SessionID As Guid
    Get
      Return mySessionID
    End Get
    Set(value As Guid)
      If mySessionID <> value Then
        mySessionID = value
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SessionID"))
      End If
    End Set
  End Property

  Public Property IsSelected As Boolean
    Get
      Return myIsSelected
    End Get
    Set(value As Boolean)
      If myIsSelected <> value Then
        myIsSelected = value
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsSelected"))
      End If
    End Set
  End Property

  ''' <summary>
  ''' SessionIndex is a plain auto-property, so changing it raises no PropertyChanged event, unlike
  ''' the three properties above.
  ''' </summary>
  Public Property SessionIndex As Integer = 0

#Region "Property Changed Event"

  Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

  ''' <summary>
  ''' Values go through the property setters rather than the fields, so the change checks apply;
  ''' IsSelected = False raises nothing because the field already starts False.
  ''' </summary>
  Public Sub New(aSessionProjectItem As SessionProjectItem)
    SessionName = aSessionProjectItem.Name
    SessionID = aSessionProjectItem.SessionID
    IsSelected = False
  End Sub

End Class
