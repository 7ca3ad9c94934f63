' Describes one chart channel: an X function and any number of Y functions, each a
' ReportFunctionContainer, plus an ID, a name and a series title, serialized to JSON through
' opt-in members. Queries such as required aliases and child parameters walk X first, then each Y,
' appending into one shared list. The SoftwareMode setter pushes the mode into every function
' container, so an X function must exist before the mode is changed. Clone rebuilds each container
' from its ID, name, text and options, which re-parses the function text and keeps the same IDs.
Imports BrivoVik.Core.Definitions


''' <summary>
''' Only members marked JsonProperty are written, and SoftwareMode is not one of them, so a
''' deserialized template starts in standalone mode.
''' </summary>
<Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
Public Class ReportChannelTemplate
    ''' <summary>
    ''' A fresh ID is assigned whenever an instance is created; deserialization then overwrites it
    ''' with the stored value.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty()>
    Public Property ChannelTemplateID As Guid = Guid.NewGuid
    <Newtonsoft.Json.JsonProperty()>
    Public Property ChannelTemplateName As String
    <Newtonsoft.Json.JsonProperty()>
    Public Property SeriesTitleString As String
    <Newtonsoft.Json.JsonProperty()>
    Public Property ChannelFunctionStringX As ReportFunctionContainer
    ''' <summary>
    ''' Starts as an empty list, so Y functions can be appended without setup.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty()>
    Public Property ChannelFunctionStringY As New List(Of ReportFunctionContainer)

    Private mySoftwareMode As Definitions.BrivoVikCoreGlobals.eSoftwareMode = Definitions.BrivoVikCoreGlobals.eSoftwareMode.STANDALONE_SOFTWARE

    Public Property SoftwareMode As Definitions.BrivoVikCoreGlobals.eSoftwareMode
        Get
            Return mySoftwareMode
        End Get
        Set(value As Definitions.BrivoVikCoreGlobals.eSoftwareMode)
            ' An unchanged value skips the push. A new template already holds the standalone
            ' default, so setting standalone does nothing and needs no X function yet.
            If mySoftwareMode <> value Then
                mySoftwareMode = value
                ' Precondition: an X function must already have been added, because
                ' ChannelFunctionStringX starts as Nothing.
                ChannelFunctionStringX.SoftwareMode = mySoftwareMode
                For Each anItem In ChannelFunctionStringY
                    anItem.SoftwareMode = mySoftwareMode
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Leaves the X function unset and the Y list empty.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal aChannelName As String, ByVal aSeriesTitleString As String)
        ChannelTemplateID = Guid.NewGuid
        ChannelTemplateName = aChannelName
        SeriesTitleString = aSeriesTitleString
    End Sub

    ''' <summary>
    ''' Keeps the given ID instead of making a new one; Clone calls it.
    ''' </summary>
    Private Sub New(ByVal anID As Guid, ByVal aChannelName As String, ByVal aSeriesTitleString As String)
        ChannelTemplateID = anID
        ChannelTemplateName = aChannelName
        SeriesTitleString = aSeriesTitleString
    End Sub

    ''' <summary>
    ''' Each container's walk appends to the same list, so X aliases come first, followed by those
    ''' of each Y in list order.
    ''' </summary>
    Public Function GetAllRequiredAliasEntries() As List(Of String)
        Dim aFunctionStringAliases As New List(Of String)

        ChannelFunctionStringX.GetAllRequiredAliasEntries(aFunctionStringAliases)

        For Each aElement In ChannelFunctionStringY
            aElement.GetAllRequiredAliasEntries(aFunctionStringAliases)
        Next

        Return aFunctionStringAliases
    End Function

    ''' <summary>
    ''' Follows the same X-then-Y order, with each container adding the children of the given parent
    ''' to one list.
    ''' </summary>
    Public Function GetChildParams(ByVal aParentParam As String, ByVal aParentLevel As BeldeVel.ReportGeneration.Globals.eItemLevel, ByVal aUIInterface As BrivoVikReportUIInterface) As List(Of String)
        Dim aListOfChildParams As New List(Of String)

        ChannelFunctionStringX.GetChildParams(aParentParam, aParentLevel, aUIInterface, aListOfChildParams)

        For Each anItem In ChannelFunctionStringY
            anItem.GetChildParams(aParentParam, aParentLevel, aUIInterface, aListOfChildParams)
        Next

        Return aListOfChildParams
    End Function

    ''' <summary>
    ''' Generates a random ID, then the three-string overload builds the container with default
    ''' options.
    ''' </summary>
    Public Sub AddNewXFunction(ByVal aFunctionName As String, ByVal aFunctionString As String)
        Dim aFunctionID As String = Globals.GetRandomID()
        AddNewXFunction(aFunctionID, aFunctionName, aFunctionString)
    End Sub

    Public Sub AddNewXFunction(ByVal aFunctionName As String, ByVal aFunctionString As String, ByVal anOptions As ChannelTemplateOptions)
        Dim aFunctionID As String = Globals.GetRandomID()

        ChannelFunctionStringX = New ReportFunctionContainer(aFunctionID, aFunctionString, aFunctionName, anOptions)
    End Sub

    ''' <summary>
    ''' There is only one X function, so every AddNewXFunction overload replaces it.
    ''' </summary>
    Public Sub AddNewXFunction(ByVal aFunctionID As String, ByVal aFunctionName As String, ByVal aFunctionString As String)
        ' The container takes the function text before the name, the reverse of this method's
        ' parameter order.
        ChannelFunctionStringX = New ReportFunctionContainer(aFunctionID, aFunctionString, aFunctionName)
    End Sub

    Public Sub AddNewXFunction(ByVal aFunctionID As String, ByVal aFunctionName As String, ByVal aFunctionString As String, ByVal anOptions As ChannelTemplateOptions)
        ChannelFunctionStringX = New ReportFunctionContainer(aFunctionID, aFunctionString, aFunctionName, anOptions)
    End Sub

    ''' <summary>
    ''' Unlike X, Y functions are only appended, never replaced.
    ''' </summary>
    Public Sub AddNewYFunction(ByVal aFunctionName As String, ByVal aFunctionString As String)
        Dim aFunctionID As String = Globals.GetRandomID()
        AddNewYFunction(aFunctionID, aFunctionName, aFunctionString)
    End Sub

    Public Sub AddNewYFunction(ByVal aFunctionID As String, ByVal aFunctionName As String, ByVal aFunctionString As String)
        ChannelFunctionStringY.Add(New ReportFunctionContainer(aFunctionID, aFunctionString, aFunctionName))
    End Sub

    Public Sub AddNewYFunction(ByVal aFunctionName As String, ByVal aFunctionString As String, ByVal anOptions As ChannelTemplateOptions)
        Dim aFunctionID As String = Globals.GetRandomID()

        ChannelFunctionStringY.Add(New ReportFunctionContainer(aFunctionID, aFunctionString, aFunctionName, anOptions))
    End Sub

    Public Sub AddNewYFunction(ByVal aFunctionID As String, ByVal aFunctionName As String, ByVal aFunctionString As String, ByVal anOptions As ChannelTemplateOptions)
        ChannelFunctionStringY.Add(New ReportFunctionContainer(aFunctionID, aFunctionString, aFunctionName, anOptions))
    End Sub

    ''' <summary>
    ''' Replaces the single Y function at anIndex with the new list, in order. For example, Y = [a,
    ''' b, c] with index 1 and [d, e] gives [a, d, e, c]. An empty list just removes the entry, and
    ''' an out-of-range index makes RemoveAt throw.
    ''' </summary>
    Public Sub ReplaceYFunctions(ByVal anIndex As Integer, ByVal aNewFunctions As List(Of ReportFunctionContainer))
        ChannelFunctionStringY.RemoveAt(anIndex)
        ChannelFunctionStringY.InsertRange(anIndex, aNewFunctions)
    End Sub

    Public Function Clone() As ReportChannelTemplate
        ' The private constructor keeps this template's ID, so the clone and the original share
        ' one ID.
        Dim aClonedTemplate As New ReportChannelTemplate(ChannelTemplateID, ChannelTemplateName, SeriesTitleString)
        ' Each new container re-parses the text. Options are passed by reference, so the clone
        ' shares each ChannelTemplateOptions object with the original.
        aClonedTemplate.AddNewXFunction(ChannelFunctionStringX.FunctionID, ChannelFunctionStringX.FunctionName, ChannelFunctionStringX.FunctionString, ChannelFunctionStringX.Options)
        For Each aFunction In ChannelFunctionStringY
            aClonedTemplate.AddNewYFunction(aFunction.FunctionID, aFunction.FunctionName, aFunction.FunctionString, aFunction.Options)
        Next

        ' Set after the Y functions are added so the setter reaches every new container. The X
        ' container already exists, so the push has a target.
        aClonedTemplate.SoftwareMode = mySoftwareMode

        Return aClonedTemplate
    End Function

End Class
