''' <summary>
''' Holds one assembly-wide shared string field, ThreadSync, with fixed text.
''' </summary>
Friend Module Utilities

    Public ThreadSync As String = "Sync me!"

End Module
