' Represents one car's row in a scoreboard of timed entries, each carrying a time value, the time
' of day it happened, lap, location and driver. The constructor builds both TimeDataType columns
' directly and shifts the day time by an hour offset, wrapping it into a single day. Scalar
' setters raise NotifyColumnChangedEvent only on change, and the row identifies itself by its time
' text, with the car ID as secondary key. For new-row flashing, the owner calls UpdateColouring to
' choose a colour pair and then calls UpdateFlashTicker repeatedly with an alternating flag.
' GetBackgroundColour and GetForegroundColour swap that pair while the flag is set, which can only
' happen during the first 15 seconds.
Imports System.ComponentModel
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports System.Drawing
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class TLWsDisplayDataContainer
    Inherits BaseUICar
    Implements IIdentifiableDataContainer
    Implements INotifyColumnChanged
    Implements IFilterableItem
    Implements IHighlightRow

    Public Event NotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent

    Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub

    Public StintID As Guid
    Private myCreatedTime As DateTime
    Private myNewItemTimerTickFlag As Boolean = False
    Private myFlashCounter As Int32 = 0
    ''' <summary>
    ''' Window after creation in which UpdateFlashTicker lets the caller's flag through.
    ''' </summary>
    Private myDurationForNewItemFlashing As New TimeSpan(0, 0, 15)

#Region "columns to be displayed"


    ''' <summary>
    ''' Set by the constructor for the reference car; it drives both the row highlight and the
    ''' car-colour scheme in UpdateColouring.
    ''' </summary>
    <Browsable(False)>
    Public Property IsReferenceCar As Boolean

    Private myTLWTime As TimeDataType

    Public Property CarNumber As String
        Get
            Return myCarID
        End Get
        Set(value As String)
            ' Writes the public myCarID field, which also backs CarID and SecondarySortID, so
            ' renaming the car changes the row's secondary sort key.
            If myCarID <> value Then
                myCarID = value
                RaiseNotifyColumnChangedEvent("CarNumber")
            End If
        End Set
    End Property

    Public Property TLWTime() As TimeDataType
        Get
            Return myTLWTime
        End Get
        Set(aValue As TimeDataType)
            ' Reference comparison: changing the value inside the current TimeDataType raises
            ' nothing; only assigning a different object does.
            If myTLWTime IsNot aValue Then
                myTLWTime = aValue
                RaiseNotifyColumnChangedEvent("TLWTime")
            End If
        End Set
    End Property

    Private myTLWDayTime As TimeDataType

    Public Property TLWDayTime() As TimeDataType
        Get
            Return myTLWDayTime
        End Get
        Set(aValue As TimeDataType)
            If myTLWDayTime IsNot aValue Then
                myTLWDayTime = aValue
                RaiseNotifyColumnChangedEvent("TLWDayTime")
            End If
        End Set
    End Property


    Private myTLWUTCDayTime As Double

    ''' <summary>
    ''' Keeps the constructor's day time without the hour offset, unlike TLWDayTime.
    ''' </summary>
    <Browsable(False)>
    Public Property TLWUTCDayTime() As Double
        Get
            Return myTLWUTCDayTime
        End Get
        Set(aValue As Double)
            If myTLWUTCDayTime <> aValue Then
                myTLWUTCDayTime = aValue
                RaiseNotifyColumnChangedEvent("TLWUTCDayTime")
            End If
        End Set
    End Property


    Private myLapNumber As Int32

    Public Property LapNumber() As Int32
        Get
            Return myLapNumber
        End Get
        Set(aValue As Int32)
            If myLapNumber <> aValue Then
                myLapNumber = aValue
                RaiseNotifyColumnChangedEvent("LapNumber")
            End If
        End Set
    End Property


    Private myLocation As String

    Public Property Location() As String
        Get
            Return myLocation
        End Get
        Set(aValue As String)
            ' Visual Basic string <> treats Nothing and "" as equal, so switching between them
            ' raises no event.
            If myLocation <> aValue Then
                myLocation = aValue
                RaiseNotifyColumnChangedEvent("Location")
            End If
        End Set
    End Property

    Private myDriverName As String

    Public Property DriverName() As String
        Get
            Return myDriverName
        End Get
        Set(aValue As String)
            If myDriverName <> aValue Then
                myDriverName = aValue
                RaiseNotifyColumnChangedEvent("DriverName")
            End If

        End Set
    End Property

#End Region

    Public Sub New(aCarID As String,
                   aCategoryID As String,
                   aColour As Color,
                   tireManufacturer As String,
                   aTLWDayTime As Double,
                   aTLWTime As Double,
                   aLapNumber As Integer,
                   aLocation As String,
                   aDriverName As String,
                   aDeltaTime As Double,
                   anIsReferenceCar As Boolean
                  )
        ' The car ID is passed to the base twice; the fields are set again below because CarID and
        ' CategoryID here shadow the base members and read these fields.
        MyBase.New(aCarID, aCarID, aColour, aCategoryID, tireManufacturer)

        myCarID = aCarID
        myCategoryID = aCategoryID

        ' Fields are assigned directly rather than through the setters, so construction raises no
        ' column events.
        myTLWDayTime = New TimeDataType
        myTLWTime = New TimeDataType
        myTLWUTCDayTime = aTLWDayTime

        myTLWTime.SetValue(aTLWTime)
        ' TLWTime returns the same object just stored in myTLWTime.
        TLWTime.SetTruncated(False)
        TLWTime.SetDisplayInSeconds(False)

        ' Adds aDeltaTime hours as seconds and wraps into 0 to 86399; the second Mod is needed
        ' because Visual Basic Mod keeps the dividend's sign. Example: 3600 with delta -3 gives
        ' -7200, Mod 86400 stays -7200, plus 86400 is 79200, and Mod 86400 leaves 79200; 82800
        ' with delta 2 gives 90000 and ends at 3600.
        myTLWDayTime.SetValue(((aTLWDayTime + 3600 * aDeltaTime) Mod (24 * 3600) + 24 * 3600) Mod (24 * 3600))
        myTLWDayTime.SetTruncated(False)
        myTLWDayTime.SetDisplayInSeconds(False)

        myLapNumber = aLapNumber
        myLocation = aLocation
        myDriverName = aDriverName
        ' Starts the 15-second flash window that UpdateFlashTicker checks.
        myCreatedTime = Date.Now

        If anIsReferenceCar Then
            IsReferenceCar = True
            IsRowHightLighted = True
        End If
    End Sub

    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
        Get
            ' Keyed by the time's text rather than by the car, so entries from the same car are
            ' told apart by their time.
            Return myTLWTime.ToString
        End Get
    End Property

    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            Return myCarID
        End Get
    End Property

    Public Shadows ReadOnly Property CarID As String Implements IFilterableItem.CarID
        Get
            Return myCarID
        End Get
    End Property

    Public Shadows ReadOnly Property CategoryID As String Implements IFilterableItem.CategoryID
        Get
            Return myCategoryID
        End Get
    End Property

    Public ReadOnly Property IsClassLeader As Boolean Implements IFilterableItem.IsClassLeader
        Get
            ' PositionInClass starts at 0 (Nothing for Integer), so no row is class leader until
            ' an owner assigns 1.
            Return PositionInClass = 1
        End Get
    End Property

    Public PositionInClass As Integer = Nothing

    Public Property IsRowHightLighted As Boolean = False Implements IHighlightRow.IsRowHightLighted

    ''' <summary>
    ''' Reads and writes the base CarColor, so setting the row colour also changes the light tone a
    ''' reference car gets on its next UpdateColouring call.
    ''' </summary>
    Public Shadows Property RowColour As Color Implements IHighlightRow.RowColour
        Get
            Return CarColor
        End Get
        Set(value As Color)
            CarColor = value

        End Set
    End Property

    Public Sub UpdateFlashTicker(aFlag As Boolean)
        ' Once more than 15 seconds have passed since creation, the flag is forced off whatever
        ' the caller passes, which ends the flashing.
        If Date.Now - myCreatedTime > myDurationForNewItemFlashing Then
            myNewItemTimerTickFlag = False
        Else
            myNewItemTimerTickFlag = aFlag
        End If
    End Sub

    Public Sub CancelNewItemTick()
        ' Moves the creation time a minute back, past the 15-second window, so later
        ' UpdateFlashTicker calls keep the flag off; e.g. created 10:00:00 and cancelled at
        ' 10:00:05 gives 09:59:00, already 66 seconds old.
        myCreatedTime = myCreatedTime.Subtract(New TimeSpan(0, 1, 0))
        myNewItemTimerTickFlag = False
    End Sub

    ''' <summary>
    ''' Returns Color's default value until UpdateColouring has run.
    ''' </summary>
    Public Function GetBackgroundColour() As Color
        If myNewItemTimerTickFlag Then
            Return myDarkColour
        Else
            Return myLightColour
        End If
    End Function

    Private myDarkColour As Color
    Private myLightColour As Color

    ''' <summary>
    ''' Reference cars use their own colour as the light tone and the helper's text colour for it as
    ''' the dark tone; other rows use the given blank colour, paired with white on a black
    ''' background and black otherwise.
    ''' </summary>
    Public Sub UpdateColouring(isBlackBackground As Boolean, aDefaultBlankColor As Color)
        If IsReferenceCar Then
            myDarkColour = ColorFunctionsWinForms.GetTextColor(CarColor)
            myLightColour = CarColor
        Else
            If isBlackBackground Then
                myDarkColour = Color.White
                myLightColour = aDefaultBlankColor
            Else
                myDarkColour = Color.Black
                myLightColour = aDefaultBlankColor
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of GetBackgroundColour: the two tones swap while the flag is set, which produces the
    ''' flash.
    ''' </summary>
    Public Function GetForegroundColour() As Color
        If myNewItemTimerTickFlag Then
            Return myLightColour
        Else
            Return myDarkColour
        End If
    End Function

    ''' <summary>
    ''' Public fields read and written by CarNumber, CarID, CategoryID and SecondarySortID.
    ''' </summary>
    Public myCarID As String = String.Empty
    Public myCategoryID As String = String.Empty
End Class
