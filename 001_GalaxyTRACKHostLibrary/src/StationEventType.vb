''' <summary>
''' Kinds of station change reported along with a StationInfo to StationChanged listeners.
''' </summary>
Public Enum StationEventType
    Created
    ConnectionStateUpdate
    InfoUpdate
    Removed
    StateUpdate
End Enum

Public Delegate Sub StationChangedDelegate(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
