''' <summary>
''' Selects between comparing worksheet content and comparing prices.
''' </summary>
Public Enum WorksheetCompareMode
    ContentCompare
    PriceCompare
End Enum
