''' <summary>
''' Tracking is 0 and Tracing is 1, so an unset value means Tracking.
''' </summary>
Public Enum TrackingType
    Tracking
    Tracing
End Enum
