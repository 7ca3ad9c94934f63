Namespace Global.BeldeVel.ReportGeneration

    ''' <summary>
    ''' The report series' (the *MC classes') receiver of select results from the session database:
    ''' a BrivoVik.Core.ISelectStatementReceiver that also has the name and id of the series and the
    ''' subject (ids and columns) its statements select on.
    ''' </summary>
    Public Interface ISelectStatementReceiver
        Inherits BrivoVik.Core.ISelectStatementReceiver
        ReadOnly Property Name As String
        ReadOnly Property receiverId As Guid
        Sub UpdateSubjectIDAndColumn(aSubjectId() As String, aSubjectIdColumn() As String)
        Sub Reset()
    End Interface

End Namespace
