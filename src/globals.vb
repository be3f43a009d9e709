' Exposes the running Excel instance from Excel-DNA as a module-wide interop-typed property.
Imports Microsoft.Office.Interop

Module Globals
    Public ReadOnly Property Application As Excel.Application
        Get
            Return ExcelDna.Integration.ExcelDnaUtil.Application
        End Get
    End Property
End Module
