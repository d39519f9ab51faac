''' <summary>
''' A value set that stands in the process hierarchy (process group, process, task/subprocess):
''' it knows its parent value set and the universe object its row was matched to or created as.
''' </summary>
Public Interface IImportProcessValueSet
    Inherits IProcessImportValueSet

    ReadOnly Property Parent() As IImportProcessValueSet
    ReadOnly Property CachedUniverseHierarchyInstance() As Object
End Interface
