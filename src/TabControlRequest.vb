''' <summary>
''' Lists tab actions; None is zero, others number upward from one.
''' </summary>
Public Enum TabControlRequest
    None = 0
    CloseTab
    CloseOtherTabs
    MoveTab
    DetachTab
    UnDetachTab
End Enum
