' Holds one workbook's saved window state, position, size, collapsed flag, splitter position, ID
' and layout text, and compares entries by ID. The loader creates entries without layout text and
' fills it in afterwards through SetLayoutString. The comparer decides which existing entries an
' incoming one replaces when layouts are merged.
Imports System.Windows.Forms
''' <summary>
''' This stores the information associated with a workbook object
''' </summary>
Public Class WorkbookInformation


  Public ReadOnly Property WorkbookName As String
    Get
      Return myWorkbookName
    End Get
  End Property

  Public ReadOnly Property WorkbookFormWindowState As FormWindowState
    Get
      Return myFormWindowState
    End Get
  End Property

  Public ReadOnly Property WorkbookScreenLocation As Point
    Get
      Return myWorkbookScreenLocation
    End Get
  End Property

  Public ReadOnly Property WorkbookSize As Size
    Get
      Return myWorkbookSize
    End Get
  End Property

  Public ReadOnly Property LayoutString As String
    Get
      Return myDotNetBarManagerLayoutString
    End Get
  End Property

  Public ReadOnly Property WorkbookID As Guid
    Get
      Return myWorkbookID
    End Get
  End Property

  ''' <summary>
  ''' Unlike the other values, these two can be changed after construction.
  ''' </summary>
  Property IsExpanded As Boolean
  Property SplitterDistance As Integer

  Private myWorkbookName As String
  Private myFormWindowState As FormWindowState
  Private myWorkbookScreenLocation As Point
  Private myWorkbookSize As Size
  Private myWorkbookID As Guid
  Private myDotNetBarManagerLayoutString As String

  ''' <summary>
  ''' Create the workbook information
  ''' </summary>
  ''' <param name="aWorkbookName"></param>
  ''' <param name="aWorkbookFormWindowState"></param>
  ''' <param name="aWorkbookScreenLocation"></param>
  ''' <param name="aWorkbookSize"></param>
  ''' <param name="aLayoutString"></param>
  Public Sub New(aWorkbookName As String, aWorkbookFormWindowState As FormWindowState, aWorkbookScreenLocation As Point, aWorkbookSize As Size, anIsExpanded As Boolean, aSplitDistance As Integer, aLayoutString As String, aWorkbookID As Guid)
    myWorkbookName = aWorkbookName
    myFormWindowState = aWorkbookFormWindowState
    myWorkbookScreenLocation = aWorkbookScreenLocation
    myWorkbookSize = aWorkbookSize
    myDotNetBarManagerLayoutString = aLayoutString
    Me.IsExpanded = anIsExpanded
    Me.SplitterDistance = aSplitDistance
    myWorkbookID = aWorkbookID

  End Sub

  ''' <summary>
  ''' Same as the constructor above but starts with an empty layout string, for callers that set it
  ''' later with SetLayoutString.
  ''' </summary>
  Public Sub New(aWorkbookName As String, aWorkbookFormWindowState As FormWindowState, aWorkbookScreenLocation As Point, aWorkbookSize As Size, anIsExpanded As Boolean, aSplitDistance As Integer, aWorkbookID As Guid)
    myWorkbookName = aWorkbookName
    myFormWindowState = aWorkbookFormWindowState
    myWorkbookScreenLocation = aWorkbookScreenLocation
    myWorkbookSize = aWorkbookSize
    myDotNetBarManagerLayoutString = ""
    Me.IsExpanded = anIsExpanded
    Me.SplitterDistance = aSplitDistance
    myWorkbookID = aWorkbookID

  End Sub


  ''' <summary>
  ''' The only way to change the layout text after construction; Load calls it after reading each
  ''' .wbd file.
  ''' </summary>
  Public Sub SetLayoutString(aLayoutString As String)
    myDotNetBarManagerLayoutString = aLayoutString
  End Sub

End Class

Public Class WorkbookInformationComparer
  Implements IEqualityComparer(Of WorkbookInformation)


  ''' <summary>
  ''' Only IDs count, so two entries with different names or placement but the same ID are equal.
  ''' Both arguments must be non-Nothing.
  ''' </summary>
  Public Overloads Function Equals(x As WorkbookInformation, y As WorkbookInformation) As Boolean Implements IEqualityComparer(Of WorkbookInformation).Equals
    Return x.WorkbookID = y.WorkbookID

  End Function

  Public Overloads Function GetHashCode(obj As WorkbookInformation) As Integer Implements IEqualityComparer(Of WorkbookInformation).GetHashCode
    ' Hashes only the ID, matching Equals so hash-based lookups group entries the same way.
    Return obj.WorkbookID.GetHashCode()

  End Function
End Class
