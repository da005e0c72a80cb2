''' <summary>
''' The list level of a report row: CloseList closes a nested list, Sibling adds a sibling, OpenList
''' opens a nested list and RawHtml writes raw HTML.
''' </summary>
Public Enum AllowedLevelValues
    CloseList = 1
    Sibling = 2
    OpenList = 3
    RawHtml = 4
End Enum
