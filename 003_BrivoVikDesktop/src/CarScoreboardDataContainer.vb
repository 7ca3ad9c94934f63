' Row data objects for scoreboard grids. CarScoreboardDataContainer holds one lap's values for a
' car, CrossingOrderScoreboardDataContainer holds one lap's list of crossing entries, and
' CrossingOrderItem is a single entry in that list. Most setters compare the new value with the
' stored one and raise NotifyColumnChangedEvent with the property name only on a real change, so a
' listener learns which column moved. Comments is updated through two paths: the property setter
' raises LapCommentsUpdated carrying LapID, while SetComments raises the column notice instead.
' Identity comes from IIdentifiableDataContainer, where lap numbers or car IDs are returned as
' strings.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Scoreboards.SectorList2


''' <summary>
''' One lap of one car. Several interfaces are implemented here so that the same object can serve as
''' a grid row, a sector list source and an IDegradeBest item.
''' </summary>
Public Class CarScoreboardDataContainer
       Implements IIdentifiableDataContainer
       Implements Scoreboards.ISectorListDataContainer
       Implements Scoreboards.IDegradeBest
       Implements Scoreboards.INotifyColumnChanged

#Region "Constructors"


       Public Event NotifyColumnChangedEvent(aName As String) Implements Scoreboards.INotifyColumnChanged.NotifyColumnChangedEvent
       ''' <summary>
       ''' This is public through the interface, so code that holds only an INotifyColumnChanged can
       ''' announce a change by name. The names passed in this class match the property names, as in
       ''' "LapNumber".
       ''' </summary>
       Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements Scoreboards.INotifyColumnChanged.RaiseNotifyColumnChangedEvent
           RaiseEvent NotifyColumnChangedEvent(aName)
       End Sub

       ''' <summary>
       ''' This event is raised only by the Comments setter and carries LapID with the new text.
       ''' SetComments does not raise it.
       ''' </summary>
       Public Event LapCommentsUpdated(sender As Object, e As LapCommentsUpdatedEventArgs)

       ''' <summary>
       ''' LapNumber is set through its property, so any nonzero aLapNumber already raises
       ''' NotifyColumnChangedEvent here. No handler can be attached yet at that point.
       ''' </summary>
       Public Sub New(aLapID As Guid, aLapNumber As Integer)
           Me.LapID = aLapID
           Me.LapNumber = aLapNumber
       End Sub
       <Browsable(False)> Public Property PublicStintID As Guid
       <Browsable(False)> Public Property LapID As Guid
       <Browsable(False)> Public Property IsRealLap As Boolean = True
       <Browsable(False)> Public Property IsLapCompleted As Boolean = False


       Private _lapNumber As Integer = 0
       Public Property LapNumber As Integer
           Get
               Return _lapNumber
           End Get
           Set(value As Integer)
               ' The guard suppresses repeat notices, so setting 5 when the value is already 5
               ' raises nothing.
               If _lapNumber <> value Then
                   _lapNumber = value
                   RaiseNotifyColumnChangedEvent("LapNumber")
               End If
           End Set
       End Property

       Private _stintLapNumber As Integer = 0
       <ComponentModel.Description("hidden")> Public Property StintLapNumber As Integer
           Get
               Return _stintLapNumber
           End Get
           Set(value As Integer)
               If _stintLapNumber <> value Then
                   _stintLapNumber = value
                   RaiseNotifyColumnChangedEvent("StintLapNumber")
               End If
           End Set
       End Property

       ''' <summary>
       ''' The first TimeDataType argument is the name given to the value. InLaptime, OutLaptime and
       ''' PistStopTime below all reuse "Laptime".
       ''' </summary>
       Public Property ElapsedTime As TimeDataType = New TimeDataType("ElapsedTime")
       <ComponentModel.DisplayName("TOD")> <ComponentModel.Description("hidden")> Public Property TimeOfDay As TimeDataType = New TimeDataType("TimeOfDay", New TimeDataTypeInitializationContainer() With {.IsTimeOfDay = True, .IsTruncated = False})
       Public Property Laptime As TimeDataType = New TimeDataType("Laptime", New TimeDataTypeInitializationContainer() With {.IsDeltaAble = True, .IsBestable = True, .IsAllowedSpeed = True})
       <ComponentModel.Description("hidden")> <ComponentModel.DisplayName("In Laptime")> Public Property InLaptime As TimeDataType = New TimeDataType("Laptime", New TimeDataTypeInitializationContainer() With {.IsDeltaAble = True, .IsBestable = True, .IsAllowedSpeed = True})
       <ComponentModel.Description("hidden")> <ComponentModel.DisplayName("Out Laptime")> Public Property OutLaptime As TimeDataType = New TimeDataType("Laptime", New TimeDataTypeInitializationContainer() With {.IsDeltaAble = True, .IsBestable = True, .IsAllowedSpeed = True})

       Private _driverName As String = ""
       Public Property DriverName As String
           Get
               Return _driverName
           End Get
           Set(value As String)
               ' The shared String.Equals compares ordinally and distinguishes Nothing from "", so
               ' changing "" to Nothing still raises "DriverName".
               If Not String.Equals(_driverName, value) Then
                   _driverName = value
                   RaiseNotifyColumnChangedEvent("DriverName")
               End If
           End Set
       End Property

       ''' <summary>
       ''' These are public fields, not properties, so they never raise a column notice and
       ''' property-based data binding does not see them.
       ''' </summary>
       Public TrackStatus As eTrackStatus
       Public CarStatus As eCarStatus = eCarStatus.Unknown
       <ComponentModel.Description("hidden")> <ComponentModel.DisplayName("Lap Type")> Public Property LapType As String = "On Track"
       <ComponentModel.Description("hidden")> <ComponentModel.DisplayName("Track ST")> Public Property FlagType As String
       <ComponentModel.Description("hidden")> Public Property Position As Integer
       <ComponentModel.Description("hidden")> Public Property PositionInClass As Integer
       Public Property SectorList As SectorList2 = New SectorList2("SectorList")
       Private myComments As String = ""
       <ComponentModel.Description("hidden")> <ComponentModel.DisplayName("Pit Stop Time")> Public Property PistStopTime As TimeDataType = New TimeDataType("Laptime", New TimeDataTypeInitializationContainer() With {.IsDeltaAble = False, .IsBestable = False, .IsAllowedSpeed = False})
       <ColumnType(eColumnType.InputCommentBox)> <Browsable(True)> <ComponentModel.Description("hidden")> Public Property Comments As String
           Get
               Return myComments
           End Get
           Set(value As String)
               ' Once myComments holds the literal "%^&*&^%", this setter ignores every later
               ' write. It checks only the stored value, so it can store that literal itself. VB
               ' string comparison treats Nothing as "", so assigning Nothing over "" does
               ' nothing.
               If myComments <> value AndAlso myComments <> "%^&*&^%" Then
                   myComments = value
                   RaiseEvent LapCommentsUpdated(Me, New LapCommentsUpdatedEventArgs(LapID, myComments))
               End If

           End Set
       End Property

       ''' <summary>
       ''' SetComments writes the text without raising LapCommentsUpdated and raises "Comments" even
       ''' when the text is unchanged. It refuses only the literal value. Unlike the setter, it can
       ''' replace a stored literal.
       ''' </summary>
       Public Sub SetComments(aComments As String)
           If aComments <> "%^&*&^%" Then
               myComments = aComments
               RaiseNotifyColumnChangedEvent("Comments")
           End If
       End Sub

       Private myStintTyreSet As String
       <Browsable(True)> <ComponentModel.Description("hidden")> Public Property StintTyreSet As String
           Get
               Return myStintTyreSet
           End Get
           Set(value As String)
               ' myStintTyreSet starts as Nothing. Because VB compares Nothing as "", assigning ""
               ' first raises no notice.
               If myStintTyreSet <> value Then
                   myStintTyreSet = value
                   RaiseNotifyColumnChangedEvent("StintTyreSet")
               End If
           End Set
       End Property

       Private myPowerMode As Integer
       <Browsable(True)> <ComponentModel.Description("hidden")> Public Property PowerMode As Integer
           Get
               Return myPowerMode
           End Get
           Set(value As Integer)
               If myPowerMode <> value Then
                   myPowerMode = value
                   RaiseNotifyColumnChangedEvent("PowerMode")
               End If

           End Set
       End Property
       Private myIsJokerLap As Boolean
       <Browsable(True)> <ComponentModel.Description("hidden")> Public Property JokerLap As Boolean
           Get
               Return myIsJokerLap
           End Get
           Set(value As Boolean)
               If myIsJokerLap <> value Then
                   myIsJokerLap = value
                   RaiseNotifyColumnChangedEvent("JokerLap")
               End If

           End Set
       End Property
       Private myIsTrackLimits As Boolean
       <Browsable(True)> <ComponentModel.Description("hidden")> Public Property TrackLimits As Boolean
           Get
               Return myIsTrackLimits
           End Get
           Set(value As Boolean)
               If myIsTrackLimits <> value Then
                   myIsTrackLimits = value
                   RaiseNotifyColumnChangedEvent("TrackLimits")
               End If

           End Set
       End Property

       ''' <summary>
       ''' MinimumLapGap is bestable, but it is neither delta-able nor allowed to show as a speed.
       ''' </summary>
       <ComponentModel.Description("hidden")> <ComponentModel.DisplayName("Minimum Gap")> Public Property MinimumLapGap As TimeDataType = New TimeDataType("MinimumLapGap", New TimeDataTypeInitializationContainer() With {.IsDeltaAble = False, .IsBestable = True, .IsAllowedSpeed = False})

       'F1
       <ComponentModel.Description("hidden")> <ComponentModel.DisplayName("Energy Rem")> Public Property EnergyRemaining As TimeDataType = New TimeDataType("EnergyRemaining", New TimeDataTypeInitializationContainer() With {.IsInteger = False, .IsAllowedMinutes = False, .DoubleFormatString = "0.0", .IsDeltaAble = True, .RefDisplayMode = RefDisplayMode.None}) With {.InvertHeatMap = True}
       ''' <summary>
       ''' EnergyRemaining and EnergyConsumed share the same settings: non-integer values formatted
       ''' "0.0", no minutes display, delta-able, no reference display and an inverted heat map.
       ''' </summary>
       <ComponentModel.Description("hidden")> <ComponentModel.DisplayName("Energy % Cons")> Public Property EnergyConsumed As TimeDataType = New TimeDataType("EnergyConsumed", New TimeDataTypeInitializationContainer() With {.IsInteger = False, .IsAllowedMinutes = False, .DoubleFormatString = "0.0", .IsDeltaAble = True, .RefDisplayMode = RefDisplayMode.None}) With {.InvertHeatMap = True}

#End Region

#Region "Other Functions"
       ''' <summary>
       ''' The four tyre types are joined in front-left, front-right, rear-left, rear-right order,
       ''' so S, S, M, M gives "S/S/M/M". The backing field is written directly, so no
       ''' "StintTyreSet" notice is raised. A later StintTyreSet assignment of the same text also
       ''' raises nothing.
       ''' </summary>
       Public Sub SetStintTyreSet(aStintTyreSet As DataContainers.StintTyreSet)
           myStintTyreSet = aStintTyreSet.FLTyre.TyreType & "/" & aStintTyreSet.FRTyre.TyreType & "/" & aStintTyreSet.RLTyre.TyreType & "/" & aStintTyreSet.RRTyre.TyreType
       End Sub

       ''' <summary>
       ''' This delegates to SectorList, removing only the entries of the given sector category.
       ''' </summary>
       Public Sub ClearSectorList(aCategoryToRemove As Enums.eSectorTypes)
           SectorList.ClearList(aCategoryToRemove)
       End Sub

       Public Function GetSectorList() As SectorList2 Implements Scoreboards.ISectorListDataContainer.GetSectorList
           Return SectorList
       End Function
#End Region

#Region "Interface Implementations"
       ''' <summary>
       ''' One property serves both interfaces. The integer lap number is returned as text, so lap 7
       ''' gives "7", and SecondarySortID below gives the same value.
       ''' </summary>
       Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID, IDegradeBest.ItemID
           Get
               Return LapNumber
           End Get
       End Property

       Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
           Get
               Return LapNumber
           End Get
       End Property

       ''' <summary>
       ''' CarID and CategoryID always return the fixed literal "%^&amp;*&amp;^%", the same text
       ''' that Comments and SetComments check for.
       ''' </summary>
       Public ReadOnly Property CarID As String Implements IDegradeBest.CarID
           Get
               Return "%^&*&^%"
           End Get
       End Property

       Public ReadOnly Property CategoryID As String Implements IDegradeBest.CategoryID
           Get
               Return "%^&*&^%"
           End Get
       End Property

       Private myDriverID As String = ""
       ''' <summary>
       ''' DriverID has no equality guard and raises no column notice when it changes.
       ''' </summary>
       Public Property DriverID As String Implements IDegradeBest.DriverID
           Get
               Return myDriverID
           End Get
           Set(value As String)
               myDriverID = value
           End Set
       End Property

       ''' <summary>
       ''' StintID mirrors PublicStintID, which nothing in this class assigns.
       ''' </summary>
       Public ReadOnly Property StintID As Guid Implements IDegradeBest.StintID
           Get
               Return PublicStintID
           End Get
       End Property


#End Region
   End Class

   ''' <summary>
   ''' One lap's crossing order, holding its entries in ListOfCrossingOrders. Nothing in this class
   ''' raises NotifyColumnChangedEvent except an explicit call to RaiseNotifyColumnChangedEvent.
   ''' </summary>
   Public Class CrossingOrderScoreboardDataContainer
       Implements IIdentifiableDataContainer
       Implements INotifyColumnChanged
       Public Event NotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent
       Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements Scoreboards.INotifyColumnChanged.RaiseNotifyColumnChangedEvent
           RaiseEvent NotifyColumnChangedEvent(aName)
       End Sub

       Public Sub New(aLapNumber As Integer)
           myLapNumber = aLapNumber
       End Sub

       ''' <summary>
       ''' The lap number is stored as text. The Integer from the constructor becomes, for example,
       ''' "12", and LapNumber converts it back to 12 on each read. ItemID and SecondarySortID
       ''' return the stored text directly.
       ''' </summary>
       Private myLapNumber As String
       Public ReadOnly Property LapNumber As Integer
           Get
               Return myLapNumber
           End Get
       End Property


       ''' <summary>
       ''' Each instance starts with its own empty list, created by the As New initializer.
       ''' </summary>
       Public Property ListOfCrossingOrders As New AdvBindingList(Of CrossingOrderItem)

       Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
           Get
               Return myLapNumber
           End Get
       End Property

       Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
           Get
               Return myLapNumber
           End Get
       End Property

       ''' <summary>
       ''' LapTrackStatus defaults to eTrackStatus.None and is hidden from property browsing by
       ''' BrowsableAttribute.
       ''' </summary>
       <ComponentModel.Browsable(False)> Public Property LapTrackStatus As eTrackStatus = eTrackStatus.None
   End Class

   ''' <summary>
   ''' One car's entry in a lap's crossing order. It is identified by CarID and given a secondary
   ''' sort value by CrossOrder. PIC starts at -1 until it is set.
   ''' </summary>
   Public Class CrossingOrderItem
       Implements IIdentifiableDataContainer

       Public Property CarID As String = ""
       Public Property CrossOrder As String = ""
       Public Property PIC As Integer = -1

       Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
           Get
               Return CarID
           End Get
       End Property

       Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
           Get
               Return CrossOrder
           End Get
       End Property

       ''' <summary>
       ''' ToString returns CarID, so any control that displays the item as text shows the car ID.
       ''' </summary>
       Public Overrides Function ToString() As String
           Return CarID
       End Function
   End Class
