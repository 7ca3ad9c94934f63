' Models one car in a project: its ID, number, category, make, team, colour, plot appearance,
' drivers, tyre manufacturer and Excel export parameters. Most setters that change a value send a
' CarUIUpdateMessage carrying a full snapshot of the car's options through SubmitUIUpdateMessage.
' Category, make and team each keep an original value next to the current one, plus a flag marking
' user edits. Save writes the item to its own XML file and Load rebuilds it. Load restores only
' the tyre manufacturer's ID, so SetTyreManufacturer must run afterwards, once
' TyreManufacturerList is assigned, to link the object.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Xml
Imports DevComponents.AdvTree
Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Public Class CarProjectItem
    Implements IProjectObject
    Implements INotifyPropertyChanged
    Implements IObjectPlotAppearance

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Set by the second constructor or by LoadXML; it is the fallback for CarReportName and is
    ''' handed to every driver that LoadXML creates.
    ''' </summary>
    Protected myCarID As String
    Protected myCarNumber As String
    Protected myCarColor As Color
    Protected myTeamName As String = ""
    Protected myCarReportName As String = ""
    Protected myCarMake As String = ""

    ''' <summary>
    ''' The original category is the one the car started with or was given from outside; the current
    ''' one is what the user chose, and myIsCustomCategory records that they differ.
    ''' </summary>
    Private myOriginalCategoryID As String
    Private myCurrentCategoryID As String
    Private myIsCustomCategory As Boolean = False

    ''' <summary>
    ''' The original make and team are kept only so Save can write them; the Bindable setters set
    ''' the Custom flags, while the plain setters do not.
    ''' </summary>
    Private myOriginalCarMake As String
    Public Property IsCustomCarMake As Boolean = False
    Private myOriginalTeamName As String
    Public Property IsCustomTeamName As Boolean = False

    ''' <summary>
    ''' Exposed directly by ListOfDrivers, so callers edit this same list; LoadXML clears it before
    ''' refilling.
    ''' </summary>
    Private myListOfDrivers As New List(Of DriverProjectItem)
    Private myTyreManufacturer As TyreManufacturerItem
    Public Event TyreManufacturerChanged(sender As CarProjectItem, newTyreManufacturer As TyreManufacturerItem)
    Public Event CurrentCategoryChanged(sender As CarProjectItem)

    Private myUIUpdateMessageManager As UIUpdateMessageManager
    Private myDBInbox As SelectResultInbox

    ''' <summary>
    ''' Included in every UI update message and passed to each driver built in LoadXML.
    ''' </summary>
    Private myUIControlID As Guid

    Private myCarImage As String = ""
    Public Property CarImage As String
        Get
            Return myCarImage
        End Get
        Set(ByVal value As String)
            ' PropertyChanged is raised only when the path really changes.
            If value <> myCarImage Then
                myCarImage = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CarImage"))
            End If
        End Set
    End Property

    Public Property ListOfExcelExportParameters As New BindingList(Of ExcelExportParameter)

    ''' <summary>
    ''' Kept in step with TyreManufacturer and persisted; after Load it is the only link to the
    ''' manufacturer until SetTyreManufacturer resolves it.
    ''' </summary>
    Private myTyreManufacturerID As Guid = Guid.Empty
    <TypeConverter(GetType(ExpandableObjectConverter))>
    <DisplayName("Drivers")>
    Public ReadOnly Property ListOfDrivers As List(Of DriverProjectItem)
        Get
            Return myListOfDrivers
        End Get
    End Property

    ''' <summary>
    ''' If any driver is activated, returns just those, keeping repeats; otherwise returns every
    ''' driver with repeated IDs dropped. Example: inactive A, inactive B, inactive A gives [A, B];
    ''' an active A plus an inactive B gives [A].
    ''' </summary>
    Public ReadOnly Property ListOfActiveDrivers As List(Of DriverProjectItem)
        Get
            If myListOfDrivers.Any(Function(x) x.IsActivated) Then
                Return myListOfDrivers.Where(Function(x) x.IsActivated).ToList
            Else
                Return RemoveDuplicate(myListOfDrivers)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Keeps the first driver for each ID and preserves list order by checking every candidate
    ''' against the results gathered so far; an empty input gives an empty list.
    ''' </summary>
    Function RemoveDuplicate(ByVal TheList As List(Of DriverProjectItem)) As List(Of DriverProjectItem)
        Dim myFinalList As New List(Of DriverProjectItem)
        Dim DriverAlreadyInList As Boolean = False

        For Each anActiveDriver As DriverProjectItem In TheList
            DriverAlreadyInList = False
            For Each aResultDriver As DriverProjectItem In myFinalList
                If anActiveDriver.ID = aResultDriver.ID Then
                    DriverAlreadyInList = True
                    Exit For
                End If
            Next
            If Not DriverAlreadyInList Then myFinalList.Add(anActiveDriver)
        Next

        Return myFinalList
    End Function

    ''' <summary>
    ''' Uses the same test that picks the branch in ListOfActiveDrivers.
    ''' </summary>
    Public ReadOnly Property HasActiveDrivers As Boolean
        Get
            Return myListOfDrivers.Any(Function(x) x.IsActivated)
        End Get
    End Property

    ''' <summary>
    ''' Must be assigned before SetTyreManufacturer runs, because that method iterates it directly.
    ''' </summary>
    <Browsable(False)>
    Public Property TyreManufacturerList As List(Of TyreManufacturerItem)

    <Browsable(False)>
    Public Property ExcelWorkbookName As String = ""

    <Browsable(False)>
    Public ReadOnly Property OriginalCategoryID As String
        Get
            Return myOriginalCategoryID
        End Get
    End Property

    <Bindable(True)>
    Public Property CurrentCategoryID As String
        Get
            Return myCurrentCategoryID
        End Get
        Set(ByVal value As String)
            ' Raises PropertyChanged for IsCustomCategory, not for CurrentCategoryID. The flag is
            ' set here but never cleared: with original "A", setting "B" makes it True, and
            ' setting "A" again leaves it True.
            If value <> myCurrentCategoryID Then
                myCurrentCategoryID = value

                If myCurrentCategoryID <> myOriginalCategoryID Then
                    myIsCustomCategory = True
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsCustomCategory"))
                End If

                ' CurrentCategoryChanged and the UI message are sent whenever the value changes,
                ' whether or not the category became custom.
                RaiseEvent CurrentCategoryChanged(Me)
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    <DisplayName("Number")>
    Public Property CarNumber As String
        Get
            Return myCarNumber
        End Get
        Set(ByVal value As String)
            ' Unlike most setters, this one has no change check, raises no event and sends no UI
            ' message; Name writes the same field and does raise PropertyChanged.
            myCarNumber = value
        End Set
    End Property

    <DisplayName("Colour")>
    Public Property CarColor As Color
        Get
            Return myCarColor
        End Get
        Set
            If myCarColor <> Value Then
                myCarColor = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineColour"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CarColor"))

                ' The marker colour follows the car colour. If it differed, the MarkerColour
                ' setter sends its own UI message before the one on the next line.
                MarkerColour = Value
                SubmitUIUpdateMessage()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CarColor"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineColour"))

                ' Each driver's Colour is overwritten, so a per-driver colour does not survive a
                ' car colour change.
                For Each aDriver As DriverProjectItem In myListOfDrivers
                    aDriver.Colour = myCarColor
                Next

            End If
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property CarID As String
        Get
            Return myCarID
        End Get
    End Property

    <Editor(GetType(TyreTypeEditor), GetType(UITypeEditor))>
    <DisplayName("Tyre Manufacturer")>
    Public Property TyreManufacturer As TyreManufacturerItem
        Get
            Return myTyreManufacturer
        End Get
        Set(ByVal value As TyreManufacturerItem)
            ' The old manufacturer is unsubscribed before the swap, so the car is subscribed to at
            ' most the one it currently holds.
            If myTyreManufacturer IsNot Nothing Then
                myTyreManufacturer.Unsubscribe(Me)
            End If
            myTyreManufacturer = value
            myTyreManufacturerID = If(myTyreManufacturer Is Nothing, Guid.Empty, myTyreManufacturer.ID)
            If myTyreManufacturer IsNot Nothing Then
                myTyreManufacturer.Subscribe(Me)
                ' TyreManufacturerChanged fires only for a non-Nothing value, but the UI message
                ' below is sent even when clearing or reassigning the same object.
                RaiseEvent TyreManufacturerChanged(Me, myTyreManufacturer)
            End If
            SubmitUIUpdateMessage()
        End Set
    End Property

    <DisplayName("Custom Category")>
    Public Property IsCustomCategory As Boolean
        Get
            Return myIsCustomCategory
        End Get
        Set(value As Boolean)
            ' Only a change from True to False has an effect: it restores the current category to
            ' the original and notifies. Setting True here is ignored; the flag becomes True only
            ' through CurrentCategoryID or loading. The revert sends no UI message and raises no
            ' CurrentCategoryChanged.
            If myIsCustomCategory <> value Then
                If value = False And myIsCustomCategory = True Then
                    myCurrentCategoryID = myOriginalCategoryID
                    myIsCustomCategory = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsCustomCategory"))
                End If
            End If
        End Set
    End Property

    <DisplayName("Team")>
    Public Property TeamNameBindable As String
        Get
            Return myTeamName
        End Get
        Set(ByVal value As String)
            ' Edits through this bound property mark the team as custom; TeamName below changes
            ' the same field without touching the flag.
            If value <> myTeamName Then
                IsCustomTeamName = True
                myTeamName = value
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    <Browsable(False)>
    Public Property TeamName As String
        Get
            Return myTeamName
        End Get
        Set(ByVal value As String)
            If value <> myTeamName Then
                myTeamName = value
                SubmitUIUpdateMessage()
            End If
        End Set

    End Property

    <DisplayName("Make")>
    Public Property CarMakeBindable As String
        Get
            Return myCarMake
        End Get
        Set(ByVal value As String)
            ' Same split as the team: this bound setter marks the make as custom, while CarMake
            ' does not.
            If value <> myCarMake Then
                IsCustomCarMake = True
                myCarMake = value
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    <Browsable(False)>
    Public Property CarMake As String
        Get
            Return myCarMake
        End Get
        Set(ByVal value As String)
            If value <> myCarMake Then
                myCarMake = value
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    <DisplayName("Report Name")>
    Public Property CarReportName As String
        Get
            Return myCarReportName
        End Get
        Set(ByVal value As String)
            ' The second constructor sets this to the car ID, which sends a UI message during
            ' construction whenever the ID is not empty.
            If value <> myCarReportName Then
                myCarReportName = value
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

#Region " IObjectPlotAppearance "

    Public Property LineColour As Color Implements IObjectPlotAppearance.LineColour
        Get
            ' Reads the same field as CarColor. The setter changes that field but, unlike
            ' CarColor, leaves MarkerColour and the drivers' colours alone.
            Return CarColor
        End Get
        Set
            If myCarColor <> Value Then
                myCarColor = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineColour"))
                SubmitUIUpdateMessage()

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CarColor"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineColour"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The defaults here, width 2, marker size 3 and filled-circle markers, apply until a
    ''' constructor or Load changes them; each setter notifies and sends a UI message only on a real
    ''' change.
    ''' </summary>
    Private myLineStyle As eDashStyle = eDashStyle.DashStyleSolid
    Public Property LineStyle As eDashStyle Implements IObjectPlotAppearance.LineStyle
        Get
            Return myLineStyle
        End Get
        Set
            If myLineStyle <> Value Then
                myLineStyle = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineStyle"))
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    Private myLineWidth As Integer = 2
    Public Property LineWidth As Integer Implements IObjectPlotAppearance.LineWidth
        Get
            Return myLineWidth
        End Get
        Set
            If myLineWidth <> Value Then
                myLineWidth = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineWidth"))
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no initializer, so after the first constructor it holds an empty colour until LoadXML
    ''' fills it in from the car colour.
    ''' </summary>
    Private myMarkerColour As Color
    Public Property MarkerColour As Color Implements IObjectPlotAppearance.MarkerColour
        Get
            Return myMarkerColour
        End Get
        Set
            If myMarkerColour <> Value Then
                myMarkerColour = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MarkerColour"))
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    Private myMarkerSize As Integer = 3
    Public Property MarkerSize As Integer Implements IObjectPlotAppearance.MarkerSize
        Get
            Return myMarkerSize
        End Get
        Set
            If myMarkerSize <> Value Then
                myMarkerSize = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MarkerSize"))
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

    Private myMarkerStyle As eMarkerStyle = eMarkerStyle.FilledCircle
    Public Property MarkerStyle As eMarkerStyle Implements IObjectPlotAppearance.MarkerStyle
        Get
            Return myMarkerStyle
        End Get
        Set
            If myMarkerStyle <> Value Then
                myMarkerStyle = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MarkerStyle"))
                SubmitUIUpdateMessage()
            End If
        End Set
    End Property

#End Region

    Public Function GetTyreManufacturerName() As String
        ' Returns an empty string rather than Nothing when no manufacturer is set.
        If myTyreManufacturer Is Nothing Then
            Return ""
        Else
            Return myTyreManufacturer.TyreManufacturerName
        End If
    End Function

    ''' <summary>
    ''' Save always writes True. When a file lacks this element or holds False, its stored
    ''' MarkerSize is replaced by 3 on load.
    ''' </summary>
    Private hasMarkerSizeBeenMigrated As Boolean = False

    ''' <summary>
    ''' Creates an empty item that Load fills in. Category, make and team stay Nothing until then,
    ''' but the manager is set, so setters can post messages.
    ''' </summary>
    Public Sub New(ByVal aUIUpdateMessageManager As UIUpdateMessageManager, ByVal aDBInbox As SelectResultInbox, ByVal aControlID As Guid)
        myCarID = ""
        myCarNumber = ""
        myUIUpdateMessageManager = aUIUpdateMessageManager
        myDBInbox = aDBInbox
        myUIControlID = aControlID
    End Sub

    ''' <summary>
    ''' Original and current values start equal, so every custom flag starts False, and the marker
    ''' colour starts as the car colour.
    ''' </summary>
    Public Sub New(ByVal aCarID As String, ByVal aCarNumber As String, ByVal aCategoryID As String, ByVal aCarMake As String, ByVal aTeamName As String, ByVal aCarColour As Color, ByVal aDBInbox As SelectResultInbox, ByVal aUIUpdateMessageManager As UIUpdateMessageManager, ByVal aControlID As Guid)
        myCarID = aCarID
        myCarNumber = aCarNumber
        myCarColor = aCarColour
        myMarkerColour = aCarColour
        myCurrentCategoryID = aCategoryID
        myOriginalCategoryID = aCategoryID
        myCarMake = aCarMake
        myOriginalCarMake = aCarMake
        myTeamName = aTeamName
        myOriginalTeamName = aTeamName

        myDBInbox = aDBInbox
        ' The manager must be assigned before CarReportName is set on the line below, because that
        ' setter may call SubmitUIUpdateMessage.
        myUIUpdateMessageManager = aUIUpdateMessageManager
        myUIControlID = aControlID
        CarReportName = myCarID
    End Sub

    Public Event AddObjectToProject(ByVal sender As Object, ByVal e As AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    <Browsable(False)>
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
#Region "WPF"
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        Dim xmlSetting As New XmlWriterSettings With {
            .Indent = True,
            .CloseOutput = True
        }

        ' The whole document is built in memory and written in one step at the end; CloseOutput
        ' also closes the file when the writer is disposed.
        Using theXmlReader As XmlWriter = XmlWriter.Create(filePath, xmlSetting)
            Dim aXMLDocument As New XmlDocument

            Dim aMainElement As XmlElement = aXMLDocument.CreateElement("CarProjectItem")

            ' Marks the file as written in the current marker-size format, so LoadXML will keep
            ' the MarkerSize value stored below.
            hasMarkerSizeBeenMigrated = True

            ' Element order matters to LoadXML, which reads in document order. CarID must come
            ' before DriverList, and MarkerSizeBeenMigrated before MarkerSize.
            WriteToXML(aXMLDocument, "CarID", myCarID, aMainElement)
            WriteToXML(aXMLDocument, "CarNumber", myCarNumber, aMainElement)
            WriteToXML(aXMLDocument, "MarkerSizeBeenMigrated", hasMarkerSizeBeenMigrated.ToString, aMainElement)
            ' Colours are stored as signed ARGB integers, and LoadXML reverses this with
            ' Integer.Parse and Color.FromArgb.
            WriteToXML(aXMLDocument, "CarColour", myCarColor.ToArgb, aMainElement)
            WriteToXML(aXMLDocument, "TyreManufacturerID", myTyreManufacturerID.ToString, aMainElement)

            WriteToXML(aXMLDocument, "OriginalCategoryID", myOriginalCategoryID, aMainElement)
            WriteToXML(aXMLDocument, "CurrentCategoryID", myCurrentCategoryID, aMainElement)
            WriteToXML(aXMLDocument, "IsCustomCategory", myIsCustomCategory, aMainElement)

            WriteToXML(aXMLDocument, "CarMake", myCarMake, aMainElement)
            WriteToXML(aXMLDocument, "OriginalCarMake", myOriginalCarMake, aMainElement)
            WriteToXML(aXMLDocument, "IsCustomCarMake", IsCustomCarMake, aMainElement)

            WriteToXML(aXMLDocument, "TeamName", myTeamName, aMainElement)
            WriteToXML(aXMLDocument, "OriginalTeamName", myOriginalTeamName, aMainElement)
            WriteToXML(aXMLDocument, "IsCustomTeamName", IsCustomTeamName, aMainElement)

            WriteToXML(aXMLDocument, "CarReportName", CarReportName, aMainElement)
            WriteToXML(aXMLDocument, "CarImage", CarImage, aMainElement)

            ' LoadXML reads these enum values back with CInt, so their stored text must be
            ' numeric.
            WriteToXML(aXMLDocument, "LineStyle", LineStyle, aMainElement)
            WriteToXML(aXMLDocument, "LineWidth", LineWidth, aMainElement)
            WriteToXML(aXMLDocument, "MarkerColour", MarkerColour.ToArgb, aMainElement)
            WriteToXML(aXMLDocument, "MarkerSize", MarkerSize, aMainElement)
            WriteToXML(aXMLDocument, "MarkerStyle", MarkerStyle, aMainElement)

            Dim aDriverListElement As XmlElement = aXMLDocument.CreateElement("DriverList")
            For Each aDriver As DriverProjectItem In myListOfDrivers
                ' Each driver appends its own element to DriverList, and LoadXML reads back only
                ' children named DriverItem.
                aDriver.Save(aDriverListElement)
            Next
            aMainElement.AppendChild(aDriverListElement)

            WriteToXML(aXMLDocument, "ExcelWorkbookName", ExcelWorkbookName, aMainElement)
            ' write data for excel export parameters
            Dim aParameterListElement As XmlElement = aXMLDocument.CreateElement("ExcelExportParameterList")

            For Each anExcelParameter In ListOfExcelExportParameters
                Dim aChildElement As XmlElement = aXMLDocument.CreateElement("ExcelExportParameter")

                ' Each parameter writes into its own ExcelExportParameter element, which is the
                ' only child name LoadXML accepts.
                anExcelParameter.SaveToXML(aChildElement)

                aParameterListElement.AppendChild(aChildElement)
            Next

            aMainElement.AppendChild(aParameterListElement)

            aXMLDocument.AppendChild(aMainElement)
            aXMLDocument.WriteTo(theXmlReader)

        End Using
    End Sub

    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        Dim aXMLDocument As New XmlDocument
        ' Parse errors and missing files throw from here; the root element must be named
        ' CarProjectItem, or SelectSingleNode gives Nothing to LoadXML.
        aXMLDocument.Load(filePath)
        Dim aParentElem As XmlElement = aXMLDocument.SelectSingleNode("CarProjectItem")

        Return LoadXML(aParentElem)
    End Function

    ''' <summary>
    ''' Walks the root's children in document order and skips unknown names. A field whose element
    ''' is missing keeps its value, except the driver list, which is always cleared. Bad numbers,
    ''' Guids or booleans throw; the function returns True only when it reaches its end.
    ''' </summary>
    Private Function LoadXML(ByVal aParentElem As XmlElement) As Boolean
        myListOfDrivers.Clear()

        For Each anElem As XmlElement In aParentElem.ChildNodes
            With anElem
                Select Case anElem.Name
                    Case "CarID"
                        myCarID = anElem.InnerText
                    Case "CarNumber"
                        myCarNumber = anElem.InnerText
                    Case "MarkerSizeBeenMigrated"
                        hasMarkerSizeBeenMigrated = CBool(anElem.InnerText)
                    Case "CarColour"
                        myCarColor = Color.FromArgb(Integer.Parse(anElem.InnerText))
                    Case "TyreManufacturerID"
                        myTyreManufacturerID = Guid.Parse(anElem.InnerText)

                    Case "OriginalCategoryID"
                        myOriginalCategoryID = anElem.InnerText
                    Case "CurrentCategoryID"
                        myCurrentCategoryID = anElem.InnerText
                    Case "IsCustomCategory"
                        myIsCustomCategory = CBool(anElem.InnerText)

                    Case "CarMake"
                        myCarMake = anElem.InnerText
                    Case "OriginalCarMake"
                        myOriginalCarMake = anElem.InnerText
                    Case "IsCustomCarMake"
                        IsCustomCarMake = CBool(anElem.InnerText)

                    Case "TeamName"
                        myTeamName = anElem.InnerText
                    Case "OriginalTeamName"
                        myOriginalTeamName = anElem.InnerText
                    Case "IsCustomTeamName"
                        IsCustomTeamName = CBool(anElem.InnerText)

                    Case "ExcelWorkbookName"
                        ExcelWorkbookName = anElem.InnerText
                    Case "CarReportName"
                        ' CarReportName and CarImage go through their setters, so loading a report
                        ' name can already send a UI message.
                        CarReportName = anElem.InnerText
                    Case "CarImage"
                        CarImage = anElem.InnerText

                    Case "LineStyle"
                        myLineStyle = CInt(anElem.InnerText)
                    Case "LineWidth"
                        myLineWidth = CInt(anElem.InnerText)
                    Case "MarkerColour"
                        myMarkerColour = Color.FromArgb(Integer.Parse(anElem.InnerText))
                    Case "MarkerSize"
                        ' Depends on MarkerSizeBeenMigrated having been read first. A file written
                        ' by an older format gets size 3, whatever it stored.
                        If hasMarkerSizeBeenMigrated Then
                            myMarkerSize = CInt(anElem.InnerText)
                        Else
                            myMarkerSize = 3
                        End If

                    Case "MarkerStyle"
                        myMarkerStyle = CInt(anElem.InnerText)

                    Case "DriverList"
                        For Each aDriverElem As XmlElement In anElem.ChildNodes
                            If aDriverElem.Name = "DriverItem" Then
                                ' Drivers get the car ID as read so far, which is why CarID is
                                ' written before DriverList.
                                Dim aDriverProjectItem As New DriverProjectItem(myCarID, myUIUpdateMessageManager, myUIControlID)
                                aDriverProjectItem.Load(aDriverElem)

                                ' A colour's Name is "0" when its ARGB value is zero or it is
                                ' empty, so a driver without a stored colour inherits the car
                                ' colour.
                                If aDriverProjectItem.Colour.Name = "0" Then
                                    aDriverProjectItem.Colour = myCarColor
                                End If

                                If aDriverProjectItem.MarkerColour.Name = "0" Then
                                    aDriverProjectItem.MarkerColour = myCarColor
                                End If

                                myListOfDrivers.Add(aDriverProjectItem)
                            End If
                        Next

                    Case "ExcelExportParameterList"      ' read excel export parameter list
                        ' The export list is cleared only when this element is present; otherwise
                        ' earlier entries stay.
                        Me.ListOfExcelExportParameters.Clear()
                        For Each aParameterElem As XmlElement In anElem.ChildNodes
                            If aParameterElem.Name = "ExcelExportParameter" Then
                                Dim anExcelExportParameter As New ExcelExportParameter
                                anExcelExportParameter.LoadFromXML(aParameterElem)

                                Me.ListOfExcelExportParameters.Add(anExcelExportParameter)
                            End If
                        Next

                End Select
            End With
        Next

        ' Files without a report name fall back to the car ID, matching the second constructor.
        If CarReportName = "" Then CarReportName = myCarID

        ' Uses the setter, so filling in a missing marker colour also sends a UI message.
        If MarkerColour.Name = "0" Then
            MarkerColour = myCarColor
        End If

        Return True
    End Function

    ''' <summary>
    ''' Links the first list entry whose ID matches the loaded ID and subscribes to it. It does not
    ''' unsubscribe any previous manufacturer and raises no event or UI message. With no match, the
    ''' current manufacturer is left unchanged.
    ''' </summary>
    Public Sub SetTyreManufacturer()
        For Each aTyreManufacturer In TyreManufacturerList
            If aTyreManufacturer.ID = myTyreManufacturerID Then
                myTyreManufacturer = aTyreManufacturer
                myTyreManufacturer.Subscribe(Me)
                Exit For
            End If
        Next
    End Sub

#End Region

#Region "Implement IProjectObject"


    ''' <summary>
    ''' The project name is the car number, and WorksheetName forwards here too.
    ''' </summary>
    Public Property Name As String Implements IProjectObject.Name
        Get
            Return myCarNumber
        End Get
        Set(ByVal value As String)
            If value <> myCarNumber Then
                myCarNumber = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            End If
        End Set
    End Property


    Public Property UpdatedSinceOpen() As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            ' The getter is fixed at True, so the setter only raises PropertyChanged when given
            ' False, and it stores nothing.
            Return True
        End Get
        Set(ByVal value As Boolean)
            If UpdatedSinceOpen <> value Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UpdatedSinceOpen"))
        End Set
    End Property
    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Always sends an OnlyUpdateCarOptions message with an empty GUID. The tyre name is empty when no
    ''' manufacturer is set.
    ''' </summary>
    Public Sub SubmitUIUpdateMessage()
        ' Both branches build the same message; the only difference is the tyre manufacturer name.
        If myTyreManufacturer Is Nothing Then
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(
        New CarUIUpdateMessage(myCarID, Guid.Empty, myCurrentCategoryID, myCarColor, CarUIUpdateMessage.MessageType.OnlyUpdateCarOptions, myTeamName, myCarMake, "", IsCustomCategory,
                               myUIControlID, CarReportName, LineStyle, LineWidth, MarkerStyle, MarkerSize, MarkerColour))
        Else
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(
        New CarUIUpdateMessage(myCarID, Guid.Empty, myCurrentCategoryID, myCarColor, CarUIUpdateMessage.MessageType.OnlyUpdateCarOptions, myTeamName, myCarMake, myTyreManufacturer.TyreManufacturerName, IsCustomCategory,
                               myUIControlID, CarReportName, LineStyle, LineWidth, MarkerStyle, MarkerSize, MarkerColour))
        End If
    End Sub

    ''' <summary>
    ''' Applies a category that arrives from elsewhere. It ignores messages whose CategoryString
    ''' equals the literal tested or the current ID. A non-custom car adopts the value as its new
    ''' original, so it stays non-custom. Example: original and current "A", message "B", gives both
    ''' "B" with the flag False. A custom car only moves its current ID. No event or UI message is
    ''' raised.
    ''' </summary>
    Public Sub HandleCarUIUpdateMessage(ByVal message As CarUIUpdateMessage)
        If message.CategoryString <> "%^&*&^%" AndAlso message.CategoryString <> myCurrentCategoryID Then
            If Not IsCustomCategory Then
                myOriginalCategoryID = message.CategoryString
            ElseIf message.CategoryString <> myOriginalCategoryID Then
                ' IsCustomCategory is already True on this branch, and that setter ignores True,
                ' so this line changes nothing.
                IsCustomCategory = True
            End If
            myCurrentCategoryID = message.CategoryString
        End If
    End Sub

    ''' <summary>
    ''' Writes the fields directly, so neither the custom flags nor the originals change, and no UI
    ''' message is sent.
    ''' </summary>
    Public Sub SetSuperficialValues(aCarMake As String, aTeamName As String)
        myTeamName = aTeamName
        myCarMake = aCarMake
    End Sub

#End Region

#Region "Graph Selection Helper Function"

    ''' <summary>
    ''' Builds a tree node named by car ID with tag "Car". If includeDriverNamesInText is False, it
    ''' returns at once without driver sub-nodes, even when includeDriverSubNodes is True.
    ''' </summary>
    Public Function GetGraphSelectionNode(includeDriverSubNodes As Boolean, includeDriverNamesInText As Boolean, isCheckedByDefault As Boolean) As Node
        Dim sDriver As String = ""
        Dim aNode As New Node With {
            .Text = CarNumber,
            .Name = CarID,
            .Tag = "Car",
            .CheckBoxVisible = True,
            .Checked = isCheckedByDefault
        }
        If Not includeDriverNamesInText Then Return aNode

        Dim IsAtLeastOneDriverActivated As Boolean = False
        For Each aDriver As DriverProjectItem In myListOfDrivers
            If aDriver.IsActivated Then IsAtLeastOneDriverActivated = True
        Next

        For Each aDriver As DriverProjectItem In myListOfDrivers
            ' Lists activated drivers if there are any, otherwise every driver. Example: car "12"
            ' with active A and inactive B gives "12 - A", while with none active it gives "12 -
            ' A/B".
            If (IsAtLeastOneDriverActivated And aDriver.IsActivated) Or (Not IsAtLeastOneDriverActivated) Then sDriver &= aDriver.ID & "/"
            If includeDriverSubNodes Then
                Dim aDriverNode As New Node With {
                .Text = aDriver.ID,
                .Name = aDriver.ID,
                .Tag = "Driver",
                .CheckBoxVisible = True,
                .Checked = isCheckedByDefault
            }
                aNode.Nodes.Add(aDriverNode)

                If (IsAtLeastOneDriverActivated And aDriver.IsActivated) Or (Not IsAtLeastOneDriverActivated) Then
                    aDriverNode.Visible = True
                Else
                    ' Drivers excluded from the text stay in the tree as hidden, unchecked nodes,
                    ' so their index order matches the driver list.
                    aDriverNode.Visible = False
                    aDriverNode.Checked = False
                End If
            End If
        Next
        ' Only removes the trailing separator; with no drivers the text becomes "12 - ".
        sDriver = sDriver.Trim(Char.Parse("/"))
        aNode.Text &= " - " & sDriver

        Return aNode
    End Function

#End Region


#Region " IProjectObject (worksheet members) "
    ' The item is kept in its own file through Save/Load; it opens no worksheet and is not saved in layouts.
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    <Browsable(False)>
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject

    <Browsable(False)>
    Public Property WorksheetName As String Implements IProjectObject.WorksheetName
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IProjectObject.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property RenameAllowed As Boolean Implements IProjectObject.RenameAllowed
        Get
            Return False
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property WorksheetIcon As Icon Implements IProjectObject.WorksheetIcon
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Both element-based hooks do nothing.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IProjectObject.LoadFromXML
    End Sub

    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IProjectObject.SaveToXML
    End Sub

    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        ' The copy is shallow: it shares the driver list, the export parameters, the tyre
        ' manufacturer, the message manager and the event subscribers with the original.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IProjectObject.GetRibbonBar
        Return Nothing
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        ' The name passed is the car number, through Name.
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public Function CloseWorksheet() As Boolean Implements IProjectObject.CloseWorksheet
        ' Closing always succeeds, since there is no worksheet to close.
        Return True
    End Function
#End Region
End Class
