''' <summary>The bytes a job, task or endpoint sent and received, as encoded on the wire, and when its transfers began.</summary>
Public Class TransmissionStatistics
    Public Property ReadEncodedBytes As Long
    Public Property WriteEncodedBytes As Long
    Public Property TransferStarts As Double
End Class
