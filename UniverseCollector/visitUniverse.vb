''' <summary>
''' Base of the exporters that walk a universe. Each one starts at visitUniverse and goes down
''' by itself: value chain, process group lists, groups, processes, then each process's
''' subprocesses. Progress events are declared by the exporters themselves.
''' </summary>
Public MustInherit Class visitUniverse
    Public MustOverride Sub visitUniverse(ByVal universe As Universe)
    Public MustOverride Sub visitValueChain(ByVal valueChain As valueChainClass)
    Public MustOverride Sub visitFunctions(ByVal functions As functionsClass)
    Public MustOverride Sub visitFunction(ByVal functionItem As functionClass)
    Public MustOverride Sub visitProcesses(ByVal processes As processesClass)
    Public MustOverride Sub visitProcessWithSubProcess(ByVal process As processWithSubProcessClass)
    Public MustOverride Sub visitSubProcesses(ByVal subProcesses As subProcessesClass)
    Public MustOverride Sub visitProcessWithoutSubProcess(ByVal process As processWithoutSubProcessClass)
End Class
