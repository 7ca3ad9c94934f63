''' <summary>
''' The settings behind Main's properties whose change Main announces through OnSettingChanged.
''' </summary>
Public Enum SettingNames
    CarProjectItemSortMode
End Enum
