''' <summary>The choices made in CsvExportForm, as CsvExporter reads them.</summary>
Public NotInheritable Class CsvExportOptions
    Public Property IncludeTimestamp As Boolean
    Public Property TimestampFormat As String
    Public Property ExportVisiblePortion As Boolean
    Public Property LimitSweeps As Boolean
    Public Property MaximumSweeps As Long
    Public Property LimitFileSize As Boolean
    Public Property MaximumMegabytes As Decimal
    Public Property DelimiterName As String
    Public Property IncludeColumnHeadings As Boolean
    Public Property IncludeMetadata As Boolean
    Public Property ReceiverSelection As String
End Class

''' <summary>What CsvExporter wrote: an empty result means no sweeps.</summary>
Public NotInheritable Class CsvExportResult
    Public Property SweepsWritten As Long
    Public Property BytesWritten As Long
End Class
