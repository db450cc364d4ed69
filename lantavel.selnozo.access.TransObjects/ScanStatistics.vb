''' <summary>
''' Holds four Int32 counters describing scan outcomes as plain public fields.
''' </summary>
Public Class ScanStatistics
    Public GoodScans As Int32
    Public DistinctEntries As Int32
    Public BadScans As Int32
    Public UnknownBarcodes As Int32
End Class
