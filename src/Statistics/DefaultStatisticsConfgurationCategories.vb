Namespace Statistics
''' <summary>
''' Defines one statistics configuration category, whose value is minus one.
''' </summary>
Public Enum DefaultStatisticsConfgurationCategories
    DefaultConfiguration = -1
End Enum
End Namespace
