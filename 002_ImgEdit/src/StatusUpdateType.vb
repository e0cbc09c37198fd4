''' <summary>
''' Lists seven status change kinds, numbered from zero in declaration order.
''' </summary>
Public Enum StatusUpdateType
    ObjectRotated
    ObjectMoved
    ObjectDeleted
    SurfaceZoomChanged
    FileLoaded
    FileSaved
    SelectionChanged
End Enum
