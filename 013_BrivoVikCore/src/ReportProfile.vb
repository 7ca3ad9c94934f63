' Holds the settings for one report: title-page flag, title, event and session labels, date and
' car text, logo and track-map paths, summary and comments, plus lists of items, chapters and
' comment images. Each text and flag property stores its value in a private field. Its setter
' raises PropertyChanged with the property's own name only when the new value differs from the
' stored one, so a bound view refreshes only on real changes. The format, category ID and the
' three lists are plain auto-properties and raise no change event, even when replaced or when
' their contents change.
Imports System.ComponentModel
Imports BeldeVel.ReportGeneration

Public Class ReportProfile : Implements INotifyPropertyChanged
    Dim myIncludeTitlePage As Boolean = False
    Dim myReportTitle As String = ""
    Dim myChampionship As String = ""
    Dim myEventName As String = ""
    Dim mySessionName As String = ""
    Dim myDate As String = ""
    Dim myCars As String = ""
    Dim myExecSummary As String = ""
    Dim myComments As String = ""
    ''' <summary>
    ''' No initializer, so this stays Nothing until the path constructor or CustomLogoPath sets it.
    ''' VB string &lt;&gt; treats Nothing and "" as equal, so assigning "" here raises no event and
    ''' leaves the field Nothing.
    ''' </summary>
    Dim myCustomImagePath As String
    ''' <summary>
    ''' Also starts as Nothing rather than "", so assigning "" to TrackMapPath on a new profile is
    ''' treated as no change.
    ''' </summary>
    Dim myTrackMapPath As String
    Dim myCustomLogo As String = ""
    Dim myTrackMapImage As String = ""
    ''' <summary>
    ''' A new profile starts with AutoReport on, while IncludeTitlePage starts off.
    ''' </summary>
    Dim myAutoReport As Boolean = True
    ''' <summary>
    ''' Auto-property: changing the format raises no PropertyChanged, so bound views do not see it
    ''' update.
    ''' </summary>
    Property ReportFormat As BeldeVel.ReportGeneration.Globals.eReportFormat = BeldeVel.ReportGeneration.Globals.eReportFormat.Report_Document
    Property LastUsedCategoryID As String = ""
    Sub New()

    End Sub
    ''' <summary>
    ''' Writes the field directly instead of going through CustomLogoPath, so no event fires; no
    ''' handler can be attached before construction ends anyway.
    ''' </summary>
    Sub New(ByVal aCustomImagePath As String)
        MyBase.New()
        myCustomImagePath = aCustomImagePath
    End Sub
    Public Property ReportTitle As String
        Get
            Return myReportTitle
        End Get
        Set(ByVal Value As String)
            ' The inequality check keeps repeated assignments silent; setting the title to the
            ' same text twice raises only one event.
            If myReportTitle <> Value Then
                myReportTitle = Value
                ' The string must match the property name exactly for bindings to react. Renaming
                ' a property means changing its string too.
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ReportTitle"))
            End If
        End Set
    End Property

    Public Property IncludeTitlePage As Boolean
        Get
            Return myIncludeTitlePage
        End Get
        Set(ByVal value As Boolean)
            If myIncludeTitlePage <> value Then
                myIncludeTitlePage = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IncludeTitlePage"))
            End If
        End Set
    End Property


    Public Property Championship As String
        Get
            Return myChampionship
        End Get
        Set(ByVal Value As String)
            If myChampionship <> Value Then
                myChampionship = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Championship"))
            End If
        End Set
    End Property
    Public Property EventName As String
        Get
            Return myEventName
        End Get
        Set(ByVal Value As String)
            If myEventName <> Value Then
                myEventName = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EventName"))
            End If
        End Set
    End Property
    Public Property SessionName As String
        Get
            Return mySessionName
        End Get
        Set(ByVal Value As String)
            If mySessionName <> Value Then
                mySessionName = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SessionName"))
            End If
        End Set
    End Property
    Public Property DateP As String
        Get
            Return myDate
        End Get
        Set(ByVal Value As String)
            If myDate <> Value Then
                myDate = Value
                ' The event carries the property name DateP, not the field name, because listeners
                ' look up the property.
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DateP"))
            End If
        End Set
    End Property
    Public Property Cars As String
        Get
            ' Assigning to the property name returns the value, exactly as Return does in the
            ' other getters.
            Cars = myCars
        End Get
        Set(ByVal Value As String)
            If myCars <> Value Then
                myCars = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Cars"))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes myCustomImagePath, the field the constructor fills. It is separate from
    ''' CustomLogo, which has its own field.
    ''' </summary>
    Public Property CustomLogoPath As String
        Get
            CustomLogoPath = myCustomImagePath
        End Get
        Set(ByVal Value As String)
            If myCustomImagePath <> Value Then
                myCustomImagePath = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CustomLogoPath"))
            End If
        End Set
    End Property
    Public Property CustomLogo As String
        Get
            CustomLogo = myCustomLogo
        End Get
        Set(ByVal Value As String)
            If myCustomLogo <> Value Then
                myCustomLogo = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CustomLogo"))
            End If
        End Set
    End Property
    Public Property TrackMapPath As String
        Get
            TrackMapPath = myTrackMapPath
        End Get
        Set(ByVal Value As String)
            If myTrackMapPath <> Value Then
                myTrackMapPath = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TrackMapPath"))
            End If
        End Set
    End Property
    Public Property TrackMapImage As String
        Get
            TrackMapImage = myTrackMapImage
        End Get
        Set(ByVal Value As String)
            If myTrackMapImage <> Value Then
                myTrackMapImage = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TrackMapImage"))
            End If
        End Set
    End Property
    Public Property ExecSummary As String
        Get
            Return myExecSummary
        End Get
        Set(ByVal Value As String)
            If myExecSummary <> Value Then
                myExecSummary = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ExecSummary"))
            End If
        End Set
    End Property
    Public Property Comments As String
        Get
            Return myComments
        End Get
        Set(ByVal Value As String)
            If myComments <> Value Then
                myComments = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Comments"))
            End If
        End Set
    End Property
    Public Property AutoReport As Boolean
        Get
            Return myAutoReport
        End Get
        Set(ByVal value As Boolean)
            If myAutoReport <> value Then
                myAutoReport = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutoReport"))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each profile gets its own empty list at construction. Adding or removing entries raises no
    ''' PropertyChanged, because List does not notify.
    ''' </summary>
    Public Property ListOfProfileItems As New List(Of ReportProfileItem)
    Public Property ListOfChapters As New List(Of ReportChapter)
    Public Property ListOfCommentsImages As New List(Of SizedEmbeddedImage)

    ''' <summary>
    ''' RaiseEvent with no subscribers does nothing, so the setters work before anything binds to
    ''' the profile.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
