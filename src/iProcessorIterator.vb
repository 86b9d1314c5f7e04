' Contract for a processor that runs one iteration and returns its log.
Imports FenvoRix.Foundation

Public Interface iProcessorIterator

    Function PerformIteration() As IterationLog

End Interface
