Namespace Global.BrateNo.Common.Enums
    ''' <summary>
    ''' Payload of ExportGridToExcel: the grid to export.
    ''' </summary>
    Public Enum GridExportToExcelTypes
        Marriages
        Torrens
    End Enum
End Namespace
