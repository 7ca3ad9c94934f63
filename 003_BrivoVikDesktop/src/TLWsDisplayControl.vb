' Shows a grid of track-limits warnings, one row per warning, driven by UI update messages from
' the caller. Car messages fill a local car list and the shared colour manager. Warning messages
' then add or remove rows in a binding list that is set to sort descending, keyed on "TLWTime". A
' warning for a car that has not yet been added is dropped, so car Add messages must come first.
' The reference-car string is parsed into car IDs that drive row highlighting and flashing. Two
' hour offsets shift each row's displayed time of day, and the user settings round-trip through a
' "TLWsDisplay" XML element.
Option Explicit On
Option Infer On
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.ElementConfiguration

Imports System.ComponentModel
Imports System.Text.RegularExpressions
Public Class TLWsDisplayControl
	Inherits WinFormsControls.Scoreboards.BaseScoreboardControl(Of TLWsDisplayDataContainer)

	''' <summary>
	''' Backing rows for the grid; its OriginalList is searched when matching incoming warnings.
	''' </summary>
	Protected myList As Scoreboards.AdvBindingList(Of TLWsDisplayDataContainer)

	Protected myDGV As ScoreboardDGVInternal(Of TLWsDisplayDataContainer)
	Public ReadOnly Property DGV As ScoreboardDGVInternal(Of TLWsDisplayDataContainer)
		Get
			Return myDGV
		End Get
	End Property

	Private myScoreboardFlashMode As eTLWFlashType = eTLWFlashType.All
	Private myReferenceCarID As String = UserOptions.GetInstance.GapMapReferenceCar
	Private myDeltaTime As Double = 0
	Private myDeltaTimeFromFeed As Double = 0
	''' <summary>
	''' Cars known from car Add messages; each new warning row takes its category, colour and tyre
	''' data from here.
	''' </summary>
	Protected myListOfCars As New List(Of BaseUICar)
	''' <summary>
	''' Shared with the grid so category colours set through HandleCategoryUIUpdateMessage reach
	''' cell drawing.
	''' </summary>
	Private myUICarManager As New BasicUICarManager(Color.Empty)

	Public Sub New()

		'default references is from user options
		myReferenceCar = UserOptions.GetInstance.GapMapReferenceCar
		' Everything except digits and commas is stripped before splitting, so "12, 7a" becomes
		' {"12","7"}, and an empty setting yields one empty token.
		myReferenceCars = Regex.Replace(UserOptions.GetInstance.GapMapReferenceCar, "[^0-9\,]", "").Split(",")

		myList = New Scoreboards.AdvBindingList(Of TLWsDisplayDataContainer)("TLWTime", Nothing)
		myList.SortDirection = ListSortDirection.Descending

		myDGV = New ScoreboardDGVInternal(Of TLWsDisplayDataContainer)(myList, "\g", myUICarManager, True, False, True)

		' Set list and DGV 
		MyBase.SetListAndDGV(myList, myDGV)

		' Appearance options
		MyBase.SetAppearanceOptions()

		MyBase.InitializeFiltering()


		'---------------------------------------------------
		''HANDLE CELL FORMATS -- Colours
		AddHandler myDGV.CellFormatting, AddressOf CellFormatHandler
		'---------------------------------------------------
	End Sub

	Private Sub CellFormatHandler(sender As Object, e As DataGridViewCellFormattingEventArgs)
		' Format events can arrive for row indexes past the list, so those are skipped rather than
		' indexing out of range.
		If e.RowIndex >= myList.Count Then Return

		'---------------------------------------------------
		myList(e.RowIndex).UpdateColouring(myDGV.BlackBackground, myDGV.GetRowBlankColor(e.RowIndex))

		e.CellStyle.BackColor = myList(e.RowIndex).GetBackgroundColour
		e.CellStyle.ForeColor = myList(e.RowIndex).GetForegroundColour
		'---------------------------------------------------

	End Sub


	Public Property ScoreboardFlashMode As eTLWFlashType
		Get
			Return myScoreboardFlashMode
		End Get
		Set(value As eTLWFlashType)
			If myScoreboardFlashMode <> value Then
				myScoreboardFlashMode = value
				Me.OnPropertyChanged()
			End If
		End Set
	End Property

	Private myReferenceCar As String

	Private myReferenceCars As String()

	Public Property ReferenceCar As String
		Get
			Return Me.myReferenceCar
		End Get
		Set(ByVal Value As String)

			If String.Equals(Me.myReferenceCar, Value, StringComparison.Ordinal) Then
				Return
			End If

			' Only a real change updates the value, notifies listeners, reparses the ID list and
			' re-marks the rows.
			If Me.myReferenceCar <> Value Then
				Me.myReferenceCar = Value
				Me.OnPropertyChanged()

				myReferenceCars = Regex.Replace(Value, "[^0-9\,]", "").Split(",")

				Me.UpdateTLWsReferenceCars()
			End If
		End Set
	End Property

	Private Sub UpdateTLWsReferenceCars()
		For Each TLW In myList
			' Matching is an exact string comparison of CarID against the parsed tokens, so "07"
			' does not match "7".
			TLW.IsReferenceCar = myReferenceCars.Contains(TLW.CarID)
			TLW.IsRowHightLighted = TLW.IsReferenceCar ' = makes tlw's hightlighted appear and disappear from map on selection
		Next

		myDGV.Refresh()
	End Sub


	Public Property DeltaTime As Double
		Get
			Return Me.myDeltaTime
		End Get
		Set(ByVal Value As Double)
			If Me.myDeltaTime <> Value Then
				Me.myDeltaTime = Value
				Me.OnPropertyChanged()

				For Each TLW In myList
					' Shifts UTC seconds by both offsets and wraps into one day, e.g. 82800 s with
					' 1+1 h gives 90000 Mod 86400 = 3600. VB Mod keeps the sign, so adding a day
					' and wrapping again turns 1800 s with -1 h into 84600.
					TLW.TLWDayTime.SetValue(((TLW.TLWUTCDayTime + (3600) * (myDeltaTimeFromFeed + myDeltaTime)) Mod (24 * 3600) + (24 * 3600)) Mod (24 * 3600))
				Next

			End If
		End Set
	End Property

	Public Property DeltaTimeFromFeed As Double
		Get
			Return Me.myDeltaTimeFromFeed
		End Get
		Set(ByVal Value As Double)
			If Me.myDeltaTimeFromFeed <> Value Then
				Me.myDeltaTimeFromFeed = Value
				Me.OnPropertyChanged()

				For Each TLW In myList
					' Same formula as DeltaTime, using the sum of both offsets, so changing either
					' one recomputes every row.
					TLW.TLWDayTime.SetValue(((TLW.TLWUTCDayTime + (3600) * (myDeltaTimeFromFeed + myDeltaTime)) Mod (24 * 3600) + (24 * 3600)) Mod (24 * 3600))
				Next

			End If
		End Set
	End Property

	Protected Overrides Function GetNewDataContainer() As TLWsDisplayDataContainer
		Return Nothing
	End Function

	Protected Overrides Function GetSectorListColumns() As eSectorTypes
		Return CType(42, eSectorTypes)
	End Function

	Public Sub HandleCategoryUIUpdateMessage(aMessage As CategoryUIUpdateMessage)
		myUICarManager.SetCategoryColour(aMessage.ItemID, aMessage.CategoryColour)
	End Sub

	Public Overridable Sub HandleTrackLimitsWarningUIUpdateMessage(aMessage As TrackLimitsWarningUIUpdateMessage, anAllowRefresh As Boolean)
		' A warning missing either its day time or its session time is ignored entirely.
		If Not aMessage.DayTime.HasValue OrElse Not aMessage.SessionTime.HasValue Then
			Return
		End If

		If aMessage.Delete Then
			' A row matches on the same car and location with session time within 0.5 s; only the
			' first match is removed.
			Dim _item = myList.OriginalList.FirstOrDefault(Function(x) Math.Abs(x.TLWTime.Value - aMessage.SessionTime.Value) <= 0.5 AndAlso x.CarID = aMessage.ItemID AndAlso x.Location = aMessage.Location)
			If _item IsNot Nothing Then
				myList.Remove(_item)

				If anAllowRefresh Then
					myDGV.Refresh()
				End If
			End If
			Return
		End If

		' The same 0.5 s match stops repeated messages from creating duplicate rows; a match
		' leaves the existing row unchanged.
		Dim dataContainer = myList.OriginalList.FirstOrDefault(Function(x) x.CarID = aMessage.ItemID AndAlso
							(Math.Abs(x.TLWTime.Value - aMessage.SessionTime.Value) <= 0.5) AndAlso
							x.Location = aMessage.Location)

		If dataContainer Is Nothing Then
			' Warnings for cars not in myListOfCars are discarded silently.
			Dim aBaseUICar = myListOfCars.FirstOrDefault(Function(c) c.CarID = aMessage.ItemID)
			If aBaseUICar IsNot Nothing Then
				Dim isReferenceCar = myReferenceCars.Contains(aBaseUICar.CarID)
				' The row gets the combined hour offset and its reference status at creation;
				' later offset or reference changes update it through the property setters.
				dataContainer = New TLWsDisplayDataContainer(aMessage.ItemID, aBaseUICar.CategoryID, aBaseUICar.CarColor, aBaseUICar.TyreManufacturerID, aMessage.DayTime.Value, aMessage.SessionTime.Value, aMessage.LapNumber, aMessage.Location, aMessage.DriverName, myDeltaTime + myDeltaTimeFromFeed, isReferenceCar)
				MyBase.AddNewItem(dataContainer, anAllowRefresh)
			End If
		End If


	End Sub

	Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
		Select Case aMessage.CarMessageType
			Case CarUIUpdateMessage.MessageType.Add
				' A repeated Add for a known car ID does nothing.
				For Each item In myListOfCars
					If item.CarID = aMessage.ItemID Then
						Exit Sub
					End If
				Next
				Dim xBaseUICar = New BaseUICar _
				(aMessage.ItemID, aMessage.ReportName, aMessage.CarColor, aMessage.CategoryString, "")

				myListOfCars.Add(xBaseUICar)
				myUICarManager.AddCar(xBaseUICar)
			' Updates for unknown car IDs are ignored.
			Case CarUIUpdateMessage.MessageType.OnlyUpdate, CarUIUpdateMessage.MessageType.OnlyUpdateCarOptions

				For Each xCar In myListOfCars
					If xCar.CarID = aMessage.ItemID Then
						xCar.CarColor = aMessage.CarColor
						' This sentinel keeps the current category while still applying the new
						' colour.
						If aMessage.CategoryString <> "%^&*&^%" Then 'used to ignore update on category
							xCar.CategoryID = aMessage.CategoryString
						End If
						Exit Sub
					End If
				Next

		End Select
	End Sub

	Public Sub Flash(aFlashFlag As Boolean)
		For Each TLW In myList

			Dim shouldFlash As Boolean = False
			' Only All and Reference enable flashing; with any other mode shouldFlash stays False.
			Select Case ScoreboardFlashMode
				Case eTLWFlashType.All
					shouldFlash = True
				Case eTLWFlashType.Reference
					'with both ref cars selected and non selected make only the selected ones flash/not flash
					If myReferenceCars.Contains(TLW.CarID) Then shouldFlash = True
			End Select

			' Rows that are not chosen receive False on every tick, so they stop flashing when the
			' mode or reference list changes.
			TLW.UpdateFlashTicker(aFlashFlag And shouldFlash)
		Next

		myDGV.Refresh()
	End Sub

	Public Overrides Sub SaveToXML(parentXMLElement As Xml.XmlElement)
		MyBase.SaveToXML(parentXMLElement)

		Dim doc = parentXMLElement.OwnerDocument
		Dim myXmlElement = doc.CreateElement("TLWsDisplay")

		BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(doc, "ReferenceCar", ReferenceCar, myXmlElement)
		' The enum is stored as its integer, and DeltaTime in invariant culture, so LoadFromXML
		' parses both the same way on any locale.
		BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(doc, "ScoreboardFlashMode", CStr(CInt(ScoreboardFlashMode)), myXmlElement)
		BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(doc, "DeltaTime", BeldeVel.Core.NETStandard.Helpers.PropertyHelper.ToStringInvariant(Me.DeltaTime), myXmlElement)

		parentXMLElement.AppendChild(myXmlElement)
	End Sub

	Public Overrides Sub LoadFromXML(parentXMLElement As Xml.XmlElement)
		MyBase.LoadFromXML(parentXMLElement)

		' Values are applied through the property setters, so rows and listeners update as on a
		' user change. Unknown elements are skipped, and a non-numeric value makes CInt or
		' Double.Parse throw.
		For Each node As Xml.XmlNode In parentXMLElement.ChildNodes
			If node.Name = "TLWsDisplay" Then
				For Each xmlNode As Xml.XmlNode In node.ChildNodes
					Select Case xmlNode.Name
						Case "ReferenceCar"
							ReferenceCar = xmlNode.InnerText
						Case "ScoreboardFlashMode"
							ScoreboardFlashMode = CType(CInt(xmlNode.InnerText), eTLWFlashType)
						Case "DeltaTime"
							DeltaTime = Double.Parse(xmlNode.InnerText, Globalization.CultureInfo.InvariantCulture)
					End Select
				Next
			End If
		Next

	End Sub

End Class
