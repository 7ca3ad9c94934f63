' Holds one weather measurement and turns it into an insert into MeteoricConditionsTable. Only the
' SQLite path builds a command; the SQL Server method throws NotSupportedException. Every property
' except the measurement source and time of day is nullable, and each missing value becomes a
' database NULL when the command is built.
Imports BrivoVik.Core.Definitions
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_WeatherMessage
    Inherits DB_AbstractInsertionMessage


    Public Property MeasurementSource As Enums.eMeteoricConditionsMeasurementSource
    ''' <summary>
    ''' Session time and session ID are optional, so a reading can be stored with NULL session
    ''' columns.
    ''' </summary>
    Public Property SessionTime As Double?
    Public Property SessionID As Guid?
    Public Property TimeOfDay As DateTime
    Public Property WindSpeed As Double?
    Public Property WindDirection As Double?
    Public Property AirTemperature As Double?
    Public Property AirPressure As Double?
    Public Property Humidity As Double?

    Public Sub New(aMeasurementSource As Enums.eMeteoricConditionsMeasurementSource, aTimeOfDay As DateTime, aSessionTime As Double?, aSessionID As Guid?, aWindSpeed As Double?, aWindDirection As Double?, anAirTemperature As Double?, anAirPressure As Double?, aHumidity As Double?)
        MyBase.New()
        Me.MeasurementSource = aMeasurementSource
        Me.TimeOfDay = aTimeOfDay
        Me.SessionTime = aSessionTime
        Me.SessionID = aSessionID
        Me.WindSpeed = aWindSpeed
        Me.WindDirection = aWindDirection
        Me.AirTemperature = anAirTemperature
        Me.AirPressure = anAirPressure
        Me.Humidity = aHumidity
    End Sub

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        ' The nine columns and nine placeholders pair up in order; the run of spaces inside the
        ' literal is only whitespace in the SQL.
        Dim aSQLStatement As String = "INSERT INTO MeteoricConditionsTable (TimeOfMeasurement, MeasurementSource, SessionID, SessionTime, WindSpeed, WindDirection, AirTemperature, AirPressure, Humidity)                                  VALUES (@TimeOfMeasurement, @MeasurementSource, @SessionID, @SessionTime, @WindSpeed, @WindDirection, @AirTemperature, @AirPressure, @Humidity)"

        Dim aCMD As New SqliteCommand(aSQLStatement)
        aCMD.Parameters.AddWithValue("@TimeOfMeasurement", TimeOfDay)
        aCMD.Parameters.AddWithValue("@MeasurementSource", MeasurementSource)
        ' CObj boxes the Nullable. With no value it becomes Nothing and If substitutes
        ' DBNull.Value; with a value such as SessionTime 12.5 it is boxed as the Double 12.5 and
        ' passed through unchanged.
        aCMD.Parameters.AddWithValue("@SessionID", If(CObj(SessionID), DBNull.Value))
        aCMD.Parameters.AddWithValue("@SessionTime", If(CObj(SessionTime), DBNull.Value))
        aCMD.Parameters.AddWithValue("@WindSpeed", If(CObj(WindSpeed), DBNull.Value))
        aCMD.Parameters.AddWithValue("@WindDirection", If(CObj(WindDirection), DBNull.Value))
        aCMD.Parameters.AddWithValue("@AirTemperature", If(CObj(AirTemperature), DBNull.Value))
        aCMD.Parameters.AddWithValue("@AirPressure", If(CObj(AirPressure), DBNull.Value))
        aCMD.Parameters.AddWithValue("@Humidity", If(CObj(Humidity), DBNull.Value))

        Return aCMD
    End Function

End Class
