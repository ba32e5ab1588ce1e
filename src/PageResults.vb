''' <summary>
''' Outcome codes that a page passes to the main window's PageReturnEvent when it closes.
''' </summary>
Public Enum PageResults
    None
    NewFiles
    NewSettings
    NewProjection
    ExportDone
    GraphView
End Enum
