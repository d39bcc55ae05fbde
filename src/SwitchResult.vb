Friend Enum SwitchResult
    NoChange ' Same desktop, no renderer changes needed
    Switched ' Renderer was switched successfully
    ''' <summary>
    ''' Failed means the previous renderer state was restored.
    ''' </summary>
    Failed ' Switch failed, reverted to old state
End Enum
