' A namespace-scoped choice between perimeter and area, kept separate from the root enum.
Namespace SELREREN.参数提取
Public Enum IntervalMetric
    Perimeter
    Area
End Enum
End Namespace
