' Shows a live race scoreboard as a worksheet grid with one row per car, kept current by UI update
' messages. ReceiveUIUpdateMessage dispatches each message by its type. Car messages create or
' update rows. Timing, gap, interval, position, GPS and ghost-sector messages change cells of the
' matching row, mostly through a FullScoreboardControl that wraps the shared list and grid. Bulk
' messages are replayed with grid refreshes held back until the batch ends. The constructor builds
' the list, then the grid, then the scoreboard control and export controller, in that dependency
' order. Column layout and the reference car are saved as XML under a Scoreboard root, and
' IsAddedToProject decides whether the Save button writes to the remembered path or asks the host
' to add the control to the project.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Workbook
Imports System.Linq
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Database

''' <summary>
''' Derived scoreboards change behaviour through the overridable GetList, GetDgv and
''' GetNewDataContainer factories. GetList and GetDgv are called from this class's constructor, so
''' an override runs before the derived class's own field initialisers and constructor body.
''' </summary>
Public Class UIScoreboard
  Implements IProjectObject
  Implements IWorksheetControlInternal
  Implements IFilterableControl
   Implements IUIUpdateControl
   Implements IReportJsonTableProvider
   Implements IConfigurableScoreboardAppearance

   ''' <summary>
   ''' Assigned once in the constructor from GetDgv. The DataError handler, the
   ''' FullScoreboardControl and the export controller are all tied to this instance.
   ''' </summary>
   Public dgv_MainGridView As BasicScoreboardDGV
   Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
   ''' <summary>
   ''' Empty until Save, Load or a config load with aStoreFileName True stores a path. btn_Save only
   ''' writes here once IsAddedToProject is True, and Save and Load set that flag together with the
   ''' path.
   ''' </summary>
   Private myFilePath As String = ""


   ''' <summary>
   ''' Row source shared by the grid and the FullScoreboardControl. The handlers below find a car by
   ''' scanning OriginalList for its CarID, so each message costs one pass over all rows.
   ''' </summary>
   Protected myList As BasicScoreboardList
   ''' <summary>
   ''' Set by a field initialiser, which runs before the constructor body, so GetDgv can hand it to
   ''' the grid. Each newly added car is registered here in HandleCarUIUpdateMessage.
   ''' </summary>
   Protected myUICarManager As BasicUICarManager = New BasicUICarManager(Color.Empty)
   Private myCsvExportController As CsvExportController
   Private myTrackInfo As TrackDefinition
   Private myDriverReportNameDictionary As New Dictionary(Of String, String)
   Private myDriverCategorisationDictionary As New Dictionary(Of String, String)
   ''' <summary>
   ''' Holds only the newest track options message. ReceiveUIUpdateMessage overwrites it on every
   ''' such message and forwards it nowhere.
   ''' </summary>
   Private myLatestTrackOptionsMessage As TrackOptionsUIUpdateMessage

   ''' <summary>
   ''' Seeded from the user options instance when the control is created. XML load and the bound
   ''' textbox can change it later.
   ''' </summary>
   Private myReferenceCarId As String = UserOptions.GetInstance().GapMapReferenceCar
   ''' <summary>
   ''' Bound two-way to tb_ReferenceCar with DataSourceUpdateMode.OnPropertyChanged, so each edit in
   ''' the textbox runs this setter.
   ''' </summary>
   Public Property ReferenceCarId As String
      Get
         Return myReferenceCarId
      End Get
      Set(value As String)
         ' Only a real change does any work; assigning the current id again leaves every row
         ' alone. On a change, each row's TrackGapAhead, MaxStopTime and TrackGapBehind cells are
         ' pushed through the scoreboard control again with Double.MaxValue as the value.
         If value <> myReferenceCarId Then
            myReferenceCarId = value
            For Each Row In myList.OriginalList
               myScoreboardControl.UpdateTimeDataTypeValue(Row.TrackGapAhead, Row, "TrackGapAhead", Double.MaxValue)
               myScoreboardControl.UpdateTimeDataTypeValue(Row.MaxStopTime, Row, "MaxStopTime", Double.MaxValue)
               myScoreboardControl.UpdateTimeDataTypeValue(Row.TrackGapBehind, Row, "TrackGapBehind", Double.MaxValue)
            Next
         End If
      End Set
   End Property

   ''' <summary>
   ''' Starts at -1, so the first assignment of any other value counts as a change and triggers the
   ''' row refresh.
   ''' </summary>
   Private myStopAndGoPitLoss As Double = -1
   Public Property StopAndGoPitLoss As Double
      Get
         Return myStopAndGoPitLoss
      End Get
      Set(value As Double)
         ' Unlike ReferenceCarId, only the MaxStopTime cell of each row is re-submitted when this
         ' value changes.
         If value <> myStopAndGoPitLoss Then
            myStopAndGoPitLoss = value
            For Each Row In myList.OriginalList
               myScoreboardControl.UpdateTimeDataTypeValue(Row.MaxStopTime, Row, "MaxStopTime", Double.MaxValue)
            Next
         End If

      End Set
   End Property

   ''' <summary>
   ''' The list is built around a template data container made by the overridable
   ''' GetNewDataContainer with car id "1". The ghost sector handlers later add sector lists to this
   ''' template and clear them from it.
   ''' </summary>
   Protected Overridable Function GetList() As BasicScoreboardList
      Return New BasicScoreboardList(GetNewDataContainer("1", Color.Black, ""))
   End Function

   ''' <summary>
   ''' Uses myList, so it must run after GetList. The Guid.Empty and Nothing arguments are passed
   ''' through unchanged.
   ''' </summary>
   Protected Overridable Function GetDgv() As BasicScoreboardDGV
      Return New BasicScoreboardDGV(myList, Guid.Empty, myUICarManager, Nothing)
   End Function

   ''' <summary>
   ''' Order matters here. The list must exist before the grid, and both must exist before the
   ''' FullScoreboardControl. The export controller reads the grid back from that control.
   ''' </summary>
   Public Sub New()
      ' This call is required by the Windows Form Designer.
      InitializeComponent()
      ' Add any initialization after the InitializeComponent() call.

      myList = GetList()

      ' The grid is added to Controls after InitializeComponent, so it sits alongside the
      ' designer-created ribbon bars and textbox.
      dgv_MainGridView = GetDgv()
      Controls.Add(dgv_MainGridView)

      IsAddedToProject = False

      Dock = DockStyle.Fill

      myScoreboardControl = New FullScoreboardControl(myList, dgv_MainGridView)

      ' DirectCast throws InvalidCastException if an overridden GetDgv yields a grid that is not a
      ' ScoreboardDGVInternal(Of UIScoreboardDataContainer). The name lambda reads Name each time
      ' it is called, so export names follow later renames.
      myCsvExportController = New CsvExportController(
     AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, ScoreboardDGVInternal(Of UIScoreboardDataContainer)).ExportScoreboardToCsv,
     AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, ScoreboardDGVInternal(Of UIScoreboardDataContainer)).ExportScoreboardToExcel,
     Function()
        Return Name
     End Function)

      ' HandleDataError has an empty body, so grid data errors count as handled and the
      ' DataGridView's default error dialog is not shown. CloseWorksheet detaches this handler
      ' again.
      AddHandler dgv_MainGridView.DataError, AddressOf HandleDataError

      ' Requests from the inner control to open a single-car view arrive in AddNewCarScoreboard,
      ' which hands them on to the host as a new worksheet.
      AddHandler myScoreboardControl.AddNewCarScoreboard, AddressOf AddNewCarScoreboard

      tb_ReferenceCar.DataBindings.Add("Text", Me, "ReferenceCarId", True, DataSourceUpdateMode.OnPropertyChanged)

      ' Set last, after the export controller's name lambda is in place. "Scoreboard" is the
      ' worksheet title and the name sent with AddObjectToProject until the control is renamed.
      Name = "Scoreboard"
   End Sub

   ''' <summary>
   ''' Resets seven tow-related HH columns in every row by submitting Double.MaxValue through the
   ''' scoreboard control. With no rows it does nothing.
   ''' </summary>
   Public Sub ClearTowValues()
      For Each Row In Me.myList.OriginalList
         myScoreboardControl.UpdateTimeDataTypeValue(Row.HHBestMinGap, Row, "HHBestMinGap", Double.MaxValue)
         myScoreboardControl.UpdateTimeDataTypeValue(Row.HHLastLapMinGap, Row, "HHLastLapMinGap", Double.MaxValue)
         myScoreboardControl.UpdateTimeDataTypeValue(Row.HHNonTowBestLapTime, Row, "HHNonTowBestLapTime", Double.MaxValue)
         myScoreboardControl.UpdateTimeDataTypeValue(Row.HHNonTowBestLapTimeAt, Row, "HHNonTowBestLapTimeAt", Double.MaxValue)
         myScoreboardControl.UpdateTimeDataTypeValue(Row.HHNonTowBestMinGap, Row, "HHNonTowBestMinGap", Double.MaxValue)
         myScoreboardControl.UpdateTimeDataTypeValue(Row.HHNonTowLapNumber, Row, "HHNonTowLapNumber", Double.MaxValue)
         myScoreboardControl.UpdateTimeDataTypeValue(Row.HHNonTowRank, Row, "HHNonTowRank", Double.MaxValue)
      Next
   End Sub

   Public Sub UIScoreboard_KeyDown(e As KeyEventArgs)

   End Sub

   Private Sub UIScoreboard_Load(sender As Object, e As EventArgs) Handles MyBase.Load

   End Sub

   ''' <summary>
   ''' AllCells measures every cell, including rows scrolled out of view, so the cost grows with the
   ''' number of cars.
   ''' </summary>
   Public Sub ResizeColumns()
      dgv_MainGridView.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
   End Sub
   Public Sub ResizeRows()
      dgv_MainGridView.AutoResizeRows()
   End Sub

   ''' <summary>
   ''' Rebinds the grid's data source. HandleGhostSectorMessage calls it after adding sectors to the
   ''' template so that the new columns appear.
   ''' </summary>
   Private Sub ResetBS()
      dgv_MainGridView.ResetBS()
   End Sub

   Private Sub HandleDataError(sender As Object, e As DataGridViewDataErrorEventArgs)
   End Sub

   ''' <summary>
   ''' Always asks the host to add this control, even when it is already in the project.
   ''' </summary>
   Private Sub btn_SaveToProject_Click(sender As Object, e As EventArgs) Handles btn_SaveToProject.Click
      RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
   End Sub

   ''' <summary>
   ''' The first save goes through the host via AddObjectToProject. After Save or Load has set
   ''' IsAddedToProject, later clicks write straight to myFilePath.
   ''' </summary>
   Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click
      If IsAddedToProject Then
         Save(myFilePath)
      Else
         RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
      End If
   End Sub


   ''' <summary>
   ''' The path is stored before the file is read, so when aStoreFileName is True a failing load
   ''' still changes myFilePath. Exceptions from XmlDocument.Load, such as a missing file or
   ''' malformed XML, reach the caller.
   ''' </summary>
   Private Sub LoadColumns(ByVal fileName As String, aStoreFileName As Boolean, updateFilters As Boolean)
      If aStoreFileName Then
         myFilePath = fileName
      End If

      Dim fXML As New XmlDocument()
      fXML.Load(fileName)

      ' The "Scoreboard" XPath matches only a root element of that name, which is the one
      ' SaveColumnConfig writes. A file with another root yields Nothing here. The XmlNode is
      ' narrowed to XmlElement implicitly.
      LoadFromXML(fXML.SelectSingleNode("Scoreboard"), updateFilters)
   End Sub

   ''' <summary>
   ''' Stores the path first. XmlWriter.Create then creates or overwrites the file before the
   ''' document content is built.
   ''' </summary>
   Private Sub SaveColumnConfig(ByVal fileName As String, aStoreFileName As Boolean)
      If aStoreFileName Then
         myFilePath = fileName
      End If

      ' Indented output keeps the saved layout file readable. The writer is closed explicitly and
      ' again by the Using block.
      Dim settings As New XmlWriterSettings With {
         .Indent = True,
         .CloseOutput = True
      }
      Using w As XmlWriter = XmlWriter.Create(fileName, settings:=settings)

      Dim fXML As New XmlDocument()
      ' The root element name must stay "Scoreboard", because LoadColumns looks the root up by
      ' that name.
      Dim dataRoot As XmlElement = fXML.CreateElement("Scoreboard")
      fXML.AppendChild(dataRoot)
      SaveToXML(dataRoot)

      fXML.WriteTo(w)
      w.Close()
      End Using
   End Sub

   ''' <summary>
   ''' Reapplies the current filter to the rows. ReceiveUIUpdateMessage also calls it once after
   ''' each bulk batch.
   ''' </summary>
   Public Sub RefreshFilter() Implements IFilterableControl.RefreshFilter
      myScoreboardControl.UpdateFilter()
   End Sub


   Public ReadOnly Property FilterObject As FilterObject Implements IFilterableControl.FilterObject
      Get
         Return myScoreboardControl.FilterObject
      End Get
   End Property

#Region "IProjectObject"
   Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
   ''' <summary>
   ''' Shadows Control.Name so that one member serves both interfaces. It reads and writes the
   ''' underlying Control.Name directly and raises no event; ScoreboardName is the path that raises
   ''' WorksheetNameChanged.
   ''' </summary>
   Public Shadows Property Name As String Implements IProjectObject.Name, IFilterableControl.Name
      Get
         Return MyBase.Name
      End Get
      Set(value As String)
         MyBase.Name = value
      End Set
   End Property

   Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

   ''' <summary>
   ''' MemberwiseClone makes a shallow copy. The clone shares this instance's grid, list, scoreboard
   ''' control, export controller and ControlID.
   ''' </summary>
   Public Function Clone() As IProjectObject Implements IProjectObject.Clone
      Return DirectCast(MemberwiseClone(), IProjectObject)
   End Function

   Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
      RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
   End Sub

   ''' <summary>
   ''' IsAddedToProject is set only after SaveColumnConfig returns, so a failed write leaves the
   ''' flag as it was.
   ''' </summary>
   Public Sub Save(filePath As String) Implements IProjectObject.Save
      SaveColumnConfig(filePath, True)
      IsAddedToProject = True
   End Sub

   ''' <summary>
   ''' Returns True whenever it returns at all. A failed load comes out as an exception from
   ''' LoadColumns, and the flag is then not set.
   ''' </summary>
   Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
      LoadColumns(filePath, True, True)

      IsAddedToProject = True
      Return True
   End Function

   ''' <summary>
   ''' Forwards to Name and raises WorksheetNameChanged only when the new value differs, so setting
   ''' the same name again raises nothing.
   ''' </summary>
   Public Property ScoreboardName As String Implements IWorksheetControl.WorksheetName, IProjectObject.WorksheetName
      Get
         Return Name
      End Get
      Set(value As String)
         If value <> Name Then
            Name = value
            RaiseEvent WorksheetNameChanged(Me, value)
         End If
      End Set
   End Property

   ''' <summary>
   ''' The getter reports True whatever was assigned, and the setter discards its value.
   ''' </summary>
   Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
      Get
         Return True
      End Get
      Set(value As Boolean)

      End Set
   End Property

   ''' <summary>
   ''' The inverse of myIsAddedToProject: adding to the project is offered only while the control is
   ''' not yet part of it.
   ''' </summary>
   Private ReadOnly Property AddToProjectEnabled As Boolean
      Get
         Return Not myIsAddedToProject
      End Get
   End Property

   Private myIsAddedToProject As Boolean

   Property IsAddedToProject() As Boolean Implements IProjectObject.IsAddedToProject, IWorksheetControl.IsAddedToProject
      Get
         Return myIsAddedToProject
      End Get
      Set(value As Boolean)
         myIsAddedToProject = value
      End Set
   End Property
#End Region

   Public Event CloseScoreboard(aScoreboard As UIScoreboard)
   Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
   Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
   Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

   ''' <summary>
   ''' The control acts as its own project object.
   ''' </summary>
   Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
      Return Me
   End Function

   ''' <summary>
   ''' Returns four bars in a fixed order: the grid's live Excel export bar, the export controller's
   ''' bar, then this control's rbn_1 and RibbonBar1.
   ''' </summary>
   Public Overloads Function GetRibbonBar() As RibbonBar() Implements IWorksheetControl.GetRibbonBar, IProjectObject.GetRibbonBar
      Return {dgv_MainGridView.LiveExcelExportConfiguration.ControllerRibbonBar, myCsvExportController.rbn_1, rbn_1, RibbonBar1}
   End Function

   Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
      Get
         Return True
      End Get
   End Property

   Protected myScoreboardControl As FullScoreboardControl
   ''' <summary>
   ''' The scoreboard control writes its own configuration first. ReferenceCarId is then appended as
   ''' a child element of the same parent, which LoadFromXML looks for by name.
   ''' </summary>
   Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IWorksheetControl.SaveToXML, IProjectObject.SaveToXML
      myScoreboardControl.SaveToXML(parentXMLElement)

      XMLHelperFunctions.WriteToXML("ReferenceCarId", ReferenceCarId, parentXMLElement)


   End Sub


   ''' <summary>
   ''' The reference car is applied after the scoreboard configuration has loaded. Assigning it
   ''' through the property means a different id also refreshes the gap and stop cells of every row.
   ''' </summary>
   Public Sub LoadFromXML(parentXMLElement As XmlElement, updateFilters As Boolean)
      myScoreboardControl.LoadFromXML(parentXMLElement)


      ' If no ReferenceCarId element exists, the current id is kept. If there are several, the
      ' last one wins.
      For Each lNode As XmlNode In parentXMLElement.ChildNodes
         If lNode.Name = "ReferenceCarId" Then
            ReferenceCarId = lNode.InnerText
         End If


      Next
   End Sub

   ''' <summary>
   ''' The interface version always passes updateFilters as True.
   ''' </summary>
   Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IWorksheetControl.LoadFromXML, IProjectObject.LoadFromXML
      LoadFromXML(parentXMLElement, True)
   End Sub

   Private Sub btn_AutosizeRows_Click(sender As Object, e As EventArgs)
      ResizeRows()
   End Sub

#Region "Update Message Handler"

   ''' <summary>
   ''' A new Guid per instance identifies this control to the update system, to the worksheet host
   ''' and to appearance configuration.
   ''' </summary>
   Dim myControlID As Guid = Guid.NewGuid()
   Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID, IConfigurableScoreboardAppearance.ControlID
      Get
         Return myControlID
      End Get
   End Property

   ''' <summary>
   ''' Reads optional values from the message's OtherData dictionary. Nothing happens if
   ''' EnergyRemaining is absent or empty, or if no row has this car's id.
   ''' </summary>
   Private Sub HandleGpsUIUpdateMessage(gpsMessage As GpsUIUpdateMessage)
      If gpsMessage.OtherData IsNot Nothing AndAlso gpsMessage.OtherData.ContainsKey("EnergyRemaining") Then
         Dim tryGetValue = gpsMessage.OtherData("EnergyRemaining")
         ' FirstOrDefault returns Nothing when no row matches this car's id, and the check below
         ' then skips the update.
         Dim carRow As UIScoreboardDataContainer = (From x In Me.myList.OriginalList Where x.CarID = gpsMessage.ItemID).FirstOrDefault
         If carRow IsNot Nothing AndAlso tryGetValue.HasValue Then
            Me.myScoreboardControl.UpdateTimeDataTypeValue(carRow.EnergyRemaining, carRow, "EnergyRemaining", tryGetValue.Value)
            If gpsMessage.OtherData.ContainsKey("EnergyRefillRate") Then
               Dim tryGetRefillRateValue = gpsMessage.OtherData("EnergyRefillRate")
               ' The rate must have a value and be above zero. This avoids division by zero and
               ' negative times, and otherwise the previous refill time stays in the cell.
               If tryGetRefillRateValue.HasValue AndAlso tryGetRefillRateValue.Value > 0 Then
                  ' Computed as the shortfall below 100 divided by the rate, floored at zero. For
                  ' example, energy 40 and rate 2 give (100 - 40) / 2 = 30, and energy 105 gives
                  ' 0.
                  Dim refillTimeSeconds = Math.Max(0, 100 - tryGetValue.Value) / tryGetRefillRateValue.Value
                  Me.myScoreboardControl.UpdateTimeDataTypeValue(carRow.EnergyRefillTime, carRow, "EnergyRefillTime", refillTimeSeconds)
               End If
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Ranks every car in currentCar's category by ascending ProjectedLapTime, starting at 1. For
   ''' example, times 90.1, 89.5 and 91.0 give positions 2, 1 and 3. LINQ Order By is stable, so
   ''' tied cars keep their list order. The result is written to the rows directly, not through the
   ''' scoreboard control.
   ''' </summary>
   Private Sub UpdateProjectedLapTimePosition(currentCar As UIScoreboardDataContainer)
      'Group all cars with the same category and order them by projected lap time.
      Dim carsInCategory = (From x In Me.myList.OriginalList Where x.Category = currentCar.Category Order By x.ProjectedLapTime)
      Dim positionCounter = 1
      For Each lCar In carsInCategory
         lCar.ProjectedLapTimePositionInClass = positionCounter
         positionCounter += 1
      Next
   End Sub

   ''' <summary>
   ''' Gets the sector list that should be shown for the given selecion in the best x - table.
   ''' </summary>
   Private Shared Function GetSectorListPriorityForBestXSectorList(aCalculationType As XBestAverageUIUpdateMessage.CalculationTypeEnum, aValueType As XBestAverageUIUpdateMessage.ValueTypeEnum) As eSectorTypes
      ' The value type picks the column group (best lap X1, first sector X2, second sector X3) and
      ' the calculation type picks the actual, qualifying or sweep-clean variant. For example,
      ' FirstSector with QualifyingAverageTime gives BestX2QualyifingTimeSectors. Any other
      ' combination falls back to BestX1Sectors.
      Dim lSectorListType As eSectorTypes = eSectorTypes.BestX1Sectors
      Select Case aValueType
         Case XBestAverageUIUpdateMessage.ValueTypeEnum.BestLapTime
            Select Case aCalculationType
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.ActualAverageTime
                  lSectorListType = eSectorTypes.BestX1ActualAverageSectors
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.QualifyingAverageTime
                  lSectorListType = eSectorTypes.BestX1QualyifingTimeSectors
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.NoSC_FCY_VSC_SweepClean_BestXAverageTime
                  lSectorListType = eSectorTypes.BestX1SweepClearCategoryBestXBestTimeSectors
            End Select
         Case XBestAverageUIUpdateMessage.ValueTypeEnum.FirstSector
            Select Case aCalculationType
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.ActualAverageTime
                  lSectorListType = eSectorTypes.BestX2ActualAverageSectors
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.QualifyingAverageTime
                  lSectorListType = eSectorTypes.BestX2QualyifingTimeSectors
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.NoSC_FCY_VSC_SweepClean_BestXAverageTime
                  lSectorListType = eSectorTypes.BestX2SweepClearCategoryBestXBestTimeSectors
            End Select
         Case XBestAverageUIUpdateMessage.ValueTypeEnum.SecondSector
            Select Case aCalculationType
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.ActualAverageTime
                  lSectorListType = eSectorTypes.BestX3ActualAverageSectors
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.QualifyingAverageTime
                  lSectorListType = eSectorTypes.BestX3QualyifingTimeSectors
               Case XBestAverageUIUpdateMessage.CalculationTypeEnum.NoSC_FCY_VSC_SweepClean_BestXAverageTime
                  lSectorListType = eSectorTypes.BestX3SweepClearCategoryBestXBestTimeSectors
            End Select
      End Select
      Return lSectorListType
   End Function

   Private Sub SetSectorListElementColour(aList As SectorList2, aSectorName As String, aSectorIndex As Integer, aPriority As eSectorTypes, aColour As Color)
      ' A negative index means the list has no entry for this sector and priority, and then no
      ' colour is set.
      Dim lListIndex As Integer = aList.GetListIndexToAddSectorTime(aSectorName, aSectorIndex, aPriority)
      If lListIndex >= 0 Then
         aList.Item(lListIndex).SetCustomBackgroundColour(aColour)
      End If
   End Sub

   ''' <summary>
   ''' The inner control is reset first, then both ghost sector lists are emptied on the template
   ''' container, so rows created from the template afterwards carry no ghost sectors.
   ''' </summary>
   Private Sub HandleGhostSectorReset()
      'Send reset message to sub control.
      myScoreboardControl.HandleResetGhostSectors()
      'Remove all ghost sectors in template list.
      myList.TemplateDataContainer.SectorsAndSpeedTraps.ClearList(eSectorTypes.GhostSector)
      myList.TemplateDataContainer.SectorsAndSpeedTraps.ClearList(eSectorTypes.GhostSectorTime)
   End Sub

   ''' <summary>
   ''' Every ghost sector message is forwarded to the inner control. Only Add messages also change
   ''' the template container.
   ''' </summary>
   Private Sub HandleGhostSectorMessage(aMessage As GhostSectorUIUpdateMessage)
      'Send message to sub control.
      myScoreboardControl.HandleGhostSectorUIUpdateMessage(aMessage)
      'If this message represent a new sector: Add the new sector to all sector lists.
      If aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.Add Then
         ' The same sector name and index go into both the GhostSector and GhostSectorTime lists.
         ' ResetBS then rebinds the grid so that the new columns show.
         myList.TemplateDataContainer.SectorsAndSpeedTraps.AddNewSector(aMessage.SectorName, aMessage.SectorIndex, eSectorTypes.GhostSector, False)
         myList.TemplateDataContainer.SectorsAndSpeedTraps.AddNewSector(aMessage.SectorName, aMessage.SectorIndex, eSectorTypes.GhostSectorTime, False)
         ResetBS()
      End If

   End Sub

   ''' <summary>
   ''' Looks for an existing row first and updates it in place. A new row is created only when no
   ''' row matches and the message type is Add, so non-Add messages for unknown cars are dropped.
   ''' </summary>
   Private Sub HandleCarUIUpdateMessage(anUpdateMessage As CarUIUpdateMessage, anAllowUpdate As Boolean)
      For Each Row In myList.OriginalList
         If Row.CarID = anUpdateMessage.ItemID Then
            Row.CarColor = anUpdateMessage.CarColor
            Row.TeamName = anUpdateMessage.TeamName
            Row.CarMake = anUpdateMessage.CarMake
            ' A category or tyre value equal to the fixed marker string leaves the row's current
            ' value in place. Colour, team and make are always overwritten.
            If anUpdateMessage.CategoryString <> "%^&*&^%" Then
               Row.Category = anUpdateMessage.CategoryString
            End If
            If anUpdateMessage.TyreManufacturer <> "%^&*&^%" Then
               Row.TyreManufacturer = anUpdateMessage.TyreManufacturer
            End If
            ' Stops at the first row with this CarID, so other rows with the same id are not
            ' touched and an Add for a known car never creates a duplicate.
            Exit Sub
         End If
      Next

      If anUpdateMessage.CarMessageType = CarUIUpdateMessage.MessageType.Add Then
         'Car doesn't already exists - add it
         Dim toAdd As CarUIUpdateMessage = anUpdateMessage
         ' The new row takes the message's category string as it stands. Only the tyre
         ' manufacturer is checked against the marker string.
         Dim newRow = GetNewDataContainer(toAdd.ItemID, toAdd.CarColor, toAdd.CategoryString)
         newRow.TeamName = toAdd.TeamName
         newRow.CarMake = toAdd.CarMake
         If toAdd.TyreManufacturer <> "%^&*&^%" Then
            newRow.TyreManufacturer = toAdd.TyreManufacturer
         End If
         ' anAllowUpdate is False during bulk import, so the row is added without an immediate
         ' refresh. The car is then registered with the car manager.
         myScoreboardControl.AddNewItem(newRow, anAllowUpdate)
         myUICarManager.AddCar(newRow)
      End If
   End Sub

   ''' <summary>
   ''' The first TypeOf branch that matches wins, so a message type derived from one tested earlier
   ''' goes to the earlier branch. Types that match no branch are ignored.
   ''' </summary>
   Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
      If TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then
         ' The rows are added without a grid refresh each; filter and grid are refreshed once after
         ' the batch.
         myScoreboardControl.ScoreboardDGV.MyIsBulkImport = True
         ' Car messages in the batch are handled directly with updates off. All other messages go
         ' back through this dispatcher, so a nested bulk message clears the bulk flag and
         ' refreshes the grid when its own batch ends.
         For Each lMessage As IUIUpdateMessage In CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages
            If TypeOf lMessage Is CarUIUpdateMessage Then
               HandleCarUIUpdateMessage(lMessage, False)
            Else
               ReceiveUIUpdateMessage(lMessage)
            End If
         Next
         ' The flag is cleared before the single filter and grid refresh, so that this refresh is
         ' not treated as part of the import.
         myScoreboardControl.ScoreboardDGV.MyIsBulkImport = False
         RefreshFilter()
         myScoreboardControl.ScoreboardDGV.RefreshDGV()
      ElseIf TypeOf anUpdateMessage Is CarUIUpdateMessage Then
         HandleCarUIUpdateMessage(anUpdateMessage, True)
      ElseIf TypeOf anUpdateMessage Is LapUIUpdateMessage Then
         myScoreboardControl.HandleLapMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is BestLapUIUpdateMessage Then
         HandleBestLapUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is SecondBestLapUIUpdateMessage Then
         HandleSecondBestLapUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is PositionUIUpdateMessage Then
         HandlePositionUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is GapUIUpdateMessage Then
         HandleGapUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is IntervalUIUpdateMessage Then
         HandleIntervalUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is GpsUIUpdateMessage Then
         HandleGpsUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is CarStatusUIUpdateMessage Then
         ' Updates the status of every row with this CarID, because this loop does not stop at the
         ' first match.
         For Each Row In myList.OriginalList
            If Row.CarID = anUpdateMessage.ItemID Then Row.UpdateStatus(CType(anUpdateMessage, CarStatusUIUpdateMessage).CarStatus)
         Next
      ElseIf TypeOf anUpdateMessage Is KilowattUIUpdateMessage Then
         myScoreboardControl.HandleKilowattMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is StintTyresUIUpdateMessage Then
         myScoreboardControl.HandleStintTyresMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is PushToPassUIUpdateMessage Then
         myScoreboardControl.HandlePushToPassMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is ManualStrategyParameterUIUpdateMessage Then
         myScoreboardControl.HandleManualStrategyParameterUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is BasicTowInformationUIUpdateMessage Then
         myScoreboardControl.HandleBasicTowInformationUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is GhostSectorUIUpdateMessage Then
         HandleGhostSectorMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is GhostSectorResetUIUpdateMessage Then
         HandleGhostSectorReset()
      ElseIf TypeOf anUpdateMessage Is TrackUIUpdateMessage Then
         myScoreboardControl.HandleTrackUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is TrackOptionsUIUpdateMessage Then
         ' Only stored; no cell changes when this message arrives.
         myLatestTrackOptionsMessage = anUpdateMessage
      ElseIf TypeOf anUpdateMessage Is UserOptionsUIUpdateMessage Then
         myScoreboardControl.HandleUserOptionsUIUpdateMessage(anUpdateMessage)
      ElseIf TypeOf anUpdateMessage Is ResetSessionUIUpdateMessage Then
         myScoreboardControl.HandleSessionResetMessage()
      ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
         myScoreboardControl.HandleResetUIUpdateMessage()
      End If
   End Sub

   ''' <summary>
   ''' Does nothing here; the session status and flash flag are not used by this control.
   ''' </summary>
   Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
   End Sub

   ''' <summary>
   ''' Overall positions go to Position, which the list sorts on; class positions to
   ''' PositionInClass.
   ''' </summary>
   Private Sub HandlePositionUIUpdateMessage(aMessage As PositionUIUpdateMessage)
      ' Overall positions are applied through the scoreboard control. Class positions are assigned
      ' straight to the row property. Any other PosType changes nothing.
      For Each Row In myList.OriginalList
         If Row.CarID = aMessage.ItemID Then
            Select Case aMessage.PosType
               Case PositionUIUpdateMessage.PositionType.Overall
                  myScoreboardControl.UpdateTimeDataTypeValue(Row.Position, Row, "Position", aMessage.Position)
               Case PositionUIUpdateMessage.PositionType.Category
                  Row.PositionInClass = aMessage.Position
            End Select
         End If
      Next
   End Sub

   ''' <summary>
   ''' The car's own best (car, class or overall best; a driver's personal best alone is not the
   ''' car's). The message carries the car in CarID, its ItemID is "All".
   ''' </summary>
   Private Sub HandleBestLapUIUpdateMessage(aMessage As BestLapUIUpdateMessage)
      ' Relies on the order of eBestType values, so every value numerically below CarBestLap is
      ' ignored.
      If aMessage.BestType < eBestType.CarBestLap Then Exit Sub
      For Each Row In myList.OriginalList
         If Row.CarID = aMessage.CarID Then
            myScoreboardControl.UpdateTimeDataTypeValue(Row.BestLapTime, Row, "BestLapTime", aMessage.LapTime)
         End If
      Next
   End Sub

   Private Sub HandleSecondBestLapUIUpdateMessage(aMessage As SecondBestLapUIUpdateMessage)
      For Each Row In myList.OriginalList
         If Row.CarID = aMessage.CarID Then
            myScoreboardControl.UpdateTimeDataTypeValue(Row.SecondBestLapTime, Row, "SecondBestLapTime", aMessage.LapTime)
         End If
      Next
   End Sub

   ''' <summary>
   ''' Gap to the leader and interval to the car in front, overall or in class.
   ''' </summary>
   Private Sub HandleGapUIUpdateMessage(aMessage As GapUIUpdateMessage)
      ' Only Overall and Category gaps are handled. Interval and IntervalClass are also written by
      ' HandleIntervalUIUpdateMessage, so the cell shows whichever message arrived last.
      For Each Row In myList.OriginalList
         If Row.CarID = aMessage.ItemID Then
            If aMessage.GapType = GapUIUpdateMessage.PositionType.Overall Then
               myScoreboardControl.UpdateTimeDataTypeValue(Row.GapToLeader, Row, "GapToLeader", aMessage.Gap)
               myScoreboardControl.UpdateTimeDataTypeValue(Row.Interval, Row, "Interval", aMessage.Interval)
               myScoreboardControl.UpdateTimeDataTypeValue(Row.NumberOfLapsBehind, Row, "NumberOfLapsBehind", aMessage.LapsBack)
            ElseIf aMessage.GapType = GapUIUpdateMessage.PositionType.Category Then
               myScoreboardControl.UpdateTimeDataTypeValue(Row.GapToClassLeader, Row, "GapToClassLeader", aMessage.Gap)
               myScoreboardControl.UpdateTimeDataTypeValue(Row.IntervalClass, Row, "IntervalClass", aMessage.Interval)
               myScoreboardControl.UpdateTimeDataTypeValue(Row.NumberOfLapsBehindClass, Row, "NumberOfLapsBehindClass", aMessage.LapsBack)
            End If
         End If
      Next
   End Sub

   ''' <summary>
   ''' Interval to the car behind or in front, overall or in class.
   ''' </summary>
   Private Sub HandleIntervalUIUpdateMessage(aMessage As IntervalUIUpdateMessage)
      ' The interval message reuses the gap message's PositionType. Anything other than Category
      ' is treated as overall.
      Dim lIsClass As Boolean = aMessage.GapType = GapUIUpdateMessage.PositionType.Category
      For Each Row In myList.OriginalList
         If Row.CarID = aMessage.ItemID Then
            ' Only ToCarBehind and ToCarAhead are handled; other interval types leave the row
            ' unchanged.
            If aMessage.IntervalType = IntervalUIUpdateMessage.eIntervalType.ToCarBehind Then
               If lIsClass Then
                  myScoreboardControl.UpdateTimeDataTypeValue(Row.IntervalToCarBehindClass, Row, "IntervalToCarBehindClass", aMessage.Interval)
               Else
                  myScoreboardControl.UpdateTimeDataTypeValue(Row.IntervalToCarBehind, Row, "IntervalToCarBehind", aMessage.Interval)
               End If
            ElseIf aMessage.IntervalType = IntervalUIUpdateMessage.eIntervalType.ToCarAhead Then
               If lIsClass Then
                  myScoreboardControl.UpdateTimeDataTypeValue(Row.IntervalClass, Row, "IntervalClass", aMessage.Interval)
               Else
                  myScoreboardControl.UpdateTimeDataTypeValue(Row.Interval, Row, "Interval", aMessage.Interval)
               End If
            End If
         End If
      Next
   End Sub

   ''' <summary>
   ''' The single factory for rows, used both for the list's template container and for every car
   ''' added by HandleCarUIUpdateMessage. Overriding it changes the row type for both.
   ''' </summary>
   Protected Overridable Function GetNewDataContainer(carId As String, carColour As System.Drawing.Color, categoryID As String) As UIScoreboardDataContainer
      Return New UIScoreboardDataContainer(carId, carColour, categoryID)
   End Function

#End Region
   ''' <summary>
   ''' True tells the update system that messages for this control are handled on the UI thread,
   ''' where the grid may be changed.
   ''' </summary>
   Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
      Get
         Return True
      End Get
   End Property
   Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages
   End Function

   Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
      Get
         Return True
      End Get
   End Property

   Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
   End Function

   ''' <summary>
   ''' Wraps the grid's single table item in an array and returns Nothing rather than an empty array
   ''' when the grid provides none.
   ''' </summary>
   Public Function GetJSONTableItem() As JSONTableItem() Implements IReportJsonTableProvider.GetJSONTableItem
      Dim lJsonTableItem = dgv_MainGridView.GetJSONTableItem(Name, False)
      If lJsonTableItem IsNot Nothing Then
         Return {lJsonTableItem}

      Else
         Return Nothing
      End If
   End Function


   ''' <summary>
   ''' Passes the column name on to the scoreboard control unchanged.
   ''' </summary>
   Public Sub HandleNotifyColumnChangedEvent(aName As String)
      myScoreboardControl.NotifyColumnChanged(aName)
   End Sub

   ''' <summary>
   ''' While a live Excel export is running, closing needs the user's confirmation.
   ''' </summary>
   Public Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet, IProjectObject.CloseWorksheet

      If dgv_MainGridView.LiveExcelExportConfiguration.IsExporting Then
         If MessageBox.Show("An Excel Live Export is still active. Are you sure you want to close this worksheet?", "Confirm close worksheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            dgv_MainGridView.LiveExcelExportConfiguration.StopExporting()
         Else
            ' Answering No returns False, so the export keeps running and nothing is disposed.
            Return False
         End If
      End If
      ' Teardown runs in this order: dispose the local ribbon bar, detach the grid's DataError
      ' handler, then close the scoreboard control. Returning True lets the host go on closing.
      rbn_1.Dispose()
      'Remove the dataerror handler because this causes problems during shutdown.
      RemoveHandler dgv_MainGridView.DataError, AddressOf HandleDataError

      myScoreboardControl.CloseControl()

      Return True

   End Function

   Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
      Return Nothing
   End Function


   Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed, IProjectObject.RenameAllowed
      Get
         Return True
      End Get
   End Property

   Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
      Get
         Return True
      End Get
   End Property

   ''' <summary>
   ''' Auto-property that starts False; nothing in this class reads or writes it.
   ''' </summary>
   Public Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag
   Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
      Get
         Return False
      End Get
   End Property

   Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControlInternal.WorksheetIcon, IProjectObject.WorksheetIcon
      Get
         Return My.Resources.ScoreboardIcon
      End Get
   End Property

   Public ReadOnly Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
      Get
         Return myScoreboardControl.ScoreboardAppearanceViewModel
      End Get
   End Property

   Public ReadOnly Property WorksheetControl As Windows.Forms.Control Implements IWorksheetControlInternal.WorksheetControl
      Get
         Return Me
      End Get
   End Property

   Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
      Return Nothing
   End Function

   Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
      Return Nothing
   End Function

   ''' <summary>
   ''' Opens a single-car view for the requested car by raising AddNewWorksheet with a new
   ''' CarScoreboard3. The host receiving the event decides where the worksheet is shown.
   ''' </summary>
   Private Sub AddNewCarScoreboard(aCarID As String)
      Dim lCarScoreboard As New CarScoreboard3(aCarID)
      RaiseEvent AddNewWorksheet(Me, lCarScoreboard)
   End Sub

End Class
