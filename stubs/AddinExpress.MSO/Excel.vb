' Stand-in for Excel's interop type, which no registry serves: the Excel stand-in implements it.
Namespace Microsoft.Office.Interop.Excel
    Public Interface _Application
    End Interface
End Namespace
