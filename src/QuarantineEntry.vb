''' <summary>
''' Serializable record of one quarantined file: origin, threat name, hash, time, volume serial,
''' attributes and size.
''' </summary>
<Serializable()>
Public Class QuarantineEntry
    Public Id As String
    Public OriginalPath As String
    Public ThreatName As String
    Public Sha256 As String
    Public QuarantinedAt As Date
    Public VolumeSerial As String
    Public OriginalAttributes As Integer
    Public SizeBytes As Long
End Class
