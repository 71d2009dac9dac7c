' Stands in for the report engine's CrystalDecisions.Shared namespace (not to be had): the two
' enumerations the screens pass to ReportDocument.Load and ReportDocument.ExportToDisk.
Namespace [Shared]
    ''' <summary>How Load opens the report file; the stand-in always reads the file itself.</summary>
    Public Enum OpenReportMethod
        OpenReportByTempCopy = 1
    End Enum

    ''' <summary>The format ExportToDisk writes: the report file's own text form.</summary>
    Public Enum ExportFormatType
        CrystalReport = 0
    End Enum
End Namespace
