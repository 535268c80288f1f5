''' <summary>
''' Keeps a single document path as shared module-level state.
''' </summary>
Module mFileOp
    Public gDocumentPath As String
End Module
