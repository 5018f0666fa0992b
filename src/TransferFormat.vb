''' <summary>
''' Trace data encoding; the interface's trace methods default to Real32.
''' </summary>
Public Enum TransferFormat
    ASCII = 0
    Real64 = 1
    Real32 = 2
End Enum
