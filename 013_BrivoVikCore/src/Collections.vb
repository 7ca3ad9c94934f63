' These classes hold race-timing settings and UI support objects. GhostSectorDescription and
' PitThresholdItemDescription each write their values as child elements under a new element
' appended to a caller-supplied parent, and read them back by matching child element names, so
' save and load must keep the same tag names. ProjectedLapSorter orders cars by the better of
' their best and projected laps. PropertyGridCollection shows a property grid one read-only row
' per driver through DriverCollectionPropertyDescriptor. SafetyCarDataItem adds a deployed flag, a
' Le Mans flag and a list of distinct lap times for averaging to a car item.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml
Imports BrivoVik.Core.Definitions.DataContainers


''' <summary>
''' Names a sector bounded by a start and an end time line, with an optional reconstruction sector
''' name, and can copy itself and round-trip its four text values through XML.
''' </summary>
Public Class GhostSectorDescription
    Private _GhostSectorName As String

    <DisplayName("Sector Name")>
    Public Property GhostSectorName() As String
        Get
            Return _GhostSectorName
        End Get
        Set(ByVal value As String)
            _GhostSectorName = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at Double.MaxValue, so any recorded time compares lower. It is hidden from the grid,
    ''' and neither saved, loaded nor cloned.
    ''' </summary>
    Private _MyBestTime As Double = Double.MaxValue

    <Browsable(False)>
    Public Property MyBestTime() As Double
        Get
            Return _MyBestTime
        End Get
        Set(ByVal value As Double)
            _MyBestTime = value
        End Set
    End Property

    Private _StartTimeLine As String

    <DisplayName("Start Time Line")>
    Public Property StartTimeLine() As String
        Get
            Return _StartTimeLine
        End Get
        Set(ByVal value As String)
            _StartTimeLine = value
        End Set
    End Property

    Private myStartTimeLineCrossing As Double = -1

    Private _EndTimeLine As String

    <DisplayName("End Time Line")>
    Public Property EndTimeLine() As String
        Get
            Return _EndTimeLine
        End Get
        Set(ByVal value As String)
            _EndTimeLine = value
        End Set
    End Property

    Private myEndTimeLineCrossing As Double = -1

    ''' <summary>
    ''' Initialised to an empty string because the parameterless constructor does not set it.
    ''' </summary>
    Private _ReconstructionSector As String = ""

    <DisplayName("Recons. Sector")>
    Public Property ReconstructionSector() As String
        Get
            Return _ReconstructionSector
        End Get

        Set(value As String)
            _ReconstructionSector = value
        End Set
    End Property


    Public Sub New(ByVal aName As String, ByVal aStartTimeLine As String, ByVal anEndTimeLine As String, ByVal aReconstructionSector As String)
        GhostSectorName = aName
        StartTimeLine = aStartTimeLine
        EndTimeLine = anEndTimeLine
        ReconstructionSector = aReconstructionSector
    End Sub

    ''' <summary>
    ''' Leaves ReconstructionSector at its empty field default and MyBestTime at Double.MaxValue.
    ''' </summary>
    Public Sub New()
        GhostSectorName = ""
        StartTimeLine = ""
        EndTimeLine = ""
    End Sub

    ''' <summary>
    ''' Creates elements through the parent's OwnerDocument, so the parent must already belong to a
    ''' document. The new GhostSectorDescription element is filled before it is attached to the
    ''' parent.
    ''' </summary>
    Public Sub SaveToXML(ByVal aParentElem As XmlElement)
        Dim myDoc As XmlDocument = aParentElem.OwnerDocument
        Dim myElem As XmlElement
        Dim mySectorGhostThresholdsElement As XmlElement = myDoc.CreateElement("GhostSectorDescription")

        'create the child elements
        myElem = myDoc.CreateElement("GhostSectorName")
        myElem.InnerText = GhostSectorName
        'add it to the root element.
        mySectorGhostThresholdsElement.AppendChild(myElem)

        myElem = myDoc.CreateElement("StartTimeLine")
        myElem.InnerText = StartTimeLine
        'add it to the root element.
        mySectorGhostThresholdsElement.AppendChild(myElem)

        myElem = myDoc.CreateElement("EndTimeLine")
        myElem.InnerText = EndTimeLine
        'add it to the root element.
        mySectorGhostThresholdsElement.AppendChild(myElem)

        myElem = myDoc.CreateElement("ReconstructionSector")
        myElem.InnerText = ReconstructionSector
        'add it to the root element.
        mySectorGhostThresholdsElement.AppendChild(myElem)


        'add root element to parent
        aParentElem.AppendChild(mySectorGhostThresholdsElement)
    End Sub

    ''' <summary>
    ''' Expects the GhostSectorDescription element itself, not the parent given to SaveToXML.
    ''' Unknown child names are skipped, and missing ones leave the current values. If a name
    ''' repeats, the last one wins.
    ''' </summary>
    Public Sub LoadFromXML(ByVal aParentXMLElement As XmlElement)
        Dim i As Integer
        Dim myNodeName As String

        For i = 0 To (aParentXMLElement.ChildNodes.Count - 1) Step 1
            myNodeName = aParentXMLElement.ChildNodes(i).Name

            Select Case myNodeName
                Case "GhostSectorName"
                    GhostSectorName = aParentXMLElement.ChildNodes(i).InnerText
                Case "StartTimeLine"
                    StartTimeLine = aParentXMLElement.ChildNodes(i).InnerText
                Case "EndTimeLine"
                    EndTimeLine = aParentXMLElement.ChildNodes(i).InnerText
                Case "ReconstructionSector"
                    ReconstructionSector = aParentXMLElement.ChildNodes(i).InnerText
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Goes through the four-argument constructor, so the copy's MyBestTime restarts at
    ''' Double.MaxValue.
    ''' </summary>
    Public Function Clone() As GhostSectorDescription
        Return New GhostSectorDescription(GhostSectorName, StartTimeLine, EndTimeLine, ReconstructionSector)
    End Function

End Class

''' <summary>
''' Adds grid display names to the base threshold item. Its properties read and write the base class
''' members, so a value set through either type is the same value.
''' </summary>
Public Class PitThresholdItemDescription
    Inherits ManualPitStopDetectionThresholdItem

    ''' <summary>
    ''' Tag of the element that SaveToXML creates. Callers can match on it when they look for
    ''' elements to pass to LoadFromXML.
    ''' </summary>
    Public Shared ReadOnly Property XMLName As String
        Get
            Return "PitThresholdDescription"
        End Get
    End Property

    Private _CategoryName As String = ""

    <DisplayName("Category Name")>
    Public Property CategoryName() As String
        Get
            Return MyBase.CategoryName
        End Get
        Set(ByVal value As String)
            MyBase.CategoryName = value
        End Set
    End Property

    Private _GreenThresholdTime As Double = Double.MaxValue

    <DisplayName("Green Pit Stop Threshold Time")>
    Public Property GreenThresholdTime() As Double
        Get
            Return MyBase.GreenThresholdTime
        End Get
        Set(ByVal value As Double)
            MyBase.GreenThresholdTime = value
        End Set
    End Property

    Private _YellowThresholdTime As Double = Double.MaxValue

    <DisplayName("Yellow Pit Stop Threshold Time")>
    Public Property YellowThresholdTime() As Double
        Get
            Return MyBase.YellowThresholdTime
        End Get
        Set(ByVal value As Double)
            MyBase.YellowThresholdTime = value
        End Set
    End Property

    Public Sub New(ByVal aName As String, ByVal aGreenThresholdTime As Double, ByVal aYellowThresholdTime As Double)
        CategoryName = aName
        GreenThresholdTime = aGreenThresholdTime
        YellowThresholdTime = aYellowThresholdTime
    End Sub

    ''' <summary>
    ''' Double.MaxValue is the "no threshold" value, and GetPitThresholdTime also returns it when no
    ''' category matches.
    ''' </summary>
    Public Sub New()
        CategoryName = ""
        GreenThresholdTime = Double.MaxValue
        YellowThresholdTime = Double.MaxValue
    End Sub

    Public Sub SaveToXML(ByVal aParentElem As XmlElement)
        Dim myDoc As XmlDocument = aParentElem.OwnerDocument
        Dim myElem As XmlElement
        Dim myThresholdsElement As XmlElement = myDoc.CreateElement(XMLName)

        'create the child elements
        myElem = myDoc.CreateElement("CategoryName")
        myElem.InnerText = CategoryName
        'add it to the root element.
        myThresholdsElement.AppendChild(myElem)

        myElem = myDoc.CreateElement("GreenThresholdTime")
        ' The Double is written as round-trip text in the invariant culture. LoadFromXML
        ' parses it back the same way.
        myElem.InnerText = GreenThresholdTime.ToString("R", CultureInfo.InvariantCulture)
        'add it to the root element.
        myThresholdsElement.AppendChild(myElem)

        myElem = myDoc.CreateElement("YellowThresholdTime")
        myElem.InnerText = YellowThresholdTime.ToString("R", CultureInfo.InvariantCulture)
        'add it to the root element.
        myThresholdsElement.AppendChild(myElem)


        'add root element to parent
        aParentElem.AppendChild(myThresholdsElement)
    End Sub

    ''' <summary>
    ''' Same name-matching pattern as GhostSectorDescription.LoadFromXML. Threshold text goes
    ''' through ParseThresholdTime so that both invariant and locally formatted numbers load.
    ''' </summary>
    Public Sub LoadFromXML(ByVal aParentXMLElement As XmlElement)
        Dim i As Integer
        Dim myNodeName As String

        For i = 0 To (aParentXMLElement.ChildNodes.Count - 1) Step 1
            myNodeName = aParentXMLElement.ChildNodes(i).Name

            Select Case myNodeName
                Case "CategoryName"
                    CategoryName = aParentXMLElement.ChildNodes(i).InnerText
                Case "GreenThresholdTime"
                    GreenThresholdTime = ParseThresholdTime(aParentXMLElement.ChildNodes(i).InnerText)
                Case "YellowThresholdTime"
                    YellowThresholdTime = ParseThresholdTime(aParentXMLElement.ChildNodes(i).InnerText)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Tries the invariant culture first, and on a FormatException retries with the current
    ''' culture. NumberStyles.Float does not allow thousands separators, so "12,5" fails the
    ''' invariant parse, and under a comma-decimal culture it then reads as 12.5. A FormatException
    ''' from the second attempt, for example from empty text, is not caught here.
    ''' </summary>
    Private Shared Function ParseThresholdTime(ByVal aText As String) As Double
        Dim myValue As Double
        Try
            Try
                myValue = Double.Parse(aText, NumberStyles.Float, CultureInfo.InvariantCulture)
            Catch ex As FormatException
                myValue = Double.Parse(aText, NumberStyles.Float, CultureInfo.CurrentCulture)
            End Try
        Catch ex As OverflowException
            Return Double.MaxValue
        End Try
        If Double.IsPositiveInfinity(myValue) Then
            Return Double.MaxValue
        End If
        Return myValue
    End Function

    ''' <summary>
    ''' Scans the list in order and returns the green or yellow time of the first item whose
    ''' CategoryName equals aClassName. It returns Double.MaxValue when the list is empty or nothing
    ''' matches.
    ''' </summary>
    Public Shared Function GetPitThresholdTime(ByVal aList As List(Of ManualPitStopDetectionThresholdItem), ByVal aClassName As String, ByVal isGreen As Boolean) As Double
        For Each myItem In aList
            If myItem.CategoryName = aClassName Then
                If isGreen = True Then
                    Return myItem.GreenThresholdTime
                Else
                    Return myItem.YellowThresholdTime
                End If
            End If
        Next

        Return Double.MaxValue
    End Function


End Class


''' <summary>
''' Sorts cars ascending by a key that is BestLap, or the smaller of BestLap and ProjectedLap when
''' ProjectedLap is non-zero, since zero means no projection. For example, BestLap 92.4 with
''' ProjectedLap 91.8 gives 91.8, while ProjectedLap 0 gives 92.4.
''' </summary>
Public Class ProjectedLapSorter
Implements IComparer(Of CarDataItem)

Public Function Compare(x As BrivoVik.Core.CarDataItem, y As BrivoVik.Core.CarDataItem) As Integer Implements IComparer(Of CarDataItem).Compare

Dim myXVal, myYVal As Double

myXVal = x.BestLap
If x.ProjectedLap <> 0 Then
    myXVal = Math.Min(x.BestLap, x.ProjectedLap)
End If

myYVal = y.BestLap
If y.ProjectedLap <> 0 Then
    myYVal = Math.Min(y.BestLap, y.ProjectedLap)
End If

If myXVal > myYVal Then
    Return 1
ElseIf myXVal < myYVal Then
    Return -1
Else
    ' Equal keys are broken by CarNumber in reverse, so the larger car number sorts first. It
    ' returns 0 only when both the keys and the car numbers are equal.
    If x.CarNumber > y.CarNumber Then
        Return -1
    ElseIf x.CarNumber < y.CarNumber Then
        Return 1
    Else
        Return 0
    End If
End If

End Function
End Class

''' <summary>
''' Exposes one element of a PropertyGridCollection as a read-only grid row. The index is fixed when
''' the descriptor is made, and the collection is read each time a value is asked for.
''' </summary>
Public Class DriverCollectionPropertyDescriptor
Inherits PropertyDescriptor
''' <summary>
''' A reference to the caller's list, so later changes to the list show through at the stored index.
''' </summary>
Private myCollection As PropertyGridCollection
Private index As Integer = -1

Public Sub New(ByVal aList As PropertyGridCollection, ByVal anIndex As Integer)
' The name uses the index as given, before clamping. With anIndex 5 and Count 3, the name is "#5"
' but the stored index is 2. With an empty collection the index becomes -1.
MyBase.New("#" & anIndex.ToString(), Nothing)

myCollection = aList

If anIndex >= myCollection.Count Then
    index = myCollection.Count - 1
Else
    index = anIndex
End If
End Sub

Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
Return True
End Function

Public Overrides ReadOnly Property ComponentType() As Type
Get
    Return myCollection.[GetType]()
End Get
End Property

''' <summary>
''' Ignores the component argument and returns the driver at the stored index.
''' </summary>
Public Overrides Function GetValue(ByVal component As Object) As Object
Return myCollection(index)
End Function

''' <summary>
''' Together with the empty SetValue and ResetValue, this makes the grid show drivers without
''' letting it change them.
''' </summary>
Public Overrides ReadOnly Property IsReadOnly() As Boolean
Get
    Return True
End Get
End Property

Public Overrides ReadOnly Property PropertyType() As Type
Get
    ' A clamped or negative index can fall outside the current list, so the type is only reported
    ' for an index that is in range.
    If (index >= 0) And (index < myCollection.Count) Then
        Return myCollection(index).GetType
    Else
        Return Nothing
    End If
End Get
End Property

Public Overrides Sub ResetValue(ByVal component As Object)
End Sub

Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
End Sub

Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
Return True
End Function

''' <summary>
''' Labels the row with the driver's first and last name, joined by a space, in place of the "#n"
''' name. It returns Nothing when the index is out of range.
''' </summary>
Public Overrides ReadOnly Property DisplayName() As String
Get
    If (index >= 0) And (index < myCollection.Count) Then
        Dim myDriver As DriverDataItem
        myDriver = myCollection(index)
        Return myDriver.FirstName & " " & myDriver.LastName
    Else
        Return Nothing
    End If
End Get
End Property

Public Overrides ReadOnly Property Description() As String
Get
    Return MyBase.Description
End Get
End Property

Public Overrides ReadOnly Property Name() As String
Get
    Return MyBase.Name
End Get
End Property

End Class

''' <summary>
''' A driver list that describes itself to property grids, with one pseudo-property per element.
''' Every interface member except GetProperties and GetPropertyOwner defers to TypeDescriptor with
''' noCustomTypeDesc set to True. That stops TypeDescriptor from calling back into this class and
''' recursing.
''' </summary>
Public Class PropertyGridCollection
Inherits List(Of DriverDataItem)
Implements ICustomTypeDescriptor

Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
Return TypeDescriptor.GetAttributes(Me, True)
End Function

Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
Return TypeDescriptor.GetClassName(Me, True)
End Function

Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
Return TypeDescriptor.GetComponentName(Me, True)
End Function

Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
Return TypeDescriptor.GetConverter(Me, True)
End Function

Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
Return TypeDescriptor.GetDefaultEvent(Me, True)
End Function

Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
Return TypeDescriptor.GetDefaultProperty(Me, True)
End Function

Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
End Function

Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
Return TypeDescriptor.GetEvents(Me, True)
End Function

Public Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
Return TypeDescriptor.GetEvents(Me, attributes, True)
End Function

''' <summary>
''' Builds one descriptor per element in list order, so the indices are always in range at creation.
''' An empty list gives an empty collection.
''' </summary>
Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
Dim myCollection As PropertyDescriptorCollection

myCollection = New PropertyDescriptorCollection(Nothing)

For i As Integer = 0 To Me.Count - 1
    Dim pd As New DriverCollectionPropertyDescriptor(Me, i)
    myCollection.Add(pd)
Next

Return myCollection
End Function

''' <summary>
''' The attribute filter is ignored and the full per-driver set is returned.
''' </summary>
Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
Return GetProperties()
End Function

''' <summary>
''' The collection itself is the owner, which fits the descriptors reading from the collection
''' rather than from the component.
''' </summary>
Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
Return Me
End Function
End Class


''' <summary>
''' A car item that also tracks whether the safety car is deployed and whether the session is Le
''' Mans. It keeps distinct lap times to give an average.
''' </summary>
Public Class SafetyCarDataItem
Inherits CarDataItem

Public Sub New(ByVal carID As String, ByVal carNumber As String, ByVal categoryID As String, ByVal categoryDesc As String, ByVal position As Integer, ByVal aSectorInfoList As System.Collections.Generic.List(Of BrivoVik.Core.SectorTimeInfo), ByVal aSpeedTrapList As System.Collections.Generic.List(Of BrivoVik.Core.SpeedTrapResultsInfo), ByVal aNonTrackSectorList As System.Collections.Generic.List(Of BrivoVik.Core.SectorTimeInfo), ByVal rand As System.Random, ByVal aDatabaseSharedMem As DatabaseSharedMem, ByVal aDbInbox As SelectResultInbox, ByVal aTeamName As String, ByVal aCarMake As String, ByVal aCurrentSessionID As System.Guid, ByVal aUIUpdateMessageManager As UIUpdateMessageManager, ByVal aStatsSettingsContainer As StatisticsSettingsContainer, ByVal aCarColour As System.Drawing.Color, ByVal anIsCustomCategory As Boolean, ByVal aUIControlID As System.Guid, ByVal aTrackMapDefinitionContainer As TrackMapDefinitionContainer, ByVal aLineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle, ByVal aTrackDefinition As BrivoVik.Core.Definitions.DataContainers.TrackDefinition, ByVal aIsLeMans As Boolean)
' The last two base constructor arguments are passed as Nothing.
MyBase.New(carID, carNumber, categoryID, categoryDesc, position, aSectorInfoList, aSpeedTrapList, aNonTrackSectorList, rand, aDatabaseSharedMem, aDbInbox, aTeamName, aCarMake, aCurrentSessionID, aUIUpdateMessageManager, aStatsSettingsContainer, aCarColour, anIsCustomCategory, aUIControlID, aTrackMapDefinitionContainer, aLineStyle, aTrackDefinition, Nothing, Nothing)
myIsLeMans = aIsLeMans
End Sub


Private myIsDeployed As Boolean = False
Private myIsLeMans As Boolean = False

Private myListOfLapTimes As New List(Of Double)

''' <summary>
''' Always clears the rolling-lap sector times and the last sector-strip crossing time, whatever the
''' state. It returns True only when the car was deployed, so a second retire in a row returns
''' False.
''' </summary>
Public Function RetireSafetyCar() As Boolean
Me.BestRollingLapItem.ResetSectorTimes()
myLastTimeOfDayOfSectorStripCrossing = 0
If myIsDeployed = True Then
    myIsDeployed = False
    Return True
End If
Return False
End Function

Public Function IsLeMans() As Boolean
Return (myIsLeMans)
End Function


Public Sub Deploy()
myIsDeployed = True
End Sub

''' <summary>
''' Skips a time already in the list by exact Double equality. Adding 120.5, 120.5 and 121.5 keeps
''' {120.5, 121.5}, so the average is over distinct values.
''' </summary>
Public Sub AddLapTimeToList(ByVal aLapTime As Double)
If (myListOfLapTimes.Contains(aLapTime) = False) Then
    myListOfLapTimes.Add(aLapTime)
End If
End Sub

''' <summary>
''' Returns the mean of the stored times, for example 121.0 for {120.5, 121.5}. With no times it
''' returns Double.MaxValue, the same "no value" result used elsewhere in these classes.
''' </summary>
Public Function GetAverageLapTime() As Double
If (myListOfLapTimes.Count > 0) Then
    Return myListOfLapTimes.Average
End If
Return Double.MaxValue
End Function
End Class
