' Builds a parameterised INSERT that adds one row to DriverTable, for either SQL Server or SQLite,
' from six strings captured at construction. The constructor only stores the values. Each
' GenerateInsertCommand_* call then builds a new command with no connection set, so the caller
' must attach a connection and execute the command itself.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_DriverMessage
    Inherits DB_AbstractInsertionMessage

#Region "Properties"

    ''' <summary>
    ''' The names and the car and driver IDs are Protected, so derived classes can read them. The
    ''' session ID and categorisation below are Private and visible only inside this class.
    ''' </summary>
    Protected myFirstName As String
    Protected myLastName As String
    Protected myCarID As String
    Protected myDriverID As String

#End Region

    Private mySessionID As String
    Private myCategorisation As String

    ''' <summary>
    ''' The first name comes before the last name here, although the INSERT lists LastName first.
    ''' Values are bound by parameter name, so the column order in the statement does not have to
    ''' follow the argument order.
    ''' </summary>
    Public Sub New(ByVal aFirstName As String, aLastName As String, ByVal aCarID As String, ByVal aDriverID As String, aSessionID As String, aCategorisation As String)
        MyBase.New()

        myFirstName = aFirstName
        myLastName = aLastName
        myCarID = aCarID
        myDriverID = aDriverID
        mySessionID = aSessionID
        myCategorisation = aCategorisation
    End Sub

#Region "Command Generation"

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aInsertCommand As New SqlCommand("INSERT INTO DriverTable (LastName, FirstName, CarID, DriverID, SessionID, Categorisation) VALUES (@LastName, @FirstName, @CarID, @DriverID, @SessionID, @Categorisation)")

        aInsertCommand.Parameters.AddWithValue("@LastName", myLastName)
        aInsertCommand.Parameters.AddWithValue("@FirstName", myFirstName)
        aInsertCommand.Parameters.AddWithValue("@CarID", myCarID)
        aInsertCommand.Parameters.AddWithValue("@DriverID", myDriverID)
        aInsertCommand.Parameters.AddWithValue("@SessionID", mySessionID)
        aInsertCommand.Parameters.AddWithValue("@Categorisation", myCategorisation)

        Return aInsertCommand
    End Function

    ''' <summary>
    ''' Uses the same statement text and the same six bindings as the SQL Server version; only the
    ''' provider's command and parameter types differ.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aInsertCommand As New SqliteCommand("INSERT INTO DriverTable (LastName, FirstName, CarID, DriverID, SessionID, Categorisation) VALUES (@LastName, @FirstName, @CarID, @DriverID, @SessionID, @Categorisation)")

        aInsertCommand.Parameters.AddWithValue("@LastName", myLastName)
        aInsertCommand.Parameters.AddWithValue("@FirstName", myFirstName)
        aInsertCommand.Parameters.AddWithValue("@CarID", myCarID)
        aInsertCommand.Parameters.AddWithValue("@DriverID", myDriverID)
        aInsertCommand.Parameters.AddWithValue("@SessionID", mySessionID)
        aInsertCommand.Parameters.AddWithValue("@Categorisation", myCategorisation)

        Return aInsertCommand
    End Function

#End Region

End Class
