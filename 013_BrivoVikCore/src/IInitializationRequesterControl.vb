Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces

''' <summary>
''' A control that asks for its initialization messages again; the UIUpdateMessageManager answers
''' with one bulk refresh message while the control is registered.
''' </summary>
Public Interface IInitializationRequesterControl
    Event RequestInitializationMessages As EventHandler(Of UIUpdateRequestInitializationEventArgs)
End Interface
