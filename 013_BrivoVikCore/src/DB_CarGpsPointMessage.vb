' Insert-only message that writes one GPS sample into CarTrackGpsPoints, for SQLite only. Extra
' numeric values are stored as compact JSON in OtherData. A missing GPS type and a missing
' extra-data dictionary are both written as NULL. SQL Server generation throws, and because the
' base SQL Server path has no catch, that exception reaches the caller.
Imports System.Collections.Generic
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports Microsoft.Data.SqlClient
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

Public Class DB_CarGpsPointMessage
    Inherits DB_AbstractInsertionMessage

    Private myID As Guid
    Private myLapID As String
    Private myCarId As String
    Private mySessionId As String
    Private myReceiveTime As Date
    Private myLatitude As Double
    Private myLongitude As Double
    Private mySpeed As Double
    Private myGPSType As String
    ''' <summary>
    ''' Entries whose value is Nothing are serialized as JSON null, for example {"a":1.5,"b":null}.
    ''' </summary>
    Private myOtherData As Dictionary(Of String, Double?)
    Private myValidity As eGpsPointValidity

    Public Sub New(anID As Guid, aCarId As String, aSessionId As String, aLapID As String, aReceiveTime As Date, aLatitude As Double, aLongitude As Double, aSpeed As Double, aGPSType As String, aValidity As eGpsPointValidity, anOtherData As Dictionary(Of String, Double?))
        myID = anID
        myLapID = aLapID
        myCarId = aCarId
        mySessionId = aSessionId
        myReceiveTime = aReceiveTime
        myLatitude = aLatitude
        myLongitude = aLongitude
        mySpeed = aSpeed
        myGPSType = aGPSType
        myValidity = aValidity
        myOtherData = anOtherData
    End Sub

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        ' Only the SQLite table layout is supported by this message.
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim otherDataJson As String = Nothing
        ' A Nothing dictionary leaves otherDataJson as Nothing and becomes NULL. An empty
        ' dictionary serializes to "{}", which is not empty, so it is stored as that text.
        If myOtherData IsNot Nothing Then
            ' With Strict number handling, values are written as JSON numbers rather than strings,
            ' and System.Text.Json throws on NaN or Infinity under this setting.
            otherDataJson = JsonSerializer.Serialize(
                myOtherData,
                New JsonSerializerOptions() With {
                    .WriteIndented = False,
                    .DefaultIgnoreCondition = System.Text.Json.Serialization.JsonIgnoreCondition.Never,
                    .NumberHandling = System.Text.Json.Serialization.JsonNumberHandling.Strict
                }
            )
        End If
        Dim lsRetVal As New SqliteCommand("INSERT INTO CarTrackGpsPoints (ID, LapID, CarId, SessionId, ReceivedTime, Latitude, Longitude, Speed, OtherData, GPSType, Validity) VALUES (@ID, @LapID, @CarId, @SessionId, @ReceivedTime, @Latitude, @Longitude, @Speed, @OtherData, @GPSType, @Validity)")
        ' The Guid is stored as its text form, not as a blob.
        lsRetVal.Parameters.AddWithValue("@ID", myID.ToString())
        lsRetVal.Parameters.AddWithValue("@LapID", myLapID)
        lsRetVal.Parameters.AddWithValue("@CarId", myCarId)
        lsRetVal.Parameters.AddWithValue("@SessionId", mySessionId)
        lsRetVal.Parameters.AddWithValue("@ReceivedTime", myReceiveTime)
        lsRetVal.Parameters.AddWithValue("@Latitude", myLatitude)
        lsRetVal.Parameters.AddWithValue("@Longitude", myLongitude)
        lsRetVal.Parameters.AddWithValue("@Speed", mySpeed)
        ' The enum is stored as its underlying integer value.
        lsRetVal.Parameters.AddWithValue("@Validity", CInt(myValidity))
        ' Both Nothing and "" map to NULL, so an empty GPS type cannot be stored as an empty
        ' string.
        If String.IsNullOrEmpty(myGPSType) Then
            lsRetVal.Parameters.AddWithValue("@GPSType", DBNull.Value)
        Else
            lsRetVal.Parameters.AddWithValue("@GPSType", myGPSType)
        End If
        If String.IsNullOrEmpty(otherDataJson) Then
            lsRetVal.Parameters.AddWithValue("@OtherData", DBNull.Value)
        Else
            lsRetVal.Parameters.AddWithValue("@OtherData", otherDataJson)
        End If
        Return lsRetVal
    End Function

End Class
