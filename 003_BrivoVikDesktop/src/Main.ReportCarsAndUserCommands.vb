' Builds the report selection tree from car, driver and stint data, and sends flag, driver, pit-in
' and drive-time commands through to myDataDistribution. It also shows dialogs owned by the
' workbook window that is currently active, and keeps the project tree, car and category lists and
' NLS pit stop settings in step with user actions. State shared across these methods includes
' myDataDistribution, myListOfWorkbooks, myProject and myListOfMessagesForBroadcast. Callbacks
' such as the auto-report handlers may arrive off the UI thread, so they re-invoke themselves on
' myInvokeForm before touching any workbook.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.WinForms.Helpers

Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.ReportGeneration
Imports BrivoVik.Desktop.Definitions.Worksheet

Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces

Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Imports BrivoVik.Core
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.DataContainers

Partial Public Class Main
  Implements IUIUpdateControl, INotifyPropertyChanged


  ''' <summary>
  ''' This method adds a new car to our UI interface.
  ''' </summary>
  ''' <param name="aListOfCars">Car IDs</param>
  ''' <param name="aSuffix">Some string that we need to apply to our field name in order that it doesn't conflict with what we already have</param>
  ''' <param name="aUIInterface">UI interface to be modified</param>
  ''' <param name="aSessionAlias">Session identifier</param>
  ''' <param name="aSessionID">Session id</param>
  ''' <param name="aCarProfileManager">The profile manager containing info on all stints and drivers for the car</param>
  Private Sub AddToUIInterface(ByVal aListOfCars As List(Of String), ByVal aSuffix As String, ByVal aUIInterface As BrivoVikReportUIInterface, ByVal aSessionAlias As String, ByVal aSessionID() As String, ByVal aCarProfileManager As BaseCarProfileManager, ByVal aListOfCategories As List(Of String))

    '----We need to work out a list of driver names.  To try to do this we need to collate the per stint driver information and compare it between the selected sessions
    Dim myCarIDList As New List(Of String)
    ' The car IDs are copied into a separate list so that one "_merge" entry can carry every
    ' selected car in a single array. The loop further down then adds a separate entry for each
    ' car.
    For Each myCarID As String In aListOfCars
      myCarIDList.Add(myCarID)
    Next

    ' The merged field name is the suffix plus "_merge". If aListOfCars holds {"7","12"}, this one
    ' entry carries both IDs, while the per-car field receives {"7"} and {"12"} as two separate
    ' entries.
    aUIInterface.AddCar(aSuffix & "_merge", aSessionAlias, aSessionID, myCarIDList.ToArray())

    For Each myCarID As String In aListOfCars
      ' Each car gets its own entry under the plain suffix. The level-3 and level-4 entries below
      ' point back to it through aSuffix in their parent path.
      aUIInterface.AddCar(aSuffix, aSessionAlias, aSessionID, {myCarID})

      ' A Nothing result skips the car's driver, stint and long or short stint levels entirely, so
      ' only the car entry is added for it.
      Dim myListOfAllDrivers As List(Of String) = aCarProfileManager.GetAllDriversForCar(myCarID)
      Dim myLastDriver As String = ""

      If myListOfAllDrivers IsNot Nothing Then
        For Each myDriver As String In myListOfAllDrivers

          ' Drivers sit at level 3. The parent path is the session alias and then the car field,
          ' and each parent is given its values: all the session IDs, then this single car.
          aUIInterface.AddAtLevel(aSuffix & "_Driver", {myDriver}, {aSessionAlias, aSuffix}, {aSessionID, New String() {myCarID}}.ToList, 3)

          ' myLastDriver is set to the driver being handled, so every level-4 entry below hangs
          ' under this driver.
          myLastDriver = myDriver

          Dim myStintList As New List(Of String)
          ' Stint IDs are gathered across every selected session and then deduplicated. For
          ' example, sessions returning {"1","2"} and {"2","3"} give {"1","2","3"}. A session that
          ' returns Nothing simply adds nothing.
          For Each mySessionId In aSessionID
            Dim myStints As List(Of String) = aCarProfileManager.GetAllStintIDsForDriver(mySessionId, myCarID, myDriver)
            If myStints IsNot Nothing Then
              myStintList.AddRange(myStints)
            End If
          Next
          myStintList = myStintList.Distinct.ToList

          ' The Count check decides the branch. Distinct.ToList always returns a list, which may
          ' be empty.
          If myStintList IsNot Nothing AndAlso myStintList.Count > 0 Then
            ' "_AllStints" receives the whole stint list as one multi-value entry, while the loop
            ' below adds one "_Stints" entry per stint. Both sit at level 4 under car and driver.
            aUIInterface.AddAtLevel(aSuffix & "_AllStints", myStintList.ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)

            For Each myStint In myStintList


              aUIInterface.AddAtLevel(aSuffix & "_Stints", {myStint}, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)
            Next
          Else
            ' When the driver has no stints, both fields still receive an empty entry under this
            ' driver. This keeps the level-4 fields present for every driver.
            aUIInterface.AddAtLevel(aSuffix & "_Stints", (New List(Of String)).ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)

            aUIInterface.AddAtLevel(aSuffix & "_AllStints", (New List(Of String)).ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)
          End If


          ' Long stints repeat the same collect, deduplicate and add pattern, using
          ' GetAllRaceStintIDsForCar and the "_LongStints" and "_AllLongStints" fields.
          Dim myLongStintList As New List(Of String)
          For Each mySessionId In aSessionID
            Dim myLongStints As List(Of String) = aCarProfileManager.GetAllRaceStintIDsForCar(mySessionId, myCarID, myDriver)
            If myLongStints IsNot Nothing Then
              myLongStintList.AddRange(myLongStints)
            End If
          Next
          myLongStintList = myLongStintList.Distinct.ToList

          If myLongStintList IsNot Nothing AndAlso myLongStintList.Count > 0 Then
            aUIInterface.AddAtLevel(aSuffix & "_AllLongStints", myLongStintList.ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)

            For Each myStint In myLongStintList

              aUIInterface.AddAtLevel(aSuffix & "_LongStints", {myStint}, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)
            Next

          Else
            aUIInterface.AddAtLevel(aSuffix & "_LongStints", (New List(Of String)).ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)
            aUIInterface.AddAtLevel(aSuffix & "_AllLongStints", (New List(Of String)).ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)

          End If

          ' Short stints follow the same pattern again, using GetAllQualiStintIDsForCar and the
          ' "_ShortStints" and "_AllShortStints" fields.
          Dim myShortStintList As New List(Of String)
          For Each mySessionId In aSessionID
            Dim myShortStints As List(Of String) = aCarProfileManager.GetAllQualiStintIDsForCar(mySessionId, myCarID, myDriver)
            If myShortStints IsNot Nothing Then
              myShortStintList.AddRange(myShortStints)
            End If
          Next

          myShortStintList = myShortStintList.Distinct.ToList

          If myShortStintList IsNot Nothing AndAlso myShortStintList.Count > 0 Then
            aUIInterface.AddAtLevel(aSuffix & "_AllShortStints", myShortStintList.ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)

            For Each myStint In myShortStintList

              aUIInterface.AddAtLevel(aSuffix & "_ShortStints", {myStint}, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)
            Next
          Else
            aUIInterface.AddAtLevel(aSuffix & "_ShortStints", (New List(Of String)).ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)
            aUIInterface.AddAtLevel(aSuffix & "_AllShortStints", (New List(Of String)).ToArray, {aSessionAlias, aSuffix, aSuffix & "_Driver"}, {aSessionID, New String() {myCarID}, New String() {myLastDriver}}.ToList, 4)

          End If

        Next

      End If
    Next

  End Sub

  ''' <summary>
  ''' Each Force…Flag method hands the flag state straight to myDataDistribution without any checks
  ''' here.
  ''' </summary>
  Public Sub ForceGreenFlag()
    myDataDistribution.ForceGreenFlag()
  End Sub

  Public Sub ForceYellowFlag()
    myDataDistribution.ForceYellowFlag()
  End Sub

  Public Sub ForceFullCourseYellowFlag()
    myDataDistribution.ForceFullCourseYellowFlag()
  End Sub

  Public Sub ForceCheckeredFlag()
    myDataDistribution.ForceCheckeredFlag()
  End Sub

  ''' <summary>
  ''' The message box is owned by the active workbook when one is found, so it appears over that
  ''' window. Otherwise it is shown without an owner.
  ''' </summary>
  Public Sub HandleShowMessageBoxToUser(ByVal aMessage As String, ByVal aCaption As String)

    Dim myWorkbook As Workbook = GetActiveWorkbook()
    If myWorkbook Is Nothing Then
      MessageBox.Show(aMessage, aCaption)
    Else
      MessageBox.Show(myWorkbook, aMessage, aCaption)
    End If

  End Sub


  ''' <summary>
  ''' This overload works the same way but always uses an OK button and the icon supplied by the
  ''' caller.
  ''' </summary>
  Public Sub HandleShowMessageBoxToUser(ByVal aMessage As String, ByVal aCaption As String, ByVal aMessageBoxIcon As MessageBoxIcon)

    Dim myWorkbook As Workbook = GetActiveWorkbook()
    If myWorkbook Is Nothing Then
      MessageBox.Show(aMessage, aCaption, MessageBoxButtons.OK, aMessageBoxIcon)
    Else
      MessageBox.Show(myWorkbook, aMessage, aCaption, MessageBoxButtons.OK, aMessageBoxIcon)
    End If

  End Sub

  ''' <summary>
  ''' The button set is chosen by the caller, and the button the user pressed is returned so the
  ''' caller can branch on it.
  ''' </summary>
  Public Function HandleShowMessageBoxToUser(ByVal aMessage As String, ByVal aCaption As String, ByVal buttons As MessageBoxButtons, ByVal anIcon As MessageBoxIcon) As DialogResult

    Dim myResult As DialogResult

    Dim myWorkbook As Workbook = GetActiveWorkbook()
    If myWorkbook Is Nothing Then
      myResult = MessageBox.Show(aMessage, aCaption, buttons, anIcon)
    Else
      myResult = MessageBox.Show(myWorkbook, aMessage, aCaption, buttons, anIcon)
    End If

    Return myResult

  End Function


  ''' <summary>
  ''' The handle from GetActiveWindow is compared with each workbook's Handle. If nothing matches,
  ''' or the lookup throws, the first workbook in the list is returned instead. Nothing is returned
  ''' only when myListOfWorkbooks is empty.
  ''' </summary>
  Private Function GetActiveWorkbook() As Workbook

    Try

      Dim myActiveWindowPtr As IntPtr = GetActiveWindow()
      For Each myWorkbook In myListOfWorkbooks

        If myWorkbook.Handle = myActiveWindowPtr Then
          Return myWorkbook
        End If
      Next

    Catch ex As Exception
      'Failed to get the active workbook - maybe Windows prevented it.  Fall back to the first workbook in the list
    End Try

    ' This fallback is reached both after a failed lookup and when no workbook owns the active
    ' window.
    If myListOfWorkbooks.Count > 0 Then
      Return myListOfWorkbooks(0)
    End If

    'Something has gone wrong if we've got this far...
    Return Nothing


  End Function


  ''' <summary>
  ''' Controls that are project objects and already added to the project are renamed through the
  ''' "Tree1" project tree by their InMemoryID. If that ID is Guid.Empty, nothing is renamed. Any
  ''' other control just has its WorksheetName set.
  ''' </summary>
  Public Sub RenameWorksheetItem(ByVal aWorksheetControl As IWorksheetControl, ByVal aNewName As String)
    If GetType(IProjectObject).IsAssignableFrom(aWorksheetControl.GetType) AndAlso aWorksheetControl.IsAddedToProject Then

      Dim myProjectObject As IProjectObject = CType(aWorksheetControl, IProjectObject)

      If myProjectObject.InMemoryID <> Guid.Empty Then
        myProject.RenameItem("Tree1", myProjectObject.InMemoryID, aNewName)
      End If

    Else
      aWorksheetControl.WorksheetName = aNewName
    End If

  End Sub

  ''' <summary>
  ''' The option name chooses which setting is pushed out. Names not listed here are ignored.
  ''' </summary>
  Private Sub HandleUserOptionChanged(ByVal sender As UserOptions, ByVal anOptionChanged As String)

    Select Case anOptionChanged
      Case "SortScoreboardAtSectors"
        myDataDistribution.SortScoreboardAtSectors = sender.SortScoreboardAtSectors
      Case "FormulaE"
        myDataDistribution.UpdateFormulaEPower(sender.FormulaEDefaultPower, sender.FormulaEPowerMode)
      Case "RaceFinishCalculation"
        UpdateSessionSettingsFromUserOptions()
      Case "TowCalculator"
        ' Tow calculator settings are broadcast as a message with Guid.Empty. The values are read
        ' from the UserOptions singleton, not from sender.
        myListOfMessagesForBroadcast.Add(New TowCalcOptionsUIUpdateMessage(Guid.Empty, myControlID, UserOptions.GetInstance.TowCalculatorSlowSectorThreshold, UserOptions.GetInstance.TowCalculatorNoTowGap, UserOptions.GetInstance.TowCalculatorAditionalSectors))
    End Select

  End Sub

  Private Sub HandleAutoReportSuccessful()

    ' Report completion can be signalled from another thread. The method re-invokes itself on
    ' myInvokeForm's thread and returns, so the body only runs on the UI thread.
    If myInvokeForm.InvokeRequired Then
      myInvokeForm.Invoke(Sub()
                            HandleAutoReportSuccessful()

                          End Sub)
      Exit Sub
    End If

    ' Every open workbook is told that report creation has finished. The failure handler does the
    ' same, so neither outcome leaves a workbook still waiting.
    For Each myWorkbook As Workbook In myListOfWorkbooks
      myWorkbook.HandleReportCreationFinished()
    Next

    DesktopAlert.Show("Report created successfully.  It has been opened automatically.", eDesktopAlertColor.Green, eAlertPosition.BottomRight)

  End Sub

  Private Sub HandleAutoReportFailed()

    ' The thread marshalling here is the same as in the success handler.
    If myInvokeForm.InvokeRequired Then
      myInvokeForm.Invoke(Sub()
                            HandleAutoReportFailed()

                          End Sub)
      Exit Sub
    End If

    For Each myWorkbook As Workbook In myListOfWorkbooks
      myWorkbook.HandleReportCreationFinished()
    Next

    HandleShowMessageBoxToUser("Report creation has failed for an unknown reason.  Please contact support.", "Report Failed")

  End Sub

  Public Sub AddNewLiveExcelExportProfile()

    ' This opens the add-item form aimed at the "LiveExcelExportProfiles" folder of "Tree1",
    ' creating a LiveExcelExportProfile.
    AddItemToTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "LiveExcelExportProfiles"), "New Live Excel Export Profile", GetType(LiveExcelExportProfile), True)

  End Sub

  Public Sub ImportLiveExcelExportProfile()
    Dim myFilePath As String = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("BrivoVik live Excel export profile (*.lep)|*.lep", "")

    ' An empty path means no file was chosen, so nothing is imported.
    If myFilePath <> "" Then
      myProject.ImportItem("Tree1", myProject.GetFolderNodeById("Tree1", "LiveExcelExportProfiles"), myFilePath, GetType(LiveExcelExportProfile))
    End If
  End Sub

  Public Sub AddDriverToCar(ByVal aCarID As String, ByVal aDriver As DriverDataItem)
    myDataDistribution.AddDriverToCar(aCarID, aDriver)
  End Sub

  Public Sub ShowAutoReplayExportControl(ByVal aWorkbook As Workbook)

    ' Only one auto replay export form exists at a time. It is created and added to aWorkbook only
    ' when it has never been made or has been disposed. Otherwise its tab is brought to the front
    ' in whichever workbook holds it, and nothing happens if no workbook holds it.
    If myAutoReplayExportForm Is Nothing OrElse myAutoReplayExportForm.IsDisposed Then
      myAutoReplayExportForm = New AutoReplayExportForm
      myAutoReplayExportForm.WorksheetName = "Auto Replay Export"
      AddControl(myAutoReplayExportForm, aWorkbook)
    Else
      Dim myFoundWorkbook As Workbook = GetWorkbookContainingItem(myAutoReplayExportForm)

      If myFoundWorkbook IsNot Nothing Then
        myFoundWorkbook.BringTabToFront(myAutoReplayExportForm)
      End If
    End If

  End Sub

  Public Sub ShowCarQuickOptions(ByVal aWorkbook As Workbook)

    Dim myCarOptionsForm As New CarQuickOptions(ListOfCarProjectItems, ListOfCategories.ToList(), ListOfTyreManufacturers, Me, myDataDistribution.UIUpdateManager, myDataDistribution.DbInbox, myDataDistribution.CurrentSessionID, myDataDistribution.StatsSettingsContainer)

    ' The dialog is modal, so the dispose call, the wizard step and the project save all run only
    ' after it closes. The wizard is advanced only when a wizard exists.
    myCarOptionsForm.ShowDialog(aWorkbook)
    myCarOptionsForm.Dispose()
    myNewProjectWizard?.AdvanceWizard(NewProjectWelcomeScreen.eWizardState.ConfigureCars)

    If myProject IsNot Nothing Then
      ' A False result from SaveProject(True) is reported to the user as an error dialog.
      If Not myProject.SaveProject(True) Then
        MessageBox.Show("There was an error saving your project.  Please ensure you have sufficient privileges to create files in your chosen project directory and you have enough space on this disk.", "Cannot create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
    End If

  End Sub


  Private Function DeleteCategory(aCategoryProjectItem As CategoryProjectItem) As Boolean

    'We can't do this in net' mode.
    If myDataDistribution.IsNetworkConnected Then
      ' Deletion is refused while networked, and the caller receives False.
      Return False
    End If

    ' The local project item is removed only after myDataDistribution reports success, which keeps
    ' the list and the data store in step.
    If myDataDistribution.DeleteCategory(aCategoryProjectItem.CategoryName) Then
      myListOfCategoryProjectItems.Remove(aCategoryProjectItem)
      Return True
    End If

    Return False

  End Function

  Private Function DeleteCar(aCarProjectItem As CarProjectItem) As Boolean

    'We can't do this in net' mode.
    If myDataDistribution.IsNetworkConnected Then
      ' Car deletion follows the same networked refusal and success-only removal as category
      ' deletion.
      Return False
    End If

    If myDataDistribution.DeleteCar(aCarProjectItem.CarID) Then
      myListOfCarProjectItems.Remove(aCarProjectItem)
      Return True
    End If

    Return False

  End Function

  Public Sub RefreshAllDriveTimeCalculations()

    myDataDistribution.RefreshAllDriveTimeCalculations()

  End Sub

  ''' <summary>
  ''' Performs database maintenance on the SQLite database
  ''' </summary>
  Public Sub PerformDatabaseMaintenance()

    ' Maintenance runs only for the SQLite interface. Any other database interface just gets an
    ' information message.
    If TypeOf myDataDistribution.DBInterface Is SQLiteDatabaseInterface Then
      Try
        CType(myDataDistribution.DBInterface, SQLiteDatabaseInterface).PerformDatabaseMaintenance()
        MessageBox.Show("Database maintenance completed successfully", "Database maintenance complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
      Catch ex As Exception
        ' Failures are logged with a fixed identifier and shown to the user, and are not rethrown.
        logger.Error(ex, "{C1058F18-392B-42B8-92CC-6DCE94C14F79}", "Error performing database maintenance")
        MessageBox.Show("There was an error performing the database maintenance.", "Error performing database maintenance", MessageBoxButtons.OK, MessageBoxIcon.Error)
      End Try
    Else
      MessageBox.Show("Database maintenance is not required.", "Database Maintenance", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End If

  End Sub

  Public Sub UpdateNLSPitStopTimes(aNLSPitStopTimesDefinition As NLSPitStopTimesDefinition)

    ' The definition is stored and broadcast, and then its file path is recorded in the project.
    ' Passing Nothing clears the path to "".
    myNLSPitStopTimesDefinition = aNLSPitStopTimesDefinition
    myListOfMessagesForBroadcast.Add(New NLSStopTimesUIUpdateMessage(myNLSPitStopTimesDefinition))

    If myProject IsNot Nothing Then
      If myNLSPitStopTimesDefinition Is Nothing Then
        myProject.NLSStopTimesFilePath = ""
      Else
        myProject.NLSStopTimesFilePath = myNLSPitStopTimesDefinition.FilePath
      End If

    End If

  End Sub

  Public Sub SetAllCarsPitIn()

    Dim mySetPitinForm As New SetPitInForm
    ' Pit-in is applied only when the dialog closes with OK. The form is disposed on every path.
    If mySetPitinForm.ShowDialog = DialogResult.OK Then
      myDataDistribution.SetAllCarsToPitIn(mySetPitinForm.CarIDList, mySetPitinForm.AddSfAndPitOut)
    End If
    mySetPitinForm.Dispose()

  End Sub

  ''' <summary>
  ''' MRU items count as equal when their ProjectPath strings are equal. VB string "=" treats
  ''' Nothing and "" as equal, and the hash maps Nothing to "", so equal items always hash alike.
  ''' </summary>
  Private Class MRUProjectItemComparer
    Implements IEqualityComparer(Of MRUProjectItem)

    Public Function Equals1(x As MRUProjectItem, y As MRUProjectItem) As Boolean Implements IEqualityComparer(Of MRUProjectItem).Equals
      Return x.ProjectPath = y.ProjectPath
    End Function

    Public Function GetHashCode1(obj As MRUProjectItem) As Integer Implements IEqualityComparer(Of MRUProjectItem).GetHashCode
      Return If(obj.ProjectPath, "").GetHashCode()
    End Function

  End Class

End Class
