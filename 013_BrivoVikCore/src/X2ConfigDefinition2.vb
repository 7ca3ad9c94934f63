' Describes a car for JSON track configuration: its ID, its transponders, its category, make and
' team, and its drivers. Only TransponderIDs is serialized for transponders. MainTransponder and
' SecondaryTransponder are JsonIgnore views onto slots 0 and 1 of that array. The parameterless
' constructor pre-sizes the array to two slots so both views work on a new instance.
Imports Newtonsoft.Json

Public Class CarDefinition

    Public Property HHCarID As String

    Public Property TransponderIDs As String() = {}

    <JsonIgnore()>
    Public Property MainTransponder As String
        Get
            ' Needs at least one element. The field initializer gives an empty array, but both
            ' constructors replace it before this can run.
            Return TransponderIDs(0)
        End Get
        Set(value As String)
            TransponderIDs(0) = value
        End Set
    End Property


    <JsonIgnore()>
    Public Property SecondaryTransponder As String
        Get
            If TransponderIDs.Length < 2 Then Return ""
            Return TransponderIDs(1)
        End Get
        Set(value As String)
            ' ReDim Preserve to upper bound 1 grows a one-element array to two and keeps slot 0.
            ' For example, {"A"} becomes {"A", Nothing} before slot 1 is set.
            If TransponderIDs.Length < 2 Then
                ReDim Preserve TransponderIDs(1)
            End If
            TransponderIDs(1) = value
        End Set
    End Property

    Public Property CarCategory As String = "Unknown"
    Public Property CarMake As String = ""
    Public Property TeamName As String = ""

    Public Property DefaultDriver As String = ""
    Public Property DriverDefinitions() As DriverDefinition() = {}

    Public Sub New()
        ' Two empty slots let the main and secondary accessors read and write without resizing.
        TransponderIDs = {"", ""}
    End Sub

    Public Sub New(aHHCarID As String, aTransponderIDs As String())
        HHCarID = aHHCarID
        ' The array reference is stored as passed, so later changes through the accessors write
        ' into the caller's array.
        TransponderIDs = aTransponderIDs
    End Sub

    ''' <summary>
    ''' Runtime-only value, excluded from JSON like the transponder views above.
    ''' </summary>
    <JsonIgnore()>
    Public Property LastTransponderCrossing As UInteger
End Class

Public Class DriverDefinition
    Public Property DriverID As String
    Public Property DriverName As String
End Class
