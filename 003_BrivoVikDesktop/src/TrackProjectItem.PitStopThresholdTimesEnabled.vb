' Stores a Boolean flag on the track control and, only on a real change, sends a property-change
' notification followed by a pit-stop threshold change.
Imports System.ComponentModel
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.WinFormsControls.Workbook
Partial Public Class TrackProjectItem
    Inherits System.Windows.Forms.UserControl
    Implements IProjectObject
    Implements IWorksheetControlInternal
    Implements INotifyPropertyChanged

    Public Property PitStopThresholdTimesEnabled As Boolean
        Get
            Return myPitStopThresholdTimesEnabled
        End Get
        Set(value As Boolean)
            ' Assigning the current value again does nothing, so no notification fires.
            If value <> myPitStopThresholdTimesEnabled Then
                ' Stored before notifying so handlers that read the property see the new value.
                myPitStopThresholdTimesEnabled = value
                NotifyPropertyChanged(PropertyNames.PitStopThresholdTimesEnabled)
                RaisePitStopThresholdChanged()
            End If
        End Set
    End Property

End Class
