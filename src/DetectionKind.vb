''' <summary>Origen de una detección.</summary>
Public Enum DetectionKind
    Signature  ' firma conocida (hash o patrón)
    Heuristic  ' análisis heurístico
    Autorun    ' autorun / loader sospechoso
End Enum

Public Structure HashRec
    ''' <summary>
    ''' These are four 64-bit fields, 256 bits in all. Because this is a Structure, assigning it
    ''' or passing it ByVal copies all five fields.
    ''' </summary>
    Public K0 As ULong
    Public K1 As ULong
    Public K2 As ULong
    Public K3 As ULong
    Public N As Integer
End Structure

''' <summary>Decisión del usuario ante una amenaza detectada.</summary>
Public Enum ThreatAction
    Allow      ' dejar pasar (archivo marcado como confiable)
    Quarantine ' mover a cuarentena
End Enum

''' <summary>De dónde proviene el escaneo que detectó la amenaza.</summary>
Public Enum ThreatSource
    RealTime
    Usb
    ManualScan
    Background
End Enum
