''' <summary>
''' A control that fetches its own initialization messages: the UIUpdateMessageManager hands it
''' the delegate to call when it registers.
''' </summary>
Public Interface ITriggerUIUpdateInitializationMessages
    Property TriggerInitializationMessagesDelegate As UIUpdateMessageManager.GetInitializationMessagesDelegate
End Interface
