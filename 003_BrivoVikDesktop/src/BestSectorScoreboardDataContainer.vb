' Holds one car's row on a best-sector scoreboard: its number, category, row colour and a
' displayed sector time value. The constructor chooses how that value is set up, either as a
' speed-trap reading or as a delta-capable time. It also seeds a table with one best time per
' scoreboard mode. UpdateSector writes into that table and GetBestTime reads from it, and both are
' keyed only by the mode.
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.Core.Definitions

Public Class BestSectorScoreboardDataContainer
    Implements IIdentifiableDataContainer, IFilterableItem, IHighlightRow
    Private myPosition As Integer = 1
    Public Property CarNumber As String
    Public Property SectorTime As TimeDataType
    Private myCategoryID As String
    Private myBestTimesDictionary As New Dictionary(Of eBestSectorScoreboardTimeMode, Double)

    Public Sub New(aCarID As String, aCategoryID As String, aCarColour As Color, anIsSpeedTrap As Boolean, isAllowedSpeed As Boolean)
        CarNumber = aCarID
        myCategoryID = aCategoryID
        RowColour = aCarColour
        If anIsSpeedTrap Then
            SectorTime = New TimeDataType("SectorTime", False, False, True, True, "0.0")
            ' Speed-trap values get a "0.0" format and an inverted heat map, unlike the
            ' delta-capable setup used for ordinary sector times.
            SectorTime.InvertHeatMap = True
        Else
            SectorTime = New TimeDataType("SectorTime", New TimeDataTypeInitializationContainer With {.IsDeltaAble = True, .IsAllowedSpeed = isAllowedSpeed})
        End If

        ' Every enum value is seeded with Double.MaxValue, which is larger than any real time. A
        ' lookup for a defined mode therefore never throws, and a mode with no update yet reads as
        ' that maximum.
        For Each ScoreboardMode As eBestSectorScoreboardTimeMode In System.Enum.GetValues(GetType(eBestSectorScoreboardTimeMode)).Cast(Of eBestSectorScoreboardTimeMode)()
            myBestTimesDictionary.Add(ScoreboardMode, Double.MaxValue)
        Next
    End Sub

    Public Sub UpdateSector(time As Double, mode As eBestSectorScoreboardTimeMode)
        ' This overwrites the stored value without comparing it to the previous one, so keeping
        ' only improvements is left to the caller.
        myBestTimesDictionary(mode) = time
    End Sub
    Public Function GetBestTime(currentMode As eBestSectorScoreboardTimeMode, scoreboardType As Core.Definitions.Enums.eSectorTypes, sectorName As String) As Double
        ' The result depends only on currentMode; scoreboardType and sectorName do not affect the
        ' lookup.
        Return myBestTimesDictionary(currentMode)
    End Function

    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
        Get
            Return CarNumber
        End Get
    End Property

    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            ' The Integer is converted implicitly to text, so the initial position 1 is returned
            ' as "1".
            Return myPosition
        End Get
    End Property

    Public ReadOnly Property CarID As String Implements IIdentifiableDataContainer.CarID
        Get
            Return CarNumber
        End Get
    End Property

    Public Property CategoryID As String Implements IIdentifiableDataContainer.CategoryID
        Get
            Return myCategoryID
        End Get
        Set(value As String)
            myCategoryID = value
        End Set
    End Property
    Public ReadOnly Property IsClassLeader As Boolean Implements IIdentifiableDataContainer.IsClassLeader
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DriverID As String Implements IIdentifiableDataContainer.DriverID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property StintID As Guid Implements IIdentifiableDataContainer.StintID
        Get
            ' Returning Nothing for a Guid yields Guid.Empty, its default value.
            Return Nothing
        End Get
    End Property

    Public Property IsRowHightLighted As Boolean Implements IHighlightRow.IsRowHightLighted
    Public Property RowColour As Color Implements IHighlightRow.RowColour
End Class
