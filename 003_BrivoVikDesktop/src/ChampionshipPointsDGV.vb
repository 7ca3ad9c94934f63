Partial Public Class ChampionshipPointsDGV
    Inherits WinFormsControls.OptionsDGV(Of ChampionshipPointStructureItem)

End Class
