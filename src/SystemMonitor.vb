' Measures system CPU load, memory use, this process's working set and how long the user has been
' idle, for the background scanner. CPU figures come only from Sample, which must be called
' repeatedly: each call compares cumulative system times with those of the call before and stores
' the resulting percentage, plus a timestamped entry in a ten-minute history. CpuPercent and
' Cpu10MinAverage only read what Sample stored, under the shared lock. The memory and idle
' properties query the operating system on every read and return 0 when that call fails.
Imports System.Runtime.InteropServices

''' <summary>
''' Recoge métricas cortas del sistema: carga de CPU (con historial de
''' 10 minutos), memoria del equipo y del propio Ixdario, y cuánto lleva
''' inactivo el PC. Lo usa el escáner de fondo para vigilar su propio
''' impacto y no saturar nunca el equipo.
''' </summary>
Public NotInheritable Class SystemMonitor

    ''' <summary>
    ''' Win32 splits a 64-bit time count into two 32-bit halves; ToULong joins them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure FILETIME
        Public dwLow As UInteger
        Public dwHigh As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure LASTINPUTINFO
        Public cbSize As UInteger
        Public dwTime As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MEMORYSTATUSEX
        Public dwLength As UInteger
        Public dwMemoryLoad As UInteger
        Public ullTotalPhys As ULong
        Public ullAvailPhys As ULong
        Public ullTotalPageFile As ULong
        Public ullAvailPageFile As ULong
        Public ullTotalVirtual As ULong
        Public ullAvailVirtual As ULong
        Public ullAvailExtendedVirtual As ULong
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True)> Private Shared Function GetSystemTimes(ByRef idle As FILETIME, ByRef kernel As FILETIME, ByRef user As FILETIME) As Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function GetLastInputInfo(ByRef plii As LASTINPUTINFO) As Boolean
    End Function
    <DllImport("kernel32.dll")> Private Shared Function GetTickCount() As UInteger
    End Function
    <DllImport("kernel32.dll", SetLastError:=True)> Private Shared Function GlobalMemoryStatusEx(ByRef lpBuffer As MEMORYSTATUSEX) As Boolean
    End Function

    ''' <summary>
    ''' Cumulative totals from the previous successful Sample; CPU load is computed from differences
    ''' against these, not from the raw totals.
    ''' </summary>
    Private Shared _lastIdle As ULong
    Private Shared _lastKernel As ULong
    Private Shared _lastUser As ULong
    Private Shared _hasPrev As Boolean

    Private Shared ReadOnly _lock As New Object()
    Private Shared _cpu As Double = 0.0
    ''' <summary>
    ''' Each entry pairs a sample's time with its CPU percentage; Sample drops entries older than
    ''' ten minutes.
    ''' </summary>
    Private Shared ReadOnly _history As New Queue(Of KeyValuePair(Of Date, Double))

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property CpuPercent As Double
        Get
            SyncLock _lock
                Return _cpu
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property Cpu10MinAverage As Double
        Get
            SyncLock _lock
                ' Before a second Sample the history is empty, so this falls back to the current
                ' value, which starts at 0.
                If _history.Count = 0 Then Return _cpu
                Return _history.Average(Function(k) k.Value)
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property MemoryLoadPercent As Double
        Get
            Dim m As New MEMORYSTATUSEX()
            ' The API requires dwLength to hold the structure size before the call.
            m.dwLength = CUInt(Marshal.SizeOf(GetType(MEMORYSTATUSEX)))
            If GlobalMemoryStatusEx(m) Then Return m.dwMemoryLoad
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property TotalPhysicalMB As Double
        Get
            Dim m As New MEMORYSTATUSEX()
            m.dwLength = CUInt(Marshal.SizeOf(GetType(MEMORYSTATUSEX)))
            If GlobalMemoryStatusEx(m) Then Return m.ullTotalPhys / 1024.0 / 1024.0
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property UsedPhysicalMB As Double
        Get
            Dim m As New MEMORYSTATUSEX()
            m.dwLength = CUInt(Marshal.SizeOf(GetType(MEMORYSTATUSEX)))
            If GlobalMemoryStatusEx(m) Then Return (m.ullTotalPhys - m.ullAvailPhys) / 1024.0 / 1024.0
            Return 0
        End Get
    End Property

    Public Shared ReadOnly Property OwnMemoryMB As Double
        Get
            Try
                Return Process.GetCurrentProcess().WorkingSet64 / 1024.0 / 1024.0
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property IdleSeconds As Double
        Get
            Dim info As New LASTINPUTINFO()
            info.cbSize = CUInt(Marshal.SizeOf(GetType(LASTINPUTINFO)))
            If GetLastInputInfo(info) Then
                Dim now = GetTickCount()
                ' If the tick counter has wrapped below the last-input time, 0 is returned instead
                ' of an unsigned subtraction that would underflow.
                Dim d As UInteger = If(now >= info.dwTime, now - info.dwTime, 0UI)
                Return d / 1000.0
            End If
            Return 0
        End Get
    End Property

    Private Shared Function ToULong(f As FILETIME) As ULong
        Return (CULng(f.dwHigh) << 32) Or f.dwLow
    End Function

    Public Shared Sub Sample()
        Dim fi, fk, fu As FILETIME
        ' On failure the stored baseline stays as it was, so the next successful call measures
        ' from the older totals.
        If Not GetSystemTimes(fi, fk, fu) Then Return
        Dim idleN = ToULong(fi), kN = ToULong(fk), uN = ToULong(fu)

        If _hasPrev Then
            ' Kernel time from GetSystemTimes includes idle time, so busy time is kernel plus user
            ' minus idle. Example: kernel delta 600, user 400, idle 700 gives total 1000, busy
            ' 300, so 30%.
            Dim dTot = CDbl(kN - _lastKernel) + CDbl(uN - _lastUser)
            Dim dIdle = CDbl(idleN - _lastIdle)
            Dim cpu As Double = 0
            If dTot > 0 Then
                ' A zero total, as when two calls see unchanged counters, leaves the load at 0;
                ' the result is clamped to 0–100.
                cpu = Math.Max(0.0, Math.Min(100.0, (dTot - dIdle) * 100.0 / dTot))
            End If
            SyncLock _lock
                _cpu = cpu
                Dim ahora = Date.Now
                _history.Enqueue(New KeyValuePair(Of Date, Double)(ahora, cpu))
                Do While _history.Count > 0 AndAlso (ahora - _history.Peek().Key).TotalMinutes > 10
                    _history.Dequeue()
                Loop
            End SyncLock
        End If

        ' Updated on every successful call, including the first, which only sets the baseline and
        ' records no sample.
        _lastIdle = idleN
        _lastKernel = kN
        _lastUser = uN
        _hasPrev = True
    End Sub
End Class
