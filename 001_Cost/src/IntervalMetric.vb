''' <summary>
''' Same members as the IntervalMetric in SELREREN.参数提取, but a separate type.
''' </summary>
Public Enum IntervalMetric
    Perimeter
    Area
End Enum
