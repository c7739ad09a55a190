' Declares an aggregator event that carries a GridExportToExcelTypes payload to subscribers.
Imports BrateNo.Common.Enums
Imports Utilities.Classes.Core

Namespace Events

    Public Class ExportGridToExcel
        Inherits PubSubEvent(Of GridExportToExcelTypes)

    End Class

End Namespace
