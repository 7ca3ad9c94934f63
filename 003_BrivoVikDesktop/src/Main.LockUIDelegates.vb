' Declares parameterless delegate types for locking and unlocking the UI within part of Main.
Imports System.ComponentModel

Partial Public Class Main
    Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl, INotifyPropertyChanged

    Public Delegate Sub LockUIEventHandler()
    Public Delegate Sub UnlockUIEventHandler()

End Class
