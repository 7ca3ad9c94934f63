' Holds one driver's plot appearance, report name, category and optional driving-time limits, and
' persists them to and from an XML element. Each setter that changes a value raises
' PropertyChanged and then pushes a complete snapshot of every field to the UI update message
' manager, so listeners always see the whole current state rather than a delta. Driving times live
' internally in seconds and are exposed in minutes and hours by dividing on read. Load writes most
' fields directly, skipping notifications; only ReportName and DriverCategorisation go through
' their setters. Load also relies on Save's element order to decide whether a stored marker size
' is kept.
Imports System.ComponentModel
Imports System.Xml
Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Public Class DriverProjectItem : Implements INotifyPropertyChanged, IObjectPlotAppearance

    ''' <summary>
    ''' Not written by Save; it only travels in UI update messages.
    ''' </summary>
    Private myCarID As String
    Private myID As String
    Private myDriverCategorisation As String = ""
    Private myColour As Color
    Private myReportName As String = ""
    ''' <summary>
    ''' The three driving times are kept in seconds and stay Nothing until set or loaded, and
    ''' nullable arithmetic carries Nothing through every unit conversion.
    ''' </summary>
    Private _maxDrivingTime As Double?
    Private _minDrivingTime As Double?
    Private _initialDrivingTime As Double?
    Private myUIUpdateMessageManager As UIUpdateMessageManager
    Private myUIControlID As Guid
    ''' <summary>
    ''' Set by Load from the saved flag and forced to True by Save; it decides whether a loaded
    ''' MarkerSize is kept or replaced by the default.
    ''' </summary>
    Private hasMarkerSizeBeenMigrated As Boolean = False
    Private myIsActivated As Boolean = False

    <DisplayName("Activated")>
    Public Property IsActivated As Boolean
        Get
            Return myIsActivated
        End Get
        Set(value As Boolean)
            ' Returning early on an equal value keeps a repeated assignment from raising a
            ' redundant change notification.
            If myIsActivated = value Then Exit Property
            myIsActivated = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(IsActivated)))
        End Set
    End Property

    Public ReadOnly Property ID As String
        Get
            Return myID
        End Get
    End Property

    Public Property DriverCategorisation As String
        Get
            Return myDriverCategorisation
        End Get
        Set(value As String)
            If String.Equals(myDriverCategorisation, value) Then Exit Property
            ' VB's = treats Nothing and "" as equal, so switching between them is ignored here
            ' even after String.Equals saw them as different. A value equal to the sentinel
            ' literal is also dropped, leaving the category unchanged.
            If Not value = myDriverCategorisation _
               AndAlso Not value = "%^&*&^%" Then
                myDriverCategorisation = value
                OnPropertyChanged(New PropertyChangedEventArgs(NameOf(DriverCategorisation)))
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    Public Property MinDrivingTimeMinutes As Double?
        Get
            ' Converts stored seconds to minutes, e.g. 5400 s gives 90; Nothing stays Nothing.
            Return _minDrivingTime / 60
        End Get
        Set(value As Double?)
            ' No equality check: every assignment, even of the same value, notifies and sends a UI
            ' message. Setting 90 stores 5400 seconds.
            _minDrivingTime = value * 60
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(MinDrivingTimeMinutes)))
            SubmitUIUpdateMessage()
        End Set
    End Property

    Public Property MaxDrivingTimeMinutes As Double?
        Get
            Return _maxDrivingTime / 60
        End Get
        Set(value As Double?)
            ' Same as the minimum: minutes become seconds, e.g. 120 gives 7200, and Nothing clears
            ' the limit.
            _maxDrivingTime = value * 60
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(MaxDrivingTimeMinutes)))
            SubmitUIUpdateMessage()
        End Set
    End Property

    <DisplayName("Report Name")>
    Public Property ReportName As String
        Get
            Return myReportName
        End Get
        Set(value As String)
            If String.Equals(myReportName, value) Then Exit Property
            ' Uses VB string comparison, so replacing Nothing with "" or the reverse counts as no
            ' change and leaves the field as it was.
            If Not value = myReportName Then
                myReportName = value
                OnPropertyChanged(New PropertyChangedEventArgs(NameOf(ReportName)))
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    <DisplayName("Max Drive Time")>
    Public ReadOnly Property MaxDrivingTimeHours As Double?
        Get
            ' Hours view of the same seconds field: 5400 s reads back as 1.5.
            Return _maxDrivingTime / 3600
        End Get
    End Property

    <DisplayName("Min Drive Time")>
    Public ReadOnly Property MinDrivingTimeHours As Double?
        Get
            Return _minDrivingTime / 3600
        End Get
    End Property

    <DisplayName("Initial Drive Time (s)")>
    Public Property InitialDrivingTimeSeconds As Double?
        Get
            Return _initialDrivingTime
        End Get
        Set(value As Double?)
            ' Stored as given, already in seconds; there is no unit conversion and no equality
            ' check.
            _initialDrivingTime = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(InitialDrivingTimeSeconds)))
            SubmitUIUpdateMessage()
        End Set
    End Property

#Region "IObjectPlotAppearance"

    <DisplayName("Colour")>
    Public Property Colour As Color
        Get
            Return myColour
        End Get
        Set(value As Color)
            ' Colour backs LineColour, so both names are notified. Assigning MarkerColour keeps
            ' the marker in step, and that setter sends its own UI message before the one below.
            If myColour = value Then Exit Property
            myColour = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(LineColour)))
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(Colour)))
            MarkerColour = value
            SubmitUIUpdateMessage()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Colour)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LineColour)))
        End Set
    End Property

    Public Property LineColour As Color Implements IObjectPlotAppearance.LineColour
        Get
            Return Colour
        End Get
        Set(value As Color)
            ' Delegates to Colour so marker colour and messages follow. The notification after the
            ' If runs even when the colour did not change.
            If Not value = Colour Then
                Colour = value
            End If

            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(LineColour)))
        End Set
    End Property

    Private myLineStyle As eDashStyle = eDashStyle.Solid

    Public Property LineStyle As eDashStyle Implements IObjectPlotAppearance.LineStyle
        Get
            Return myLineStyle
        End Get
        Set(value As eDashStyle)
            If myLineStyle = value Then Exit Property
            myLineStyle = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(LineStyle)))
            SubmitUIUpdateMessage()

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LineStyle)))
        End Set
    End Property

    Private myLineWidth As Integer = 2

    Public Property LineWidth As Integer Implements IObjectPlotAppearance.LineWidth
        Get
            Return myLineWidth
        End Get
        Set(value As Integer)
            ' No range check, so zero or negative widths are stored and passed on in UI messages
            ' as they are.
            If myLineWidth = value Then Exit Property
            myLineWidth = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(LineWidth)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LineWidth)))
            SubmitUIUpdateMessage()
        End Set
    End Property

    Private myMarkerColour As Color

    Public Property MarkerColour As Color Implements IObjectPlotAppearance.MarkerColour
        Get
            Return myMarkerColour
        End Get
        Set(value As Color)
            If myMarkerColour = value Then Exit Property
            myMarkerColour = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(MarkerColour)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MarkerColour)))
            SubmitUIUpdateMessage()
        End Set
    End Property

    Private myMarkerSize As Integer = 3

    Public Property MarkerSize As Integer Implements IObjectPlotAppearance.MarkerSize
        Get
            Return myMarkerSize
        End Get
        Set(value As Integer)
            ' The default of 3 is the same value Load uses when a saved size predates migration.
            If myMarkerSize = value Then Exit Property
            myMarkerSize = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(MarkerSize)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MarkerSize)))
            SubmitUIUpdateMessage()
        End Set
    End Property

    Private myMarkerStyle As eMarkerStyle = eMarkerStyle.No_Marker

    Public Property MarkerStyle As eMarkerStyle Implements IObjectPlotAppearance.MarkerStyle
        Get
            Return myMarkerStyle
        End Get
        Set(value As eMarkerStyle)
            If myMarkerStyle = value Then Exit Property
            myMarkerStyle = value
            OnPropertyChanged(New PropertyChangedEventArgs(NameOf(MarkerStyle)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MarkerStyle)))
            SubmitUIUpdateMessage()
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Leaves ID, colour and line style at their defaults and sends no UI message. It suits an item
    ''' that Load will fill in afterwards.
    ''' </summary>
    Public Sub New(ByVal aCarID As String,
                   aUIUpdateMessageManager As UIUpdateMessageManager,
                   aControlID As Guid)
        MyBase.New()
        myCarID = aCarID
        myUIUpdateMessageManager = aUIUpdateMessageManager
        myUIControlID = aControlID
    End Sub

    Public Sub New(ByVal anID As String,
                   ByVal aCarID As String,
                   ByVal aColour As Color,
                   ByVal aLineStyle As eDashStyle,
                   aUIUpdateMessageManager As UIUpdateMessageManager,
                   aControlID As Guid)
        MyBase.New()
        myID = anID
        myCarID = aCarID
        ' Fields are written directly so that no notifications or UI messages fire for them.
        ' Marker colour starts equal to line colour.
        myColour = aColour
        myMarkerColour = aColour
        myLineStyle = aLineStyle
        myUIUpdateMessageManager = aUIUpdateMessageManager
        myUIControlID = aControlID

        ' Goes through the setter, so a non-empty ID raises PropertyChanged and sends a UI message
        ' during construction. A Nothing or "" ID leaves ReportName as "".
        ReportName = myID
    End Sub

    Public Sub New(ByVal anID As String,
                    ByVal aDriverCategorisation As String,
                   ByVal aCarID As String,
                   ByVal aColour As Color,
                   ByVal aLineStyle As eDashStyle,
                   aUIUpdateMessageManager As UIUpdateMessageManager,
                   aControlID As Guid)
        MyBase.New()
        myID = anID
        ' Assigned directly, so the sentinel check in the DriverCategorisation setter does not
        ' apply to this argument.
        myDriverCategorisation = aDriverCategorisation
        myCarID = aCarID
        myColour = aColour
        myMarkerColour = aColour
        myLineStyle = aLineStyle
        myUIUpdateMessageManager = aUIUpdateMessageManager
        myUIControlID = aControlID

        ReportName = myID
    End Sub

#Region "XML Load/Save"

    Public Sub Save(aParentElem As XmlElement)

        Dim lOurElem As XmlElement

        ' The element is attached to the parent before its children are written, and each value
        ' becomes a child element of it.
        lOurElem = aParentElem.OwnerDocument.CreateElement("DriverItem")
        aParentElem.AppendChild(lOurElem)

        'Once we've saved, always save with the marker size migrated so we can detect when it isn't
        hasMarkerSizeBeenMigrated = True

        ' MarkerSizeBeenMigrated is written before MarkerSize on purpose, because Load reads
        ' children in document order and checks the flag when it reaches MarkerSize.
        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "DriverID", myID, lOurElem)
        'CarID is handled by the legend itself
        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "ReportName", ReportName, lOurElem)
        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "MarkerSizeBeenMigrated", hasMarkerSizeBeenMigrated.ToString, lOurElem)

        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "DriverCategorisation", Me.DriverCategorisation, lOurElem)

        ' Colours are stored as signed ARGB integers, which Load parses back with Color.FromArgb.
        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "Colour", Colour.ToArgb.ToString, lOurElem)

        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "LineStyle", CInt(LineStyle).ToString, lOurElem)
        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "LineWidth", LineWidth.ToString, lOurElem)

        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "MarkerColour", MarkerColour.ToArgb.ToString, lOurElem)
        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "MarkerSize", MarkerSize.ToString, lOurElem)

        XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "MarkerStyle", CInt(MarkerStyle).ToString, lOurElem)

        ' Limits that are Nothing are left out of the file, so on reload those fields stay
        ' Nothing. Values are written in the invariant culture, so decimal separators stay the
        ' same whatever the locale.
        If _maxDrivingTime IsNot Nothing Then
            XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "MaxDrivingTimeSeconds", PropertyHelper.ToStringInvariant(_maxDrivingTime), lOurElem)
        End If
        If _minDrivingTime IsNot Nothing Then
            XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "MinDrivingTimeSeconds", PropertyHelper.ToStringInvariant(_minDrivingTime), lOurElem)
        End If

        If _initialDrivingTime IsNot Nothing Then
            XMLHelperFunctions.WriteToXML(aParentElem.OwnerDocument, "InitialDrivingTimeSeconds", PropertyHelper.ToStringInvariant(_initialDrivingTime), lOurElem)
        End If
    End Sub

    Public Sub Load(aParentElem As XmlElement)

        ' Unknown element names fall through the Select untouched. If a name appears more than
        ' once, the later element wins. A parse failure throws and leaves earlier fields already
        ' assigned.
        For Each lChildElem As XmlElement In aParentElem.ChildNodes

            Select Case lChildElem.Name
                Case "DriverID" : myID = lChildElem.InnerText
                ' Uses the setter, so loading raises PropertyChanged and sends a UI message,
                ' unlike most of the fields below.
                Case "ReportName" : ReportName = lChildElem.InnerText
                Case "MarkerSizeBeenMigrated" : hasMarkerSizeBeenMigrated = Boolean.Parse(lChildElem.InnerText)
                Case "DriverCategorisation" : DriverCategorisation = lChildElem.InnerText

                ' Direct field writes: no change events or UI messages fire, and any refresh is
                ' left to the caller.
                Case "Colour" : myColour = System.Drawing.Color.FromArgb(Integer.Parse(lChildElem.InnerText))

                Case "LineStyle" : myLineStyle = CType(CInt(lChildElem.InnerText), eDashStyle)
                Case "LineWidth" : myLineWidth = CInt(lChildElem.InnerText)

                Case "MarkerColour" : myMarkerColour = System.Drawing.Color.FromArgb(Integer.Parse(lChildElem.InnerText))
                Case "MarkerSize"
                    ' The stored size is kept only when the flag was read earlier as True. If the
                    ' flag is missing, False, or placed after MarkerSize, the size falls back to
                    ' 3.
                    If hasMarkerSizeBeenMigrated Then
                        myMarkerSize = CInt(lChildElem.InnerText)
                    Else
                        myMarkerSize = 3
                    End If

                Case "MarkerStyle" : myMarkerStyle = CType(CInt(lChildElem.InnerText), eMarkerStyle)

                Case "LineType" 'Backwards compatibility with previous MS Windows-based BrivoVik versions
                    ' An older integer code is mapped through ConvertMSDashToHHDash instead of
                    ' being cast straight to eDashStyle.
                    myLineStyle = ConvertMSDashToHHDash(CInt(lChildElem.InnerText))

                Case "MaxDrivingTime" 'Backwards compatibility with historic projects
                    ' Legacy elements hold hours, so they are converted to seconds, e.g. 2.5
                    ' becomes 9000. If the Seconds variant also appears, whichever comes later in
                    ' the file wins.
                    _maxDrivingTime = Double.Parse(lChildElem.InnerText, Globalization.CultureInfo.InvariantCulture) * 3600
                Case "MinDrivingTime" 'Backwards compatibility with historic projects
                    _minDrivingTime = Double.Parse(lChildElem.InnerText, Globalization.CultureInfo.InvariantCulture) * 3600
                Case "MaxDrivingTimeSeconds" : _maxDrivingTime = Double.Parse(lChildElem.InnerText, Globalization.CultureInfo.InvariantCulture)
                Case "MinDrivingTimeSeconds" : _minDrivingTime = Double.Parse(lChildElem.InnerText, Globalization.CultureInfo.InvariantCulture)
                Case "InitialDrivingTimeSeconds" : _initialDrivingTime = Double.Parse(lChildElem.InnerText, Globalization.CultureInfo.InvariantCulture)
            End Select

        Next

        ' VB's = is also true for Nothing, so an item saved without a report name shows its driver
        ' ID instead.
        If ReportName = "" Then ReportName = myID

    End Sub

    Public Shared Function ConvertMSDashToHHDash(ByVal anMSDash As Integer) As eDashStyle
        ' Codes 1 to 4 map to the matching dashed styles and 0 maps to None. Code 5 and every
        ' unrecognised value give Solid.
        Select Case anMSDash
            Case 1 'DashDash
                Return eDashStyle.DashDash
            Case 2 'DashDot
                Return eDashStyle.DashDot
            Case 3 'DashDotDot
                Return eDashStyle.DashDotDot
            Case 4 'Dot
                Return eDashStyle.Dot
            Case 0
                Return eDashStyle.None
            Case 5
                Return eDashStyle.Solid
            Case Else
                Return eDashStyle.Solid
        End Select
    End Function

#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Builds the message from the backing fields rather than the properties, so driving times go
    ''' out in seconds and Nothing limits stay Nothing. It is called after each effective setter
    ''' change.
    ''' </summary>
    Public Sub SubmitUIUpdateMessage()
        Dim lUIUpdateMessage = New DriverOptionsUIUpdateMessage(myCarID,
                                                                  myID,
                                                                  myDriverCategorisation,
                                                                  myLineStyle,
                                                                  myLineWidth,
                                                                  myColour,
                                                                  Me.ReportName,
                                                                  _maxDrivingTime,
                                                                  _minDrivingTime,
                                                                  myMarkerStyle,
                                                                  myMarkerSize,
                                                                  myMarkerColour,
                                                                  IsActivated) With {.InitialDrivingTime = _initialDrivingTime}


        ' Sends the single message to both of the manager's queues in one call.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(lUIUpdateMessage)
    End Sub

    ''' <summary>
    ''' Builds the same snapshot as SubmitUIUpdateMessage but returns it in a one-item list for the
    ''' caller, leaving the manager untouched.
    ''' </summary>
    Public Function GetUIUpdateMessage() As List(Of BaseUIUpdateMessage)
        Dim lUIUpdateMessage = New DriverOptionsUIUpdateMessage(myCarID,
                                                              myID,
                                                              myDriverCategorisation,
                                                              myLineStyle,
                                                              myLineWidth,
                                                              myColour,
                                                              Me.ReportName,
                                                              _maxDrivingTime,
                                                              _minDrivingTime,
                                                              myMarkerStyle,
                                                              myMarkerSize,
                                                              myMarkerColour,
                                                              IsActivated) With {.InitialDrivingTime = _initialDrivingTime}


        Return New List(Of BaseUIUpdateMessage) From {lUIUpdateMessage}
    End Function

    ''' <summary>
    ''' Setters call this helper, and some also raise the event directly, so one change can reach
    ''' subscribers more than once.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal eventArgs As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, eventArgs)
    End Sub

End Class
