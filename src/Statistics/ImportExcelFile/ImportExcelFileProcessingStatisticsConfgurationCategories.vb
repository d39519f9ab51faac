Namespace Statistics.ImportExcelFile
''' <summary>
''' Gives the two import statistics categories the values zero and one.
''' </summary>
Public Enum ImportExcelFileProcessingStatisticsConfgurationCategories
    OtherImports = 0
    ProcessDecompositionImport = 1
End Enum
End Namespace
