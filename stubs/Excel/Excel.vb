' Stand-in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel), which can't be
' had here: only what the library's code names.
Namespace Microsoft.Office.Interop.Excel
    Public Interface Range
    End Interface

    Public Enum XlFileFormat
        xlOpenXMLWorkbookMacroEnabled = 52
    End Enum

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum
End Namespace
