''' <summary>
''' The list level of a report row: Value1 closes a nested list, Value2 adds a sibling, Value3 opens
''' a nested list and Value4 writes raw HTML.
''' </summary>
Public Enum AllowedLevelValues
    Value1 = 1
    Value2 = 2
    Value3 = 3
    Value4 = 4
End Enum
