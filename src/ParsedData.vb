''' <summary>
''' Holds eight ImportObjectValue fields together, one each for the key, solution, application,
''' description and similar items.
''' </summary>
Friend Structure ParsedData
    Dim Key As ImportObjectValue
    Dim Solution As ImportObjectValue
    Dim Application As ImportObjectValue
    Dim HyperLink As ImportObjectValue
    Dim CommandLine As ImportObjectValue
    Dim SystemComponents As ImportObjectValue
    Dim CustomizationLevel As ImportObjectValue
    Dim Description As ImportObjectValue
End Structure
