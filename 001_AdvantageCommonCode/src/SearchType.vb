''' <summary>
''' Search modes with fixed numeric codes, from plain value to regex field matching.
''' </summary>
Public Enum SearchType
    Value = 0
    ExactMatchField = 1
    PartialMatchField = 2
    RegexMatchField = 3
End Enum
