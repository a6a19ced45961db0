''' <summary>
''' Values follow declaration order from 0, so reordering changes stored or transmitted numbers.
''' </summary>
Public Enum StationEventType
    Added
    ConnectionStatusChanged
    Modified
    Removed
    StatusChanged
End Enum
