' Gathers the pieces of one report into typed lists and keeps page-level settings beside them.
' Items arrive through the typed Add methods or through AddItem, which sorts an untyped object
' into a list by its runtime type. JSONReportProperties holds the page count, layout numbers,
' images, comments and tracking details. ReportTrackingInfo and ReportTrackingData record the
' report's source and how many graphs, tables and scoreboards it has. Clone on both classes builds
' new lists that hold the same item objects rather than copies.
Imports BeldeVel.Core
Imports BeldeVel.Core.ReportingEnums


Public Class JSONReportData

  Public Property report As JSONReportProperties
  Public Property tables As List(Of JSONTableItem) = New List(Of JSONTableItem)
  Public Property bestSectorScoreboards As List(Of JSONBestSectorScoreboard) = New List(Of JSONBestSectorScoreboard)
  ''' <summary>
  ''' Line charts and parallel coordinates charts share this list, so both AddChart overloads and
  ''' AddItem put them here.
  ''' </summary>
  Public Property lineCharts As List(Of JSONBaseD3Item) = New List(Of JSONBaseD3Item)
  Public Property strategyOverviews As List(Of JSONBaseD3Item) = New List(Of JSONBaseD3Item)
  Public Property trackMaps As List(Of JSONBaseD3Item) = New List(Of JSONBaseD3Item)

  Dim rand As Random = New Random()

  ''' <summary>
  ''' Without a page count, the report starts with one page.
  ''' </summary>
  Public Sub New()
    report = New JSONReportProperties(1)
  End Sub

  Public Sub New(aNumberOfPages As Integer)
    report = New JSONReportProperties(aNumberOfPages)
  End Sub

  Public Sub AddChart(aChart As JSONLineChartItem)
    lineCharts.Add(aChart)
  End Sub
  Public Sub AddChart(aChart As JSONParallelCoordinatesChartItem)
    lineCharts.Add(aChart)
  End Sub

  Public Sub AddStrategyOverview(aChart As JSONStrategyOverview)
    strategyOverviews.Add(aChart)
  End Sub

  Public Sub AddTrackMap(aChart As JSONTrackMap)
    trackMaps.Add(aChart)
  End Sub

  Public Sub AddTable(aTable As JSONTableItem)
    tables.Add(aTable)
  End Sub

  Public Sub AddBestSectorScoreboard(aBSS As JSONBestSectorScoreboard)
    bestSectorScoreboards.Add(aBSS)
  End Sub

  ''' <summary>
  ''' The clone gets new lists whose entries are the same objects, so editing a table through the
  ''' clone also changes it in the original. Clearing the clone's lists leaves the original's lists
  ''' intact.
  ''' </summary>
  Public Function Clone() As JSONReportData
    Dim myReturnValue As JSONReportData = New JSONReportData With {
    .report = report.Clone
    }
    myReturnValue.tables.AddRange(tables)
    myReturnValue.bestSectorScoreboards.AddRange(bestSectorScoreboards)
    myReturnValue.lineCharts.AddRange(lineCharts)
    myReturnValue.strategyOverviews.AddRange(strategyOverviews)
    myReturnValue.trackMaps.AddRange(trackMaps)
    Return myReturnValue
  End Function

  ''' <summary>
  ''' Empties only the item lists and keeps report, so the page count, images and comments survive.
  ''' </summary>
  Public Sub ClearAllItems()
    tables.Clear()
    bestSectorScoreboards.Clear()
    lineCharts.Clear()
    strategyOverviews.Clear()
    trackMaps.Clear()
  End Sub

  ''' <summary>
  ''' Tests the runtime type in a fixed order and adds the object to the first list that matches;
  ''' IsAssignableFrom lets derived types match too. An object of none of these types is dropped
  ''' without notice, and Nothing fails at GetType with a NullReferenceException.
  ''' </summary>
  Public Sub AddItem(anObject As Object)
    Dim myTarget As Object = anObject

    If GetType(JSONLineChartItem) _
    .IsAssignableFrom(myTarget.GetType) Then
      lineCharts.Add(anObject)
    ElseIf GetType(JSONParallelCoordinatesChartItem) _
    .IsAssignableFrom(myTarget.GetType) Then
      lineCharts.Add(anObject)
    ElseIf GetType(JSONStrategyOverview) _
    .IsAssignableFrom(myTarget.GetType) Then
      strategyOverviews.Add(anObject)
    ElseIf GetType(JSONTableItem) _
      .IsAssignableFrom(myTarget.GetType) Then
      tables.Add(anObject)
    ElseIf GetType(JSONBestSectorScoreboard) _
        .IsAssignableFrom(myTarget.GetType) Then
      bestSectorScoreboards.Add(anObject)
    ElseIf GetType(JSONTrackMap) _
        .IsAssignableFrom(myTarget.GetType) Then
      trackMaps.Add(anObject)
    End If
  End Sub

End Class

''' <summary>
''' Holds page-level settings; only pages must be given, and every other property has a default.
''' </summary>
Public Class JSONReportProperties
  Public Property pages As Integer
  Public Property startPageNumber As Integer = 1
  Public Property tableOfContents As List(Of JSONReportTableOfContentsItem) = New List(Of JSONReportTableOfContentsItem)
  Public Property height As Integer = 1086
  Public Property aspectRatio As Double = 0.7727272727272727
  Public Property scales As Double() = {0.5, 0.6, 0.7, 0.8, 0.9, 1.0, 1.1, 1.2, 1.3, 1.4, 1.5}
  Public Property embeddedImages As List(Of EmbeddedImage) = New List(Of EmbeddedImage)
  Public Property tracking As ReportTrackingInfo
  Public Property comments As String = ""
  Public Property commentsImages As List(Of SizedEmbeddedImage) = New List(Of SizedEmbeddedImage)

  Public Sub New(aNumberOfPages As Integer)
    pages = aNumberOfPages
  End Sub

  ''' <summary>
  ''' Copies the scalar settings and the tracking reference; embeddedImages and commentsImages are
  ''' new lists holding the same image objects.
  ''' </summary>
  Public Function Clone() As JSONReportProperties

    Dim myReturnValue As JSONReportProperties = New JSONReportProperties(pages) With {
        .height = height,
        .aspectRatio = aspectRatio,
        .tracking = tracking,
        .comments = comments,
        .startPageNumber = startPageNumber}
    myReturnValue.embeddedImages.AddRange(embeddedImages)
    myReturnValue.commentsImages.AddRange(commentsImages)

    Return myReturnValue
  End Function

End Class

Public Class EmbeddedImage
  Public Property name As String
  Public Property imageData As String

  Public Sub New()

  End Sub

  Public Sub New(aName As String, aData As String)
    name = aName
    imageData = aData
  End Sub
End Class

''' <summary>
''' Adds a drawn width and height to an image, as used in commentsImages.
''' </summary>
Public Class SizedEmbeddedImage
  Inherits EmbeddedImage

  Public Property width As Double
  Public Property height As Double

  Public Sub New()

  End Sub
  Public Sub New(aName As String, aData As String, aWidth As Double, aHeight As Double)
    MyBase.New(aName, aData)
    width = aWidth
    height = aHeight

  End Sub

End Class

''' <summary>
''' Entries nest through children, so the contents can form a tree of any depth.
''' </summary>
Public Class JSONReportTableOfContentsItem
  Public Property title As String
  Public Property target As String
  Public Property children As List(Of JSONReportTableOfContentsItem) = New List(Of JSONReportTableOfContentsItem)
End Class

Public Class ReportTrackingInfo
  Public Property ID As String
  Public Property CreationID As String = ""
  Public Property Title As String
  Public Property Data As ReportTrackingData

  ''' <summary>
  ''' The creation ID is the third argument, after the title, which is not the order the properties
  ''' are declared in.
  ''' </summary>
  Public Sub New(anID As String, aTitle As String, aCreationID As String, aTrackingData As ReportTrackingData)
    ID = anID
    Title = aTitle
    Data = aTrackingData
    CreationID = aCreationID
  End Sub
End Class

Public Class ReportTrackingData

  Public Property NumOfGraphs As Integer
  Public Property NumOfTables As Integer
  Public Property NumOfBestSectorScoreboards As Integer
  Public Enum eReportSource
    QuickReport
    ReportProfile
    AutoReport
    Website
    File
  End Enum
  Private myReportSource As eReportSource
  ''' <summary>
  ''' Returns the enum member's name, so AutoReport reads as the text "AutoReport"; the private
  ''' value is set only by the constructor.
  ''' </summary>
  Public ReadOnly Property ReportSource As String
    Get
      Return myReportSource.ToString
    End Get
  End Property
  Public Property HasTitlePage As Boolean

  Public Sub New(aNumGraphs As Integer, aNumTables As Integer, aNumBSS As Integer, aReportSource As eReportSource, anHasTitlePage As Boolean)
    NumOfGraphs = aNumGraphs
    NumOfTables = aNumTables
    NumOfBestSectorScoreboards = aNumBSS
    myReportSource = aReportSource
    HasTitlePage = anHasTitlePage
  End Sub


End Class
