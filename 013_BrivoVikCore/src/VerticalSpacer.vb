' Report item that reserves a fixed 30-unit vertical gap; ReportPage inserts one before a table
' that follows other content. Its Height_Actual is the amount TryAddItem counts. Its HTML is a
' spacer div that states the same amount in px as data-amount. It has no title, orientation or
' width of its own, so it makes no bookmark and fits a page of either orientation.
Imports HtmlAgilityPack

Public Class VerticalSpacer
    Implements IReportContent

    Private mySpacing As Integer = 30
    Public Sub AppendHtml(aParentNode As HtmlNode) Implements IReportContent.AppendHtml
        Dim lDiv As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
        ' counter is Shared, so ids keep rising across every spacer and page in the process, and
        ' rendering the same spacer again gives it a new id.
        lDiv.SetAttributeValue("id", "spacer_" & counter)
        lDiv.SetAttributeValue("data-amount", mySpacing & "px")
        lDiv.SetAttributeValue("class", "spacer")
        aParentNode.AppendChild(lDiv)
        counter += 1
    End Sub

    Private Shared counter As Integer = 1

    Public ReadOnly Property DimModeHeight As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeHeight
        Get
            Return ReportingConstants.ReportElementDimensionMode.Fixed
        End Get
    End Property

    Public ReadOnly Property DimModeWidth As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeWidth
        Get
            Return ReportingConstants.ReportElementDimensionMode.Fixed
        End Get
    End Property

    ''' <summary>
    ''' Height comes only from mySpacing. The setter ignores its value, so layout code cannot resize
    ''' a spacer.
    ''' </summary>
    Public Property Height_Actual As Double Implements IReportContent.Height_Actual
        Get
            Return mySpacing
        End Get
        Set(value As Double)
            'No Op
        End Set
    End Property

    Public Property PageOrientation As ReportingGlobals.PageOrientation Implements IReportContent.PageOrientation
        Get
            ' None makes TryAddItem skip the orientation match for spacers.
            Return ReportingGlobals.PageOrientation.None
        End Get
        Set(value As ReportingGlobals.PageOrientation)

        End Set
    End Property

    Public Sub PreLayout() Implements IReportContent.PreLayout

    End Sub

    ''' <summary>
    ''' The getter returns the Double default 0, and the setter discards its input.
    ''' </summary>
    Public Property Width_MM As Double Implements IReportContent.Width_MM
        Get

        End Get
        Set(value As Double)

        End Set
    End Property

    Public Property PageBreakBefore As Boolean = False Implements IReportContent.PageBreakBefore

    Public Property PageBreakAfter As Boolean = False Implements IReportContent.PageBreakAfter

    Public Property ElementTitle As String Implements IReportContent.ElementTitle
        Get
            ' Always empty, so GetAllElemBookmarkInfo never bookmarks a spacer, and TableTitle,
            ' which forwards here, is empty too.
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    Public Property TOCEntry As JSONReportTableOfContentsItem Implements IReportContent.TOCEntry
    <Newtonsoft.Json.JsonIgnore()>
    Public Property TableTitle As String Implements IReportContent.TableTitle
        Get
            Return Me.ElementTitle
        End Get
        Set(value As String)
            Me.ElementTitle = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing; the rendered div takes its id from counter instead.
    ''' </summary>
    Public ReadOnly Property id As String Implements IReportContent.id
        Get

        End Get
    End Property
End Class
