' Carries the tyre fitted at each of the FL, FR, RL and RR positions for one stint, each as an ID,
' a type and a new flag. It turns them into parameterized INSERT or UPDATE commands on the
' StintTyre table, for either SQL Server or SQLite. The constructor converts the stint's Guid to
' text once and hands that same text to the base constructor and to StintID, so the base key and
' the row key always agree. Each Generate method reads the property values at the moment it is
' called. It returns a command with no connection or transaction set, so the caller must attach
' one before executing it.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

''' <summary>
''' The attribute names the same StintTyre table that every SQL string below targets, so renaming
''' the table means changing the attribute and all four SQL strings together.
''' </summary>
<DataTableAttribute("StintTyre")>
Public Class DB_StintTyreMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

    ''' <summary>
    ''' StintID is the only property carrying a column attribute; none of the twelve tyre properties
    ''' below has one.
    ''' </summary>
    <DataColumnAttribute("StintID", GetType(String))>
    Public Property StintID As String
    ''' <summary>
    ''' Properties come in Id, Type, IsNew triples per position and stay publicly settable, so
    ''' values changed after construction are what the next generated command sends.
    ''' </summary>
    Public Property FLTyreId As String
    Public Property FLTyreType As String
    Public Property FLIsNew As Boolean
    Public Property FRTyreId As String
    Public Property FRTyreType As String
    Public Property FRIsNew As Boolean
    Public Property RLTyreId As String
    Public Property RLTyreType As String
    Public Property RLIsNew As Boolean
    Public Property RRTyreId As String
    Public Property RRTyreType As String
    Public Property RRIsNew As Boolean

    ''' <summary>
    ''' The stint arrives as a Guid but is kept as its default text form, 32 lowercase hex digits in
    ''' hyphenated 8-4-4-4-12 groups, so StintID always holds a 36-character string. The tyre
    ''' strings are stored exactly as given, with no null check.
    ''' </summary>
    Public Sub New(aStintID As Guid, aFLTyreId As String, aFLTyreType As String, aFLIsNew As Boolean, aFRTyreId As String, aFRTyreType As String, aFRIsNew As Boolean, aRLTyreId As String, aRLTyreType As String, aRLIsNew As Boolean, aRRTyreId As String, aRRTyreType As String, aRRIsNew As Boolean)
        ' The base key is the stint ID text, the same value the UPDATE later matches on in its
        ' WHERE clause.
        MyBase.New(aStintID.ToString)

        Me.StintID = aStintID.ToString
        Me.FLTyreId = aFLTyreId
        Me.FLTyreType = aFLTyreType
        Me.FLIsNew = aFLIsNew
        Me.FRTyreId = aFRTyreId
        Me.FRTyreType = aFRTyreType
        Me.FRIsNew = aFRIsNew
        Me.RLTyreId = aRLTyreId
        Me.RLTyreType = aRLTyreType
        Me.RLIsNew = aRLIsNew
        Me.RRTyreId = aRRTyreId
        Me.RRTyreType = aRRTyreType
        Me.RRIsNew = aRRIsNew
    End Sub

    ''' <summary>
    ''' AddWithValue takes each parameter's database type from the .NET value, so String properties
    ''' are sent as nvarchar and Boolean flags as bit. The column list must stay in the same order
    ''' as the VALUES list, while the parameters themselves bind by name.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aCOmmand As SqlCommand = New SqlCommand("INSERT INTO StintTyre (StintID, FLTyreId, FLTyreType, FLIsNew, FRTyreId, FRTyreType, FRIsNew, RLTyreId, RLTyreType, RLIsNew, RRTyreId, RRTyreType, RRIsNew) VALUES (@StintID, @FLTyreId, @FLTyreType, @FLIsNew, @FRTyreId, @FRTyreType, @FRIsNew, @RLTyreId, @RLTyreType, @RLIsNew, @RRTyreId, @RRTyreType, @RRIsNew)")
        aCOmmand.Parameters.AddWithValue("@StintID", Me.StintID)
        aCOmmand.Parameters.AddWithValue("@FLTyreId", Me.FLTyreId)
        aCOmmand.Parameters.AddWithValue("@FLTyreType", Me.FLTyreType)
        aCOmmand.Parameters.AddWithValue("@FLIsNew", Me.FLIsNew)
        aCOmmand.Parameters.AddWithValue("@FRTyreId", Me.FRTyreId)
        aCOmmand.Parameters.AddWithValue("@FRTyreType", Me.FRTyreType)
        aCOmmand.Parameters.AddWithValue("@FRIsNew", Me.FRIsNew)
        aCOmmand.Parameters.AddWithValue("@RLTyreId", Me.RLTyreId)
        aCOmmand.Parameters.AddWithValue("@RLTyreType", Me.RLTyreType)
        aCOmmand.Parameters.AddWithValue("@RLIsNew", Me.RLIsNew)
        aCOmmand.Parameters.AddWithValue("@RRTyreId", Me.RRTyreId)
        aCOmmand.Parameters.AddWithValue("@RRTyreType", Me.RRTyreType)
        aCOmmand.Parameters.AddWithValue("@RRIsNew", Me.RRIsNew)
        Return aCOmmand
    End Function
    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim aCOmmand As SqlCommand = New SqlCommand("UPDATE StintTyre SET FLTyreId=@FLTyreId, FLTyreType=@FLTyreType, FLIsNew=@FLIsNew, FRTyreId=@FRTyreId, FRTyreType=@FRTyreType, FRIsNew=@FRIsNew, RLTyreId=@RLTyreId, RLTyreType=@RLTyreType, RLIsNew=@RLIsNew, RRTyreId=@RRTyreId, RRTyreType=@RRTyreType, RRIsNew=@RRIsNew WHERE (StintID=@StintID)")
        aCOmmand.Parameters.AddWithValue("@StintID", Me.StintID)
        aCOmmand.Parameters.AddWithValue("@FLTyreId", Me.FLTyreId)
        aCOmmand.Parameters.AddWithValue("@FLTyreType", Me.FLTyreType)
        aCOmmand.Parameters.AddWithValue("@FLIsNew", Me.FLIsNew)
        aCOmmand.Parameters.AddWithValue("@FRTyreId", Me.FRTyreId)
        aCOmmand.Parameters.AddWithValue("@FRTyreType", Me.FRTyreType)
        aCOmmand.Parameters.AddWithValue("@FRIsNew", Me.FRIsNew)
        aCOmmand.Parameters.AddWithValue("@RLTyreId", Me.RLTyreId)
        aCOmmand.Parameters.AddWithValue("@RLTyreType", Me.RLTyreType)
        aCOmmand.Parameters.AddWithValue("@RLIsNew", Me.RLIsNew)
        aCOmmand.Parameters.AddWithValue("@RRTyreId", Me.RRTyreId)
        aCOmmand.Parameters.AddWithValue("@RRTyreType", Me.RRTyreType)
        aCOmmand.Parameters.AddWithValue("@RRIsNew", Me.RRIsNew)
        Return aCOmmand
    End Function

    ''' <summary>
    ''' This is the same SQL text as the SQL Server insert; Microsoft.Data.Sqlite binds the @ names
    ''' the same way and stores the Boolean flags as the integers 1 or 0.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aCOmmand As SqliteCommand = New SqliteCommand("INSERT INTO StintTyre (StintID, FLTyreId, FLTyreType, FLIsNew, FRTyreId, FRTyreType, FRIsNew, RLTyreId, RLTyreType, RLIsNew, RRTyreId, RRTyreType, RRIsNew) VALUES (@StintID, @FLTyreId, @FLTyreType, @FLIsNew, @FRTyreId, @FRTyreType, @FRIsNew, @RLTyreId, @RLTyreType, @RLIsNew, @RRTyreId, @RRTyreType, @RRIsNew)")
        aCOmmand.Parameters.AddWithValue("@StintID", Me.StintID)
        aCOmmand.Parameters.AddWithValue("@FLTyreId", Me.FLTyreId)
        aCOmmand.Parameters.AddWithValue("@FLTyreType", Me.FLTyreType)
        aCOmmand.Parameters.AddWithValue("@FLIsNew", Me.FLIsNew)
        aCOmmand.Parameters.AddWithValue("@FRTyreId", Me.FRTyreId)
        aCOmmand.Parameters.AddWithValue("@FRTyreType", Me.FRTyreType)
        aCOmmand.Parameters.AddWithValue("@FRIsNew", Me.FRIsNew)
        aCOmmand.Parameters.AddWithValue("@RLTyreId", Me.RLTyreId)
        aCOmmand.Parameters.AddWithValue("@RLTyreType", Me.RLTyreType)
        aCOmmand.Parameters.AddWithValue("@RLIsNew", Me.RLIsNew)
        aCOmmand.Parameters.AddWithValue("@RRTyreId", Me.RRTyreId)
        aCOmmand.Parameters.AddWithValue("@RRTyreType", Me.RRTyreType)
        aCOmmand.Parameters.AddWithValue("@RRIsNew", Me.RRIsNew)
        Return aCOmmand
    End Function
    ''' <summary>
    ''' This mirrors the SQL Server update. A new column must be added to all four methods, since
    ''' each one separately lists all thirteen parameters.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim aCOmmand As SqliteCommand = New SqliteCommand("UPDATE StintTyre SET FLTyreId=@FLTyreId, FLTyreType=@FLTyreType, FLIsNew=@FLIsNew, FRTyreId=@FRTyreId, FRTyreType=@FRTyreType, FRIsNew=@FRIsNew, RLTyreId=@RLTyreId, RLTyreType=@RLTyreType, RLIsNew=@RLIsNew, RRTyreId=@RRTyreId, RRTyreType=@RRTyreType, RRIsNew=@RRIsNew WHERE (StintID=@StintID)")
        aCOmmand.Parameters.AddWithValue("@StintID", Me.StintID)
        aCOmmand.Parameters.AddWithValue("@FLTyreId", Me.FLTyreId)
        aCOmmand.Parameters.AddWithValue("@FLTyreType", Me.FLTyreType)
        aCOmmand.Parameters.AddWithValue("@FLIsNew", Me.FLIsNew)
        aCOmmand.Parameters.AddWithValue("@FRTyreId", Me.FRTyreId)
        aCOmmand.Parameters.AddWithValue("@FRTyreType", Me.FRTyreType)
        aCOmmand.Parameters.AddWithValue("@FRIsNew", Me.FRIsNew)
        aCOmmand.Parameters.AddWithValue("@RLTyreId", Me.RLTyreId)
        aCOmmand.Parameters.AddWithValue("@RLTyreType", Me.RLTyreType)
        aCOmmand.Parameters.AddWithValue("@RLIsNew", Me.RLIsNew)
        aCOmmand.Parameters.AddWithValue("@RRTyreId", Me.RRTyreId)
        aCOmmand.Parameters.AddWithValue("@RRTyreType", Me.RRTyreType)
        aCOmmand.Parameters.AddWithValue("@RRIsNew", Me.RRIsNew)
        Return aCOmmand
    End Function

End Class
