Imports BeldeVel.ReportGeneration.MathChannels
Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core.Charting
Imports BeldeVel.ReportGeneration.Charting
Imports Newtonsoft.Json
Imports System.IO
Imports BeldeVel.ReportGeneration.Generators

''' <summary>
''' Holds a template library and a report structure, each loaded from JSON. Loading the structure
''' links every element to its templates by ID, so the library must already be loaded.
''' </summary>
Public Class ReportDefinition

    Private myReportTemplateLibrary As TemplateLibrary
    Private myReportStructure As ReportStructure

    ''' <summary>
    ''' Reads through to the loaded library; accessing it before any library is set fails on the
    ''' Nothing field.
    ''' </summary>
    Public ReadOnly Property ListOfReportChannelTemplates As List(Of ReportChannelTemplate)
        Get
            Return myReportTemplateLibrary.ListOfTemplates
        End Get
    End Property

    Public ReadOnly Property ListOfElements As List(Of BaseReportElement)
        Get
            Return myReportStructure.ReportElements
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets both parts directly. InitializeReferences is not called here, so callers that want
    ''' templates linked must call it themselves.
    ''' </summary>
    Public Sub New(aTemplateLibrary As TemplateLibrary, aReportStructure As ReportStructure)
        myReportTemplateLibrary = aTemplateLibrary
        myReportStructure = aReportStructure

    End Sub

    ''' <summary>
    ''' Plain deserialization without type names, unlike LoadReportStructure.
    ''' </summary>
    Public Sub LoadTemplateLibrary(aPath As String)
        Dim xFullString As String = IO.File.ReadAllText(aPath)

        myReportTemplateLibrary = JsonConvert.DeserializeObject(Of TemplateLibrary)(xFullString)


    End Sub

    Public Sub LoadReportStructure(aPath As String)

        Dim xFullString As String = IO.File.ReadAllText(aPath)

        Dim xSettings As New JsonSerializerSettings

        ' TypeNameHandling.All reads $type on every object, letting the list of BaseReportElement
        ' come back as its concrete element classes. The binder then limits which types those
        ' names may resolve to.
        xSettings.TypeNameHandling = TypeNameHandling.All
        xSettings.SerializationBinder = New ReportTypeBinder()

        myReportStructure = JsonConvert.DeserializeObject(Of ReportStructure)(xFullString, xSettings)
        ' Links templates right after loading. The Boolean result is discarded, so missing
        ' templates go unreported here.
        InitializeReferences()
    End Sub

    ''' <summary>
    ''' Resolves each type name from the JSON through the default binder. It then admits only
    ''' strings, value types, System.Collections.Generic types and types whose namespace starts with
    ''' BeldeVel. or BrivoVik.; anything else throws JsonSerializationException and stops the load.
    ''' </summary>
    Private Class ReportTypeBinder
        Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim xType As Type = MyBase.BindToType(assemblyName, typeName)
            ' Arrays are judged by their element type; strings and value types are plain data.
            Dim xElementType As Type = xType
            While xElementType.IsArray
                xElementType = xElementType.GetElementType()
            End While
            ' Types declared outside any namespace get "" here, so they pass only when they are
            ' value types.
            Dim xNamespace As String = If(xElementType.Namespace, "")
            If xElementType Is GetType(String) OrElse xElementType.IsValueType OrElse xNamespace = "System.Collections.Generic" OrElse xNamespace.StartsWith("BeldeVel.") OrElse xNamespace.StartsWith("BrivoVik.") Then
                Return xType
            End If
            Throw New JsonSerializationException("Type not permitted in report structure: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' For each element, looks up every TemplateInformation's ID and hands the found template to
    ''' the element. Returns False if any ID was missing, though templates that were found are still
    ''' initialized.
    ''' </summary>
    Public Function InitializeReferences() As Boolean
        Dim xAllFound As Boolean = True

        For Each xElement As BaseReportElement In myReportStructure.ReportElements
            For Each xTemplateInfo As TemplateInformation In xElement.TemplateInfo
                Dim xTemplate As ReportChannelTemplate = GetTemplateByID(xTemplateInfo.TemplateID)

                If xTemplate IsNot Nothing Then
                    xElement.HandleTemplateInitialization(xTemplateInfo, xTemplate)
                Else
                    xAllFound = False
                End If
            Next
        Next
        Return xAllFound
    End Function

    Public Sub BuildTimedTemplate(anIncludeSectionDivider As Boolean, aSectionDividerText As String,
                                              aListOfSpecificCars As List(Of String))
        ' Adds a divider only when one is requested and its text is non-empty.
        If anIncludeSectionDivider Then
            If aSectionDividerText <> "" Then
                ListOfElements.Add(New ReportSectionDivider(aSectionDividerText))
            End If

        End If
    End Sub

    Public Sub BuildRaceTemplate(anIncludeSectionDivider As Boolean, aSectionDividerText As String,
                                        aListOfSpecificCars As List(Of String))
        ' Uses the same divider rule as BuildTimedTemplate.
        If anIncludeSectionDivider Then
            If aSectionDividerText <> "" Then
                ListOfElements.Add(New ReportSectionDivider(aSectionDividerText))
            End If

        End If


    End Sub

    Public Sub BuildReportSummaryTemplate()

    End Sub


    ''' <summary>
    ''' Builds options whose colour, style and width are brace-wrapped function expressions over the
    ''' mainCars set, with line style chosen per driver. No marker functions are set.
    ''' </summary>
    Private Function GetSeriesOptionsForMainDrivers(aTemplateID As Guid)
        Return New ReportChartTemplateOptions(aTemplateID) With {
            .FunctionForLineColour = "{CarLineColour(mainCars)}",
            .FunctionForLineStyle = "{DriverLineStyle(mainCars_Driver)}",
            .FunctionForLineWidth = "{CarLineWidth(mainCars)}"
        }

    End Function

    Private Function GetSeriesOptionsForSpecificDrivers(aTemplateID As Guid)
        Return New ReportChartTemplateOptions(aTemplateID) With {
            .FunctionForLineColour = "{CarLineColour(specificCars)}",
            .FunctionForLineStyle = "{DriverLineStyle(specificCars_Driver)}",
            .FunctionForLineWidth = "{CarLineWidth(specificCars)}"
        }
    End Function


    ''' <summary>
    ''' Like the driver variant, but all six line and marker properties are set, each taken from the
    ''' mainCars set.
    ''' </summary>
    Private Function GetSeriesOptionsForMainCars(aTemplateID As Guid)
        Return New ReportChartTemplateOptions(aTemplateID) With {
            .FunctionForLineColour = "{CarLineColour(mainCars)}",
            .FunctionForLineStyle = "{CarLineStyle(mainCars)}",
            .FunctionForLineWidth = "{CarLineWidth(mainCars)}",
            .FunctionForMarkerColour = "{CarMarkerColour(mainCars)}",
            .FunctionForMarkerStyle = "{CarMarkerStyle(mainCars)}",
            .FunctionForMarkerSize = "{CarMarkerSize(mainCars)}"
        }

    End Function

    ''' <summary>
    ''' Sets the same six properties as GetSeriesOptionsForMainCars, driven by specificCars instead.
    ''' </summary>
    Private Function GetSeriesOptionsForSpecificCars(aTemplateID As Guid)
        Return New ReportChartTemplateOptions(aTemplateID) With {
            .FunctionForLineColour = "{CarLineColour(specificCars)}",
            .FunctionForLineStyle = "{CarLineStyle(specificCars)}",
            .FunctionForLineWidth = "{CarLineWidth(specificCars)}",
            .FunctionForMarkerColour = "{CarMarkerColour(specificCars)}",
            .FunctionForMarkerStyle = "{CarMarkerStyle(specificCars)}",
            .FunctionForMarkerSize = "{CarMarkerSize(specificCars)}"
        }
    End Function

    ''' <summary>
    ''' Sets the same six line and marker properties, each keyed on mainSession.
    ''' </summary>
    Private Function GetSeriesOptionsForSessions(aTemplateID As Guid)
        Return New ReportChartTemplateOptions(aTemplateID) With {
            .FunctionForLineColour = "{SessionLineColour(mainSession)}",
            .FunctionForLineStyle = "{SessionLineStyle(mainSession)}",
            .FunctionForLineWidth = "{SessionLineWidth(mainSession)}",
            .FunctionForMarkerColour = "{SessionMarkerColour(mainSession)}",
            .FunctionForMarkerStyle = "{SessionMarkerStyle(mainSession)}",
            .FunctionForMarkerSize = "{SessionMarkerSize(mainSession)}"
        }
    End Function

    ''' <summary>
    ''' Linear search returning the first template whose ID matches, or Nothing.
    ''' InitializeReferences checks for Nothing.
    ''' </summary>
    Private Function GetTemplateByID(aTemplateID As Guid) As ReportChannelTemplate
        For Each xTemplate As ReportChannelTemplate In Me.ListOfReportChannelTemplates
            If xTemplate.ChannelTemplateID = aTemplateID Then
                Return xTemplate
            End If
        Next
        Return Nothing
    End Function

    Public Sub FinalizeDeserialization()
        For Each xElement As BaseReportElement In ListOfElements

        Next

    End Sub


    ''' <summary>
    ''' The element is added to the list before its template is attached. The list holds the same
    ''' object, so the template still appears on the listed element.
    ''' </summary>
    Private Sub PracticeReport_Endurance(aListOfSpecificCars As List(Of String))
        Dim xElement As New ReportChartElement("Lap Time Raising Average Per Car", "Lap Number", "Raising Average Lap Time")
        Me.ListOfElements.Add(xElement)


        xElement.AddNewTemplate(New TemplateInformation With {
                                .TemplateID = Guid.Parse("56cb96df-a0c4-474f-b0c4-74a1e67d706a"),
                                .TemplateOptions = GetSeriesOptionsForMainCars(Guid.Empty)
                            })
    End Sub

End Class
