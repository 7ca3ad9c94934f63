' Event arguments that hand handlers a typed strategy parameter container.
Imports BrivoVik.Core.Definitions.DataContainers

Public Class CarCategoryValueChangedEventArgs(Of T)
    Inherits EventArgs

    Public Property ParameterContainer As StrategyParameterContainer(Of T)

End Class
