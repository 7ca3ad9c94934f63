' Turns telemetry lists pushed by the RIS SDK from two data sets into GPS point timing messages
' and forwards them through SendMessages. CreateAndSynchronizeDataSets finds the data sets by
' code, synchronizes each one and then attaches HandleCustomObjectModified; StopSdk detaches that
' handler before the base shutdown. Samples in a list that share a timestamp are batched into one
' bulk message, and a lone sample becomes a single point message. Two flags, read from the options
' when the object is built, are passed with every message to control saving.
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports IndyCarTelemetrySchema
Imports IndyCarTelemetrySchema.Types
Imports VALRAVIA.RIS.Sdk
Imports VALRAVIA.RIS.Sdk.Types

Public Class TelemetryRisSdkWrapper
    Inherits BaseRisSdkWrapper

    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    Private _baseTelemetryClientDataSet As ClientDataSet
    Private _locationTelemetryClientDataSet As ClientDataSet
    ''' <summary>
    ''' Both flags start True and are cleared only when the matching option is present and equals
    ''' "false" in any letter case.
    ''' </summary>
    Private _saveTelemRawMessages As Boolean = True
    Private _saveTelemData As Boolean = True

    ''' <summary>
    ''' This overload gives no host or credentials and relies on the base class's parameterless
    ''' constructor.
    ''' </summary>
    Public Sub New(anOptions As CommunicationInterfaceOptions)
        ProcessOptions(anOptions)
    End Sub

    Public Sub New(host As String, username As String, password As String, anOptions As CommunicationInterfaceOptions)
        MyBase.New(host, username, password, "Telem SDK")
        ProcessOptions(anOptions)
    End Sub

    ''' <summary>
    ''' When the options are Nothing, a key is missing, or a value is anything other than "false",
    ''' the matching default of True is kept.
    ''' </summary>
    Private Sub ProcessOptions(anOptions As CommunicationInterfaceOptions)
        If anOptions IsNot Nothing Then
            If anOptions.AdditionalConnectionInformation.ContainsKey("Save Telem Raw Messages") AndAlso
               anOptions.AdditionalConnectionInformation("Save Telem Raw Messages").ToLower = "false" Then
                _saveTelemRawMessages = False
            End If
            If anOptions.AdditionalConnectionInformation.ContainsKey("Save Telem Data") AndAlso
               anOptions.AdditionalConnectionInformation("Save Telem Data").ToLower = "false" Then
                _saveTelemData = False
            End If
        End If
    End Sub

    Private Sub HandleCustomObjectCreated(ByVal identifier As String, ByVal type As Type, ByVal customObject As Object)
    End Sub

    ''' <summary>
    ''' Picks the conversion by the object's runtime type and ignores any other type. Exceptions are
    ''' logged rather than rethrown, so a bad update does not escape into the SDK event that raised
    ''' it.
    ''' </summary>
    Private Sub HandleCustomObjectModified(ByVal identifier As String, ByVal type As Type, ByVal customObject As Object)
        Try
            If TypeOf (customObject) Is BaseTelemetryList Then
                Dim messages As New List(Of BaseTimingMessage)
                messages.AddRange(ProcessBaseTelemetryList(CType(customObject, BaseTelemetryList)))

                ' The container keeps the original list object along with local DateTime.Now,
                ' while the converted messages carry UTC times taken from the samples.
                SendMessages("V2-Telemetry", New RISMessageContainer(messages, customObject, DateTime.Now), _saveTelemRawMessages)
            ElseIf TypeOf (customObject) Is LocationTelemetryList Then
                Dim messages As New List(Of BaseTimingMessage)
                messages.AddRange(ProcessLocationTelemetryList(CType(customObject, LocationTelemetryList)))

                SendMessages("V2-Location", New RISMessageContainer(messages, customObject, DateTime.Now), _saveTelemRawMessages)
            End If
        Catch ex As Exception
            logger.Error(ex, "{B95ECBF0-6659-492D-AE73-7B77883EE321}", String.Format("Error processing message of type {0}", type))
        End Try
    End Sub

    Public Function ProcessLocationTelemetryList(ByVal results As LocationTelemetryList) As BaseTimingMessage()
        Dim telemMessages As New List(Of BaseTimingMessage)

        ' GroupBy keeps groups in order of first appearance. For example, three cars sharing one
        ' TimeOfDay give one BulkCarGpsPointMessage with three points, while a car alone at its
        ' time gives one CarGpsPointMessage.
        Dim groupedResults = results.LocationTelemetry.GroupBy(Function(x) x.TimeOfDay)
        For Each group In groupedResults
            If group.Count = 1 Then
                telemMessages.Add(ProcessLocationTelemetry(group.First))
            Else
                Dim bulkTime = group.Key.UtcDateTime
                Dim bulkPoints As New List(Of CarGpsPoint)
                For Each item In group
                    Dim otherData = BuildOtherLocationData(item)
                    ' Speed is converted from mph to m/s, so 220 mph becomes 220 * 0.44704 = 98.35
                    ' m/s. The two boolean flags here are True, False, the reverse of the False,
                    ' True used by the single-point path.
                    bulkPoints.Add(New CarGpsPoint(item.Number, item.GPS.Latitude, item.GPS.Longitude, item.GPS.Speed * 0.44704, _saveTelemData, True, False, "rgps", eGpsPointValidity.Valid, otherData))
                Next
                telemMessages.Add(New BulkCarGpsPointMessage(bulkTime, bulkPoints))
            End If
        Next

        Return telemMessages.ToArray()
    End Function

    Public Function ProcessBaseTelemetryList(ByVal results As BaseTelemetryList) As BaseTimingMessage()
        Dim telemMessages As New List(Of BaseTimingMessage)

        Dim groupedResults = results.BaseTelemetry.GroupBy(Function(x) x.TimeOfDay)
        For Each group In groupedResults
            If group.Count = 1 Then
                telemMessages.Add(ProcessBaseTelemetry(group.First))
            Else
                ' The shared group key becomes the single timestamp of the bulk message, converted
                ' to UTC.
                Dim bulkTime = group.Key.UtcDateTime
                Dim bulkPoints As New List(Of CarGpsPoint)
                For Each item In group
                    Dim otherData = BuildOtherData(item)
                    ' Base samples carry no position, so latitude and longitude are set to -1 and
                    ' each point is marked NotLocatedSatellite.
                    bulkPoints.Add(New CarGpsPoint(item.Number, -1, -1, item.Speed * 0.44704, _saveTelemData, True, False, "rgps", eGpsPointValidity.NotLocatedSatellite, otherData))
                Next
                telemMessages.Add(New BulkCarGpsPointMessage(bulkTime, bulkPoints))
            End If
        Next

        Return telemMessages.ToArray()
    End Function

    Private Function ProcessBaseTelemetry(ByVal results As BaseTelemetry) As CarGpsPointMessage
        Dim otherData = BuildOtherData(results)

        ' Same values as the bulk path in ProcessBaseTelemetryList, but sent as one standalone
        ' message stamped with the sample's own UTC time.
        Return New CarGpsPointMessage(results.TimeOfDay.UtcDateTime, results.Number, -1, -1, results.Speed * 0.44704, _saveTelemData, False, True, eGpsPointValidity.NotLocatedSatellite, otherData)
    End Function

    'Speed always goes in meters per second
    'MPH * 0.44704 = speed in meters per second

    Private Function BuildOtherData(ByVal item As BaseTelemetry) As Dictionary(Of String, Double?)
        ' Each channel is stored as Double? under a fixed key that downstream code reads by name.
        Dim otherData As New Dictionary(Of String, Double?)
        otherData("RPM") = item.RPM
        otherData("Gear") = item.Gear
        otherData("Brake") = item.Brake
        otherData("Throttle") = item.Throttle
        otherData("Steering") = item.Steering
        ' The hybrid keys are left out entirely, not set to Nothing, when a sample has no
        ' HybridData.
        If item.HybridData IsNot Nothing Then
            otherData("PctRemain") = Convert.ToInt32(item.HybridData.PctRemain)
            otherData("DeployActive") = Convert.ToInt32(item.HybridData.DeployActive)
            otherData("RegenActive") = Convert.ToInt32(item.HybridData.RegenActive)
        End If

        Return otherData
    End Function

    Private Function ProcessLocationTelemetry(ByVal results As LocationTelemetry) As CarGpsPointMessage
        Dim otherData = BuildOtherLocationData(results)

        Return New CarGpsPointMessage(results.TimeOfDay.UtcDateTime, results.Number, results.GPS.Latitude, results.GPS.Longitude, results.GPS.Speed * 0.44704, _saveTelemData, False, True, eGpsPointValidity.Valid, otherData)
    End Function

    Private Function BuildOtherLocationData(ByVal item As LocationTelemetry) As Dictionary(Of String, Double?)
        Dim otherData As New Dictionary(Of String, Double?)
        ' GPSQuality is converted with CInt and then held as a Double? value.
        otherData("GPSQuality") = CInt(item.GPS.GPSQuality)

        Return otherData
    End Function

    ''' <summary>
    ''' Handlers are removed before the base shutdown so that no late update runs conversion during
    ''' teardown. A data set field that was never created is skipped.
    ''' </summary>
    Public Overrides Sub StopSdk()
        If _baseTelemetryClientDataSet IsNot Nothing Then
            RemoveHandler _baseTelemetryClientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
        End If
        If _locationTelemetryClientDataSet IsNot Nothing Then
            RemoveHandler _locationTelemetryClientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
        End If

        MyBase.StopSdk()
    End Sub

    Protected Overrides Async Function CreateAndSynchronizeDataSets(ByVal dataSets() As VALRAVIA.RIS.Sdk.Types.DataSet) As Task
        ' BaseTelemetry
        ' LocationTelemetry

        Dim baseTelemetryDataSet = dataSets.FirstOrDefault(Function(x) x.Code = "Telemetry-Base")
        ' When a code is not found, that field is not assigned and keeps whatever value it already
        ' had.
        Dim telemetryLocationDataSet = dataSets.FirstOrDefault(Function(x) x.Code = "Telemetry-Location")

        If baseTelemetryDataSet IsNot Nothing Then _baseTelemetryClientDataSet = New ClientDataSet(_timingSdk, baseTelemetryDataSet.Identifier)
        If telemetryLocationDataSet IsNot Nothing Then _locationTelemetryClientDataSet = New ClientDataSet(_timingSdk, telemetryLocationDataSet.Identifier)

        If _baseTelemetryClientDataSet IsNot Nothing Then
            ' The handler is attached only after the awaited synchronization finishes. Base
            ' telemetry is fully set up before location telemetry starts.
            Await _baseTelemetryClientDataSet.SynchronizeAsync(Of BaseTelemetryList)()

            AddHandler _baseTelemetryClientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
        End If
        If _locationTelemetryClientDataSet IsNot Nothing Then
            Await _locationTelemetryClientDataSet.SynchronizeAsync(Of LocationTelemetryList)()

            AddHandler _locationTelemetryClientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
        End If
    End Function

End Class
