Partial Public Class FullTrackMap2

    ''' <summary>
    ''' The properties of this map whose changes are announced through OnPropertyChanged(eProps);
    ''' each member carries the property's name.
    ''' </summary>
    Private Enum eProps
        HighlightClassLeaders
        HighlightClasses
        ZoomValue
        FocusOnCarRef
        XScale
        YScale
        RotationAngleDegrees
        RotationAngleRadians
    End Enum

    ''' <summary>
    ''' Announces the change of the property that aProperty names, so bindings to it read it again.
    ''' </summary>
    Private Overloads Sub OnPropertyChanged(aProperty As eProps)
        OnPropertyChanged(aProperty.ToString())
    End Sub

End Class
