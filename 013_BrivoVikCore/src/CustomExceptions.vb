#Region "Exceptions"

#End Region
