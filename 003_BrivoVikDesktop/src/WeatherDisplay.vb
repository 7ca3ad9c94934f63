'*************************************************************************************
'* WeatherDisplay.vb
'*
'* This control will display all available weather data.
'*
'***************************************************************************************
Imports System.Windows.Forms
Imports System.Xml
Imports DevComponents.DotNetBar
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls.Workbook
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Database

Public Class WeatherDisplay
  Inherits UserControl
  Implements IUIUpdateControl, IWorksheetControlInternal

#Region " Members "

  ''' <summary>
  ''' Each instance gets its own ID, fixed for its lifetime, and ControlID always returns it.
  ''' </summary>
  Private myID As Guid = Guid.NewGuid()

  ''' <summary>
  ''' Public constructor
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New()

    InitializeComponent()
    Me.Dock = DockStyle.Fill
    ' This is also the initial WorksheetName, since that property reads and writes Name.
    Me.Name = "Weather Conditions"
    ' Clears the designer's sample values (45° bearing, 10 km/h and "0.00" labels) so the panel
    ' stays blank until the first weather message.
    Me.CompassDisplay1.CurrentBearing = Nothing
    Me.CompassDisplay1.WindSpeedKMH = Nothing
    Me.lbl_AirTemp.Text = ""
    Me.lbl_TrackTemp.Text = ""
    Me.lbl_AirPressure.Text = ""
    Me.lbl_Humidity.Text = ""
  End Sub


#End Region

#Region " IUIUpdateControl Membership "

  ''' <summary>
  ''' So we can manage multiple sessions within a single class
  ''' </summary>
  ''' <value>The ID of the runtime controller for the session display</value>
  ''' <returns>The ID</returns>
  ''' <remarks></remarks>
  Public ReadOnly Property ControlID() As System.Guid Implements Interfaces.IUIUpdateControl.ControlID, IWorksheetControl.ControlID
    Get
      Return Me.myID

    End Get
  End Property


  ''' <summary>
  ''' Gets or sets a flag to indicate that the UI Control needs reinitialization
  ''' </summary>
  ''' <value>Whether the control needs to be reinitialized</value>
  ''' <returns>Whether the control needs to be reinitialized</returns>
  ''' <remarks></remarks>
  Public Property ReinitializationFlag() As Boolean = False Implements Interfaces.IUIUpdateControl.ReinitializationFlag

  ''' <summary>
  ''' Indicates whether the control requires all messages to be repainted
  ''' </summary>
  Public ReadOnly Property RequiresPaint() As Boolean Implements Interfaces.IUIUpdateControl.RequiresPaint
    Get
      Return False
    End Get
  End Property


  ''' <summary>
  ''' Indicates whether the control must run in the main UI thread
  ''' </summary>
  ''' <value>True if the control cannot be operated on by a thread other than the UI thread</value>
  ''' <returns>True if the control cannot be operated on by a thread other than the UI thread</returns>
  ''' <remarks></remarks>
  Public ReadOnly Property RunsInUIThread() As Boolean Implements Interfaces.IUIUpdateControl.RunsInUIThread
    Get
      ' HandleWeatherMessage sets label text and calls Refresh, which Windows Forms allows only on
      ' the thread that created the controls.
      Return True
    End Get
  End Property


  ''' <summary>
  ''' Whether the control uses bulk initialization.
  ''' </summary>
  ''' <value>Whether the control uses bulk initialization</value>
  ''' <returns>Whether the control uses bulk initialization</returns>
  ''' <remarks></remarks>
  Public ReadOnly Property UseBulkInitialization() As Boolean Implements Interfaces.IUIUpdateControl.UseBulkInitialization
    Get
      Return False
    End Get
  End Property


  ''' <summary>
  ''' Session status messages are not shown in this control.
  ''' </summary>
  ''' <param name="aSessionUIUpdateMessage"></param>
  ''' <remarks></remarks>
  Public Sub PaintControl(ByVal aSessionUIUpdateMessage As Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, _
                          ByVal aFlashFlag As Boolean) Implements Interfaces.IUIUpdateControl.PaintControl


  End Sub

  ''' <summary>
  ''' Receive and handle a weather UI update message
  ''' </summary>
  ''' <param name="anUpdateMessage"></param>
  ''' <remarks></remarks>
  Public Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage

    'If we receive a weather message, then we will handle it.
    If TypeOf (anUpdateMessage) Is WeatherUIUpdateMessage Then

      ' Messages of any other type are ignored.
      HandleWeatherMessage(DirectCast(anUpdateMessage, WeatherUIUpdateMessage))
    End If


  End Sub

  ''' <summary>
  ''' Get the feed data requests for this control.
  ''' </summary>
  ''' <returns>An array of feed data requests</returns>
  ''' <remarks></remarks>
  Public Function GetDatabaseRequests() As DatabaseRequest() Implements Interfaces.IUIUpdateControl.GetDatabaseRequests


  End Function

  ''' <summary>
  ''' Get the initialization messages for the requested control ID.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetInitializationMessages(ByVal aTargetControlID As System.Guid) As System.Collections.Generic.List(Of Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.GetInitializationMessages


  End Function


  ''' <summary>
  ''' Handle the processing of the message
  ''' </summary>
  ''' <param name="aMessage"></param>
  ''' <remarks></remarks>
  Private Sub HandleWeatherMessage(ByVal aMessage As Messages.WeatherUIUpdateMessage)

    ' Flagged messages are dropped before any field changes, and no refresh happens for them.
    If aMessage.ShowInWeatherDisplay = False Then Return

    ' The compass changes only when speed and direction both arrive. A message with just one of
    ' them keeps the previous bearing and speed.
    If aMessage.WindSpeed IsNot Nothing Then
      If aMessage.WindDirection IsNot Nothing Then
        If UserOptions.GetInstance.UnitsScheme = eUnitsScheme.Metric Then
          Me.CompassDisplay1.WindSpeedKMH = aMessage.WindSpeed
        Else
          ' In imperial mode the compass receives miles per hour through WindSpeedKMH, so 100 km/h
          ' arrives as 100 / 1.60934 = 62.14.
          Me.CompassDisplay1.WindSpeedKMH = GetMphFromKmh(aMessage.WindSpeed)
        End If
        Me.CompassDisplay1.CurrentBearing = aMessage.WindDirection
      End If
    End If

    ' A missing reading leaves the label's last text in place, so a partial message updates only
    ' the fields it carries.
    If aMessage.AirTemperature IsNot Nothing Then
      If UserOptions.GetInstance.UnitsScheme = eUnitsScheme.Metric Then
        Me.lbl_AirTemp.Text = $"{aMessage.AirTemperature.Value.ToString("0.0")} °C"
      Else
        ' For example, 25.0 °C shows as 25 * 1.8 + 32 = "77.0 °F".
        Me.lbl_AirTemp.Text = $"{GetDegFFromDegC(aMessage.AirTemperature.Value).ToString("0.0")} °F"
      End If
    End If

    If aMessage.AirPressure IsNot Nothing Then
      If UserOptions.GetInstance.UnitsScheme = eUnitsScheme.Metric Then
        Me.lbl_AirPressure.Text = $"{aMessage.AirPressure.Value.ToString("0.0")} kPa"
      Else
        ' Pressure gets two decimals in inHg against one in kPa, so 101.3 kPa shows as "29.91
        ' inHg".
        Me.lbl_AirPressure.Text = $"{GetInHgFromkPascal(aMessage.AirPressure.Value).ToString("0.00")} inHg"
      End If
    End If

    If aMessage.TrackTemperature IsNot Nothing Then
      If UserOptions.GetInstance.UnitsScheme = eUnitsScheme.Metric Then
        Me.lbl_TrackTemp.Text = $"{aMessage.TrackTemperature.Value.ToString("0.0")} °C"
      Else
        Me.lbl_TrackTemp.Text = $"{GetDegFFromDegC(aMessage.TrackTemperature.Value).ToString("0.0")} °F"
      End If
    End If

    If aMessage.Humidity IsNot Nothing Then
      Me.lbl_Humidity.Text = $"{aMessage.Humidity.Value.ToString("0.0")} %"
    End If

    If aMessage.TrackLineTemperatures IsNot Nothing Then
      ' SetupDisplay is called on every message that carries line temperatures, always before the
      ' update with the same data.
      Me.TrackTemperaturesDisplay1.SetupDisplay(aMessage.TrackLineTemperatures)
      Me.TrackTemperaturesDisplay1.UpdateTrackTemperatures(aMessage.TrackLineTemperatures)
    End If

    If aMessage.AirTemperature IsNot Nothing Then
      If aMessage.TrackTemperature IsNot Nothing Then
        ' Takes the message values as received, before any Fahrenheit conversion, so the sum is in
        ' the message's own units whatever the units scheme.
        Me.TrackTemperaturesDisplay1.UpdateSumAirTrack(aMessage.AirTemperature.Value, aMessage.TrackTemperature.Value)
      End If
    End If


    ' Repaints at once instead of waiting for the message loop. This depends on RunsInUIThread
    ' being True.
    Me.Refresh()

  End Sub

  Public Shared Function GetDegFFromDegC(ByVal degC As Double) As Double

    ' For example, 0 °C gives 32 °F and 100 °C gives 212 °F.
    Return degC * 1.8 + 32
  End Function
  Public Shared Function GetMphFromKmh(ByVal kmh As Double?) As Double?

    ' A Nothing input gives Nothing through the lifted division, so the nullable message value can
    ' be passed straight in.
    Return kmh / 1.60934
  End Function
  Public Shared Function GetInHgFromkPascal(ByVal kPascal As Double) As Double

    ' One inHg is about 3.3864 kPa.
    Return kPascal / 3.3864
  End Function

#End Region

#Region " IWorksheetControl Membership "

  ''' <summary>
  ''' Notifies the handler that the worksheet wants to close
  ''' </summary>
  ''' <param name="aWorksheetName"></param>
  Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
  ''' <summary>
  ''' Notifies the handle that the worksheet name has changed
  ''' </summary>
  ''' <param name="worksheetName"></param>
  ''' <remarks></remarks>
  Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
  ''' <summary>
  ''' Notifies the handler that a new worksheet should be added
  ''' </summary>
  ''' <param name="layoutType"></param>
  ''' <remarks></remarks>
  Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

  ''' <summary>
  ''' Get the ribbon bar for the control.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControl.GetRibbonBar

    Return Nothing
  End Function

  ''' <summary>
  ''' Save this to the XML
  ''' </summary>
  ''' <param name="parentXMLElement"></param>
  ''' <remarks></remarks>
  Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.SaveToXML

  End Sub

  ''' <summary>
  ''' Load this from the XML
  ''' </summary>
  ''' <param name="parentXMLElement"></param>
  ''' <remarks></remarks>
  Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.LoadFromXML

  End Sub

  ''' <summary>
  ''' Not implemented.  Return nothing
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl
    Return Nothing
  End Function

  ''' <summary>
  ''' Close this worksheet.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
    Return True
  End Function

  ''' <summary>
  ''' Get the ribbon bars.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars

  End Function

  ''' <summary>
  ''' Set the worksheet name (must override so that we fire appropriate events as well)
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property WorksheetName() As String Implements IWorksheetControl.WorksheetName
    Set(ByVal value As String)

      ' Assigning the current name again raises no event.
      If value <> Me.Name Then

        'Fire the event that the name has changed and we want the worksheet to be renamed.
        Me.Name = value
        ' Name is set before the event, so handlers reading WorksheetName already see the new
        ' value.
        RaiseEvent WorksheetNameChanged(Me, value)
      End If
    End Set
    Get
      Return Me.Name
    End Get
  End Property

  ''' <summary>
  ''' Is the worksheet added to Open Track project?
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject

  ''' <summary>
  ''' Whether this window can be saved in project
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property CanBeSavedInLayout() As Boolean Implements IWorksheetControl.CanBeSavedInLayout
    Get
      Return False
    End Get
  End Property


  Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Icon to use for the worksheet
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControl.WorksheetIcon
    Get
      Return My.Resources.Resources.Weather
    End Get
  End Property

  ''' <summary>
  ''' The Windows.Control to host
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
    Get
      Return Me
    End Get
  End Property

#End Region ' IWorksheetControl Membership

#Region "  IUIUpdateControl Membership "

  ''' <summary>
  ''' Weather does not need to send broadcast messages
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
    ' Callers get Nothing here, not an empty list.
    Return Nothing
  End Function

  ''' <summary>
  ''' The dashboard messages do not get db messages
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
    ' Callers get Nothing here, not an empty list.
    Return Nothing
  End Function

#End Region
End Class
