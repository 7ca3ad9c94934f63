' Shows the cars and their active drivers in two linked grids so their report settings, colours,
' categories and driving times can be edited in place. The car grid is bound through a master
' BindingSource over the caller's car list. The driver grid is bound through a child BindingSource
' on the current car's ListOfActiveDrivers, so picking a car swaps the driver rows, the car
' picture and both option panels. The apply-to-all handlers and buttons loop over every car in the
' same list, write straight into the items, then reset the bindings so the grids redraw. Edits
' therefore land in the caller's objects, because the list reference is kept, not copied.
Imports System.Linq
Imports DevComponents.DotNetBar.SuperGrid
Imports BrivoVik.Core
Imports BeldeVel.ReportGeneration

Public Class CarQuickOptions

    ''' <summary>
    ''' The caller's car list, held by reference; both grids and every bulk edit below read and
    ''' write these same items.
    ''' </summary>
    Private myList As List(Of CarProjectItem)
    ''' <summary>
    ''' Only the category names, built in the constructor, offered as the choices of the car
    ''' Category column.
    ''' </summary>
    Private myCategoryList As New List(Of String)
    Private myTyreList As List(Of TyreManufacturerItem)
    ''' <summary>
    ''' Fixed driver categorisation choices; they must be added before AddColumns_Drivers runs,
    ''' because that method takes a ToArray snapshot and later additions would not reach the editor.
    ''' </summary>
    Private myCategorisationList As New List(Of String)
    ''' <summary>
    ''' Master source over myList; its Current drives the car options panel, the picture box and the
    ''' child driver source.
    ''' </summary>
    Private myBS As BindingSource
    ''' <summary>
    ''' Child source whose list is the ListOfActiveDrivers of whatever car myBS currently points at.
    ''' </summary>
    Private myDriverBS As BindingSource
    Private myMain As Main
    Private myUIUpdateManager As UIUpdateMessageManager
    Private myDBInbox As SelectResultInbox
    Private currentSessionID As Guid
    Private stats As StatisticsSettingsContainer

    ''' <summary>
    ''' Order matters here: the lists are filled before the columns are built, and both binding
    ''' sources exist before the handlers and bindings that use them.
    ''' </summary>
    Sub New(aList As List(Of CarProjectItem), aListOfCategories As List(Of CategoryProjectItem), aListOfTyreManufacturers As List(Of TyreManufacturerItem), aMain As Main, aUIUpdateManager As UIUpdateMessageManager, aDBInbox As SelectResultInbox, aSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer)

        ' This call is required by the designer.
        InitializeComponent()

        myMain = aMain
        myUIUpdateManager = aUIUpdateManager
        myDBInbox = aDBInbox
        currentSessionID = aSessionID
        stats = aStatsSettingsContainer

        myList = aList
        myTyreList = aListOfTyreManufacturers
        ' Only CategoryName is kept, so the Category editor receives plain strings.
        For Each lItem As CategoryProjectItem In aListOfCategories
            myCategoryList.Add(lItem.CategoryName)
        Next

        AddHandler SuperGridControl1.GetCellValue, AddressOf HandleGetCellValue
        AddHandler opa_Car.ApplyMarkerStyleToAll, AddressOf HandleApplyMarkerStyleToAll
        AddHandler opa_Car.ApplyMarkerSizeToAll, AddressOf HandleApplyMarkerSizeToAll

        AddHandler opa_Driver.ApplyMarkerStyleToAll, AddressOf HandleApplyMarkerStyleToAllDrivers
        AddHandler opa_Driver.ApplyMarkerSizeToAll, AddressOf HandleApplyMarkerSizeToAllDrivers

        SuperGridControl1.PrimaryGrid.ShowRowHeaders = False
        SuperGridControl1.PrimaryGrid.AutoGenerateColumns = False
        SuperGridControl1.PrimaryGrid.DefaultRowHeight = 0

        sgc_Drivers.PrimaryGrid.ShowRowHeaders = False
        sgc_Drivers.PrimaryGrid.AutoGenerateColumns = False
        sgc_Drivers.PrimaryGrid.DefaultRowHeight = 0

        myBS = New BindingSource
        myBS.DataSource = myList
        SuperGridControl1.PrimaryGrid.DataSource = myBS

        AddHandler myBS.CurrentChanged, Sub() HandleMainBSCurrentChanged()

        ' Binds the picture box Image to the current car's CarImage text through a Base64 image
        ' binding, so the picture follows car selection.
        pic_CarImage.DataBindings.Add(New BeldeVel.Core.WinForms.Helpers.Base64ImageBinding("Image", Me.myBS, "CarImage"))


        ' Standard WinForms master-detail binding: with myBS as DataSource and
        ' "ListOfActiveDrivers" as member, the driver list re-points each time the current car
        ' changes.
        myDriverBS = New BindingSource(myBS, "ListOfActiveDrivers")
        sgc_Drivers.PrimaryGrid.DataSource = myDriverBS
        AddHandler myDriverBS.CurrentChanged, Sub() HandleDriverBSCurrentChanged()

        AddHandler sgc_Drivers.RowMarkedDirty, AddressOf HandleRowMarkedDirty
        AddHandler sgc_Drivers.GetCellValue, AddressOf HandleDriverGetCellValue

        AddHandler SuperGridControl1.RowsSorting, AddressOf HandleRowsSorting


        ' Filled here, just before AddColumns_Drivers copies it into the categorisation column's
        ' editor parameters.
        myCategorisationList.AddRange({"Platinum", "Gold", "Silver", "Bronze"})
        AddColumns_Cars()
        AddColumns_Drivers(sgc_Drivers.PrimaryGrid)

        ' Called directly because both CurrentChanged handlers were attached only after the data
        ' sources were assigned, so the panels would otherwise start without a client object.
        HandleMainBSCurrentChanged()
        HandleDriverBSCurrentChanged()
    End Sub

    ''' <summary>
    ''' Cancels any sort whose first sort column binds TyreManufacturer; sorting on other columns,
    ''' or with no sort columns, goes through unchanged.
    ''' </summary>
    Private Sub HandleRowsSorting(sender As Object, e As GridCancelEventArgs)
        If e.GridPanel.SortColumns.Count > 0 AndAlso e.GridPanel.SortColumns.Item(0).DataPropertyName = "TyreManufacturer" Then
            e.Cancel = True
        End If
    End Sub

    Private Sub SetStyleForGrid(aGrid As GridPanel)
        aGrid.ShowRowHeaders = False
        aGrid.AutoGenerateColumns = False
    End Sub

    ''' <summary>
    ''' Builds the driver grid columns; they are added in a different order from their declaration,
    ''' ending with the button column.
    ''' </summary>
    Private Sub AddColumns_Drivers(aPanel As GridPanel)

        Dim lDriverName As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lDriverName
            .Name = "DriverName"
            ' The Driver Name column displays the driver's ID property and cannot be edited.
            .DataPropertyName = "ID"
            .ReadOnly = True
            .HeaderText = "Driver Name"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .CellStyles.ReadOnly.TextColor = Color.Black
            .Width = 120
        End With


        Dim lCategorisationColumn As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lCategorisationColumn
            .EditorType = GetType(CategoryComboBox)
            ' The four categorisation strings are handed to the CategoryComboBox editor as a
            ' single array parameter.
            .EditorParams = New Object() {myCategorisationList.ToArray}
            ' New rows start as "Unknown", which is not one of the four listed categorisations.
            .DefaultNewRowCellValue = "Unknown"
            .DataPropertyName = "DriverCategorisation"
            .HeaderText = "Driver Categorisation"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .CellStyles.ReadOnly.TextColor = Color.Black
            .Width = 120
        End With


        Dim lReportName As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lReportName
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridTextBoxXEditControl)
            .DataPropertyName = "ReportName"
            .HeaderText = "Report Name"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 165
        End With

        Dim lMaxDriveTime As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lMaxDriveTime
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridIntegerInputEditControl)
            .DataPropertyName = "MaxDrivingTimeMinutes"
            .HeaderText = "Max Dr [min]"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 80
        End With

        Dim lMinDriveTime As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lMinDriveTime
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridIntegerInputEditControl)
            .DataPropertyName = "MinDrivingTimeMinutes"
            .HeaderText = "Min Dr [min]"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 80
        End With

        Dim lInitDriveTime As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lInitDriveTime
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridIntegerInputEditControl)
            ' Unlike the max and min columns, which are in minutes, this value is in seconds.
            .DataPropertyName = "InitialDrivingTimeSeconds"
            .HeaderText = "Initial Dr [s]"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 80
        End With

        ' Has no DataPropertyName; its caption comes from HandleDriverGetCellValue and its action
        ' from HandleRowMarkedDirty, both matched by this column's Name.
        Dim applyDrivingTimesColumn As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With applyDrivingTimesColumn
            .Name = ApplyDrivingTimesColumnName
            .HeaderText = ""
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridButtonXEditControl)
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .CellStyles.Default.TextColor = Color.Black
            .Width = 230

            .ReadOnly = False
            ' Sorting is off because the column carries no bound data.
            .ColumnSortMode = ColumnSortMode.None
        End With

        Dim lColour As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lColour
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridColorPickerEditControl)
            .DataPropertyName = "Colour"
            .HeaderText = "Colour"
            .ColumnSortMode = ColumnSortMode.None
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 75
        End With



        aPanel.Columns.Add(lDriverName)
        aPanel.Columns.Add(lCategorisationColumn)
        aPanel.Columns.Add(lReportName)
        aPanel.Columns.Add(lColour)
        aPanel.Columns.Add(lMaxDriveTime)
        aPanel.Columns.Add(lMinDriveTime)
        aPanel.Columns.Add(lInitDriveTime)
        aPanel.Columns.Add(applyDrivingTimesColumn)

    End Sub

    ''' <summary>
    ''' Builds the car grid columns in display order; only Car Number is read-only.
    ''' </summary>
    Private Sub AddColumns_Cars()

        Dim lCarnumber As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lCarnumber
            .Name = "CarNumber"
            .DataPropertyName = "CarNumber"
            .ReadOnly = True
            .HeaderText = "Car Number"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .CellStyles.ReadOnly.TextColor = Color.Black
            .Width = 75
        End With

        Dim lReportName As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lReportName
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridTextBoxXEditControl)
            .DataPropertyName = "CarReportName"
            .HeaderText = "Report Name"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 100
        End With

        Dim lCategoryCtrl As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lCategoryCtrl
            .EditorType = GetType(CategoryComboBox)
            ' Snapshot of the category names taken when the column is built.
            .EditorParams = New Object() {myCategoryList.ToArray}
            .DataPropertyName = "CurrentCategoryID"
            .HeaderText = "Category"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .CellStyles.ReadOnly.TextColor = Color.Black
            .Width = 75
        End With

        Dim lColour As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lColour
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridColorPickerEditControl)
            .DataPropertyName = "CarColor"
            .HeaderText = "Colour"
            .ColumnSortMode = ColumnSortMode.None
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 75

        End With

        Dim lTeamName As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lTeamName
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridTextBoxXEditControl)
            .DataPropertyName = "TeamNameBindable"
            .HeaderText = "Team"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 165
        End With


        Dim lCarMake As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lCarMake
            .EditorType = GetType(DevComponents.DotNetBar.SuperGrid.GridTextBoxXEditControl)
            .DataPropertyName = "CarMakeBindable"
            .HeaderText = "Car Make"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .Width = 165
        End With


        Dim lTyreManufacturerColumn As New DevComponents.DotNetBar.SuperGrid.GridColumn
        With lTyreManufacturerColumn
            .EditorType = GetType(CategoryComboBox)
            ' Unlike the other combo columns, this editor receives TyreManufacturerItem objects
            ' rather than strings; sorting by it is cancelled in HandleRowsSorting.
            .EditorParams = New Object() {myTyreList.ToArray}
            .DataPropertyName = "TyreManufacturer"
            .HeaderText = "Tyre Manufacturer"
            .CellStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.MiddleCenter
            .CellStyles.ReadOnly.TextColor = Color.Black
            .Width = 120

        End With

        SuperGridControl1.PrimaryGrid.Columns.Add(lCarnumber)
        SuperGridControl1.PrimaryGrid.Columns.Add(lReportName)
        SuperGridControl1.PrimaryGrid.Columns.Add(lCategoryCtrl)
        SuperGridControl1.PrimaryGrid.Columns.Add(lColour)
        SuperGridControl1.PrimaryGrid.Columns.Add(lTeamName)
        SuperGridControl1.PrimaryGrid.Columns.Add(lCarMake)
        SuperGridControl1.PrimaryGrid.Columns.Add(lTyreManufacturerColumn)
    End Sub

    ''' <summary>
    ''' Sets the marker style on every car in myList, not only the selected one;
    ''' ResetBindings(False) signals changed values, not a changed schema, so bound controls re-read
    ''' them.
    ''' </summary>
    Private Sub HandleApplyMarkerStyleToAll(sender As Object, markerStyle As Object)

        For Each lItem As CarProjectItem In myList

            lItem.MarkerStyle = markerStyle
        Next
        myBS.ResetBindings(False)
    End Sub

    Private Sub HandleApplyMarkerSizeToAll(sender As Object, markerSize As Integer)
        For Each lItem As CarProjectItem In myList
            lItem.MarkerSize = markerSize
        Next
        myBS.ResetBindings(False)
    End Sub

    ''' <summary>
    ''' Walks every car and sets the style on each of its active drivers, so drivers of cars not
    ''' currently shown are updated too.
    ''' </summary>
    Private Sub HandleApplyMarkerStyleToAllDrivers(sender As Object, markerStyle As Object)

        For Each lCar As CarProjectItem In myList
            For Each lItem In lCar.ListOfActiveDrivers
                lItem.MarkerStyle = markerStyle
            Next
        Next
        myBS.ResetBindings(False)
    End Sub

    ''' <summary>
    ''' Same walk as the style handler, applying the size to each active driver of every car.
    ''' </summary>
    Private Sub HandleApplyMarkerSizeToAllDrivers(sender As Object, markerSize As Integer)
        For Each lcar As CarProjectItem In myList
            For Each lItem In lcar.ListOfActiveDrivers
                lItem.MarkerSize = markerSize
            Next
        Next
        myBS.ResetBindings(False)
    End Sub

    Private Sub HandleGetCellValue(sender As Object, e As GridGetCellValueEventArgs)

    End Sub

    ''' <summary>
    ''' Shared by the column builder and both driver-grid handlers; all three match on this exact
    ''' name.
    ''' </summary>
    Private Const ApplyDrivingTimesColumnName As String = "ApplyDrivingTimes"
    ''' <summary>
    ''' Supplies the button caption per row: a driver categorised "Gold" gives "Apply Driving Times
    ''' to all Gold drivers", while a blank or Nothing categorisation, or a row with no driver item,
    ''' gives the "without categorisation" text.
    ''' </summary>
    Private Sub HandleDriverGetCellValue(sender As Object, e As GridGetCellValueEventArgs)
        Dim lColumn As GridColumn = e.GridPanel.Columns.Item(e.GridCell.ColumnIndex)

        If (lColumn IsNot Nothing) Then
            If (lColumn.Name = ApplyDrivingTimesColumnName) Then
                Dim lDriverItem As DriverProjectItem = TryCast(e.GridCell.GridRow?.DataItem, DriverProjectItem)
                Dim lDriverCategorisation As String = lDriverItem?.DriverCategorisation

                If (String.IsNullOrWhiteSpace(lDriverCategorisation)) Then
                    e.Value = "Apply Driving Times to all drivers without categorisation"
                Else
                    e.Value = $"Apply Driving Times to all {lDriverCategorisation} drivers"
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only for the apply-driving-times column: it copies the row driver's max and min minutes
    ''' (not the initial seconds) to matching active drivers of all cars.
    ''' </summary>
    Private Sub HandleRowMarkedDirty(sender As Object, e As GridEditEventArgs)

        If (e.GridCell IsNot Nothing) Then
            Dim lColumn As GridColumn = e.GridCell.GridColumn
            If (lColumn IsNot Nothing) Then

                If (lColumn.Name = ApplyDrivingTimesColumnName) Then
                    Dim lDriver As DriverProjectItem = TryCast(e.GridCell.GridRow?.DataItem, DriverProjectItem)
                    If (lDriver IsNot Nothing) Then

                        ' Values are captured once from the source driver before the loop, so
                        ' every target gets the same pair.
                        Dim lDriverCategorisation As String = lDriver.DriverCategorisation
                        Dim lMaxDrivingTimeMinutes = lDriver.MaxDrivingTimeMinutes
                        Dim lMinDrivingTimeMinutes = lDriver.MinDrivingTimeMinutes

                        For Each lCar As CarProjectItem In myList

                            For Each lDriverItem As DriverProjectItem In lCar.ListOfActiveDrivers

                                ' The source driver is skipped by reference, so a second object
                                ' with equal values still gets updated.
                                If (Not ReferenceEquals(lDriverItem, lDriver)) Then
                                    ' Matching ignores case, so "gold" matches "Gold"; two Nothing
                                    ' categorisations also count as equal, so uncategorised
                                    ' drivers share times with each other.
                                    If (String.Equals(lDriverItem.DriverCategorisation, lDriverCategorisation, StringComparison.OrdinalIgnoreCase)) Then
                                        lDriverItem.MaxDrivingTimeMinutes = lMaxDrivingTimeMinutes
                                        lDriverItem.MinDrivingTimeMinutes = lMinDrivingTimeMinutes
                                    End If
                                End If
                            Next
                        Next

                        ' Both sources are reset so the driver grid and the car-level bindings
                        ' re-read the changed drivers.
                        myDriverBS.ResetBindings(False)
                        myBS.ResetBindings(False)

                    End If
                End If
            End If
        End If

    End Sub

    Private Sub btn_Close_Click(sender As Object, e As EventArgs) Handles btn_Close.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' Takes driving times from myMain keyed by driver ID and stores them as each driver's initial
    ''' time; this loops over ListOfDrivers, not only the active ones.
    ''' </summary>
    Private Sub btn_SetCurrentAsInitial_Click(sender As Object, e As EventArgs) Handles btn_SetCurrentAsInitial.Click

        Dim lDrivers As Dictionary(Of String, Double) = myMain.GetDriverDrivingTimes
        Dim lCar As CarProjectItem
        For Each lCar In myList
            Dim lDriverItem As DriverProjectItem
            For Each lDriverItem In lCar.ListOfDrivers
                Dim lDriverDrivingTime As Double = 0
                ' On a missing ID, TryGetValue sets its out argument to 0, so drivers without a
                ' recorded time get 0 seconds.
                lDrivers.TryGetValue(lDriverItem.ID, lDriverDrivingTime)
                lDriverItem.InitialDrivingTimeSeconds = lDriverDrivingTime
            Next
        Next

        ' Only the driver source is reset because only driver values changed.
        myDriverBS.ResetBindings(False)
    End Sub

    ''' <summary>
    ''' Zeros the initial driving time of every driver of every car, again using ListOfDrivers
    ''' rather than only the active ones.
    ''' </summary>
    Private Sub btn_ResetDrivingTimes_Click(sender As Object, e As EventArgs) Handles btn_ResetDrivingTimes.Click
        Dim lCar As CarProjectItem
        For Each lCar In myList
            Dim lDriverItem As DriverProjectItem
            For Each lDriverItem In lCar.ListOfDrivers
                lDriverItem.InitialDrivingTimeSeconds = 0
            Next
        Next
        myDriverBS.ResetBindings(False)
    End Sub

    Private Sub btn_SelectImage_Click(sender As Object, e As EventArgs) Handles btn_SelectImage.Click

        ' Without a current car nothing happens and no file dialog opens.
        If (myBS.Current IsNot Nothing) Then

            Dim lFilePath = BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("Images (*.jpeg, *.jpg, *.png)|*.jpeg;*.jpg;*.png", "")

            ' An empty path leaves the car unchanged.
            If (lFilePath <> "") Then

                ' Image.FromFile keeps the file open until the image is disposed, so the Base64
                ' PNG text is produced first and the image disposed right after.
                Dim lImage = System.Drawing.Image.FromFile(lFilePath)

                Dim lImageBase64 = BeldeVel.Core.WinForms.Helpers.ImageHelpers.ImageToBase64(lImage, System.Drawing.Imaging.ImageFormat.Png)
                lImage.Dispose()

                ' Current is cast again and checked, so a non-car item is ignored.
                Dim lCar As CarProjectItem = TryCast(myBS.Current, CarProjectItem)

                If (lCar IsNot Nothing) Then
                    lCar.CarImage = lImageBase64
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Keeps the car options panel pointed at the selected car; it receives Nothing when no car is
    ''' current.
    ''' </summary>
    Private Sub HandleMainBSCurrentChanged()
        opa_Car.ClientObject = myBS.Current
    End Sub

    ''' <summary>
    ''' Same for the driver panel, which follows the child source and so changes both on driver
    ''' selection and on car selection.
    ''' </summary>
    Private Sub HandleDriverBSCurrentChanged()
        opa_Driver.ClientObject = myDriverBS.Current
    End Sub

    Private Sub btn_ClearImage_Click(sender As Object, e As EventArgs) Handles btn_ClearImage.Click

        ' With no current car the click does nothing; otherwise the stored image text is cleared.
        Dim lCar As CarProjectItem = TryCast(myBS.Current, CarProjectItem)

        If (lCar IsNot Nothing) Then
            lCar.CarImage = ""
        End If

    End Sub

    ''' <summary>
    ''' Image editor variant whose only addition is taking its ImageSizeMode as a constructor
    ''' argument.
    ''' </summary>
    Private Class MyGridImageEditControl
        Inherits DevComponents.DotNetBar.SuperGrid.GridImageEditControl

        Public Sub New(sizeMode As ImageSizeMode)
            MyBase.New()
            Me.ImageSizeMode = sizeMode
        End Sub


    End Class


End Class
