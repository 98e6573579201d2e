' Watches for removable drives and checks each one: HandleWndProc reacts to volume-arrival
' messages and CheckAllRemovable reacts to drives already present at startup. Both queue
' CheckDrive on the thread pool, one call per drive root. CheckDrive waits for the drive to become
' ready and skips volumes whose serial is in the trusted list. Otherwise it scans and hands a
' flagged autorun.inf to ThreatHandler, optionally scans every file, and reports through UsbEvent.
' Settings.Current is read on every check, so setting changes apply to the next drive.
' GetVolumeSerial also supplies the serial stored with quarantine entries, and
' ApplyWindowsAutorunPolicy writes or removes the Explorer autorun policy values.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Protección USB: detección de conexión de pendrives vía WM_DEVICECHANGE,
''' re-escaneo al insertar y barrera anti-autorun.
''' </summary>
Public Class UsbGuard

    Public Const WM_DEVICECHANGE As Integer = &H219
    ''' <summary>
    ''' Compared against WParam; DBT_DEVTYP_VOLUME below is compared against the device type in the
    ''' broadcast header.
    ''' </summary>
    Public Const DBT_DEVICEARRIVAL As Integer = &H8000
    Private Const DBT_DEVTYP_VOLUME As Integer = &H2

    ''' <summary>
    ''' Raised on whichever thread runs CheckDrive, which is a thread-pool thread when queued, so
    ''' handlers that touch UI must marshal back themselves.
    ''' </summary>
    Public Shared Event UsbEvent(message As String, isThreat As Boolean)

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure DEV_BROADCAST_HDR
        Public dbch_size As Integer
        Public dbch_devicetype As Integer
        Public dbch_reserved As Integer
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Private Structure DEV_BROADCAST_VOLUME
        Public dbcv_size As Integer
        Public dbcv_devicetype As Integer
        Public dbcv_reserved As Integer
        Public dbcv_unitmask As Integer
        Public dbcv_flags As Short
    End Structure

    ''' <summary>
    ''' Only inspects the message and never changes m, so the caller still passes it on to the
    ''' normal window procedure.
    ''' </summary>
    Public Shared Sub HandleWndProc(ByRef m As Message)
        If m.Msg = WM_DEVICECHANGE Then
            ' Arrival messages carry a pointer to the broadcast header in LParam; a zero pointer
            ' would make PtrToStructure fail.
            If m.WParam.ToInt32() = DBT_DEVICEARRIVAL AndAlso m.LParam <> IntPtr.Zero Then
                Dim hdr As DEV_BROADCAST_HDR =
                    DirectCast(System.Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR)), DEV_BROADCAST_HDR)
                If hdr.dbch_devicetype = DBT_DEVTYP_VOLUME Then
                    Dim vol As DEV_BROADCAST_VOLUME =
                        DirectCast(System.Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_VOLUME)), DEV_BROADCAST_VOLUME)
                    ' Bit i of the unit mask stands for drive letter A plus i; for example, a mask
                    ' of &H10 sets bit 4, giving Chr(65 + 4) & ":\" = "E:\".
                    For i = 0 To 25
                        If (vol.dbcv_unitmask And (1 << i)) <> 0 Then
                            ' Declared inside the loop, so each queued lambda captures its own
                            ' letter rather than the last one.
                            Dim root = Chr(Asc("A"c) + i) & ":\"
                            ' Queued because CheckDrive can wait up to five seconds and then scan
                            ' the whole drive, which would otherwise block the message loop.
                            Threading.ThreadPool.QueueUserWorkItem(Sub() CheckDrive(root, True))
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>Revisa todas las unidades extraíbles ya presentes (al iniciar).</summary>
    Public Shared Sub CheckAllRemovable()
        For Each di In DriveInfo.GetDrives()
            Try
                ' Each drive is queried inside its own Try, so a drive that throws is skipped and
                ' the rest are still checked.
                If di.DriveType = DriveType.Removable AndAlso di.IsReady Then
                    Dim root = di.RootDirectory.FullName
                    Threading.ThreadPool.QueueUserWorkItem(Sub() CheckDrive(root, False))
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>Verifica una unidad USB: barrera anti-autorun + re-escaneo opcional.</summary>
    Public Shared Sub CheckDrive(root As String, justInserted As Boolean)
        Dim s = Settings.Current
        If Not s.UsbProtection Then Return
        Try
            Dim di As New DriveInfo(root)
            ' Polls up to 20 times at 250 ms, about five seconds, since a newly arrived volume may
            ' not be mounted yet.
            For i = 1 To 20
                If di.IsReady Then Exit For
                Threading.Thread.Sleep(250)
            Next
            ' Drives that are not Removable are ignored even when a volume-arrival message
            ' announced them.
            If Not di.IsReady OrElse di.DriveType <> DriveType.Removable Then Return

            Dim volSerial = GetVolumeSerial(root)
            Dim label = SafeLabel(di)
            If justInserted Then Logger.Write($"USB conectado: {root} [{label}] serie {volSerial}")

            ' Pendrive de confianza -> no se analiza.
            If s.TrustedVolumeSerials.Contains(volSerial) Then
                ' Trusted volumes get a non-threat notice and skip both the autorun check and the
                ' full scan.
                RaiseEvent UsbEvent($"Pendrive de confianza conectado: {root} {label}", False)
                Return
            End If

            Dim fileScanner As New Scanner
            ' Counts detections rather than quarantines, so a detection left in place still
            ' suppresses the "sin amenazas" message.
            Dim threats = 0

            ' 1) BARRERA DE AUTORUN: detectar y neutralizar autorun.inf dropeado.
            Dim autorunPath = Path.Combine(root, "autorun.inf")
            If File.Exists(autorunPath) Then
                Dim ar = fileScanner.ScanFile(autorunPath)
                If ar IsNot Nothing Then
                    threats += 1
                    If ThreatHandler.Handle(ar, ThreatSource.Usb, Nothing).Quarantined Then _
                        RaiseEvent UsbEvent($"autorun.inf de {root} enviado a cuarentena (podés restaurarlo o marcar el pendrive como de confianza).", True)
                End If
            End If

            ' 2) RE-ESCANEO del contenido del pendrive.
            If s.ScanUsbOnInsert Then
                ' No cancellation token, so the walk runs until every enumerated file has been
                ' scanned.
                For Each f In Scanner.SafeEnumerateFiles(root, Threading.CancellationToken.None)
                    Dim r = fileScanner.ScanFile(f)
                    If r IsNot Nothing Then
                        threats += 1
                        Dim d = ThreatHandler.Handle(r, ThreatSource.Usb, Nothing)
                        ' Only automatic quarantines are announced here; other decisions are left
                        ' to ThreatHandler.
                        If d.Quarantined AndAlso d.Automatic Then _
                            RaiseEvent UsbEvent($"{r.ThreatName}: {IO.Path.GetFileName(f)} enviado a cuarentena.", True)
                    End If
                Next
            End If

            If threats = 0 Then
                If justInserted Then RaiseEvent UsbEvent($"Pendrive {root} analizado: sin amenazas.", False)
            End If
        Catch ex As Exception
            ' Exceptions are logged rather than rethrown, because an unhandled exception on a
            ' thread-pool thread ends the process.
            Logger.Write("Error revisando USB " & root & ": " & ex.Message)
        End Try
    End Sub

    Private Shared Function SafeLabel(di As DriveInfo) As String
        ' The label is only used for messages, so a read failure falls back to an empty label
        ' instead of aborting the check.
        Try : Return di.VolumeLabel : Catch : Return "" : End Try
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function GetVolumeInformation(rootPathName As String, volumeNameBuffer As StringBuilder,
                                                 volumeNameSize As Integer, ByRef volumeSerialNumber As UInteger,
                                                 ByRef maximumComponentLength As UInteger, ByRef fileSystemFlags As UInteger,
                                                 fileSystemNameBuffer As StringBuilder, nFileSystemNameSize As Integer) As Boolean
    End Function

    ''' <summary>Número de serie del volumen, en hexadecimal, o cadena vacía.</summary>
    Public Shared Function GetVolumeSerial(root As String) As String
        Try
            If String.IsNullOrEmpty(root) Then Return ""
            Dim serial As UInteger, maxComp As UInteger, flags As UInteger
            If GetVolumeInformation(root, New StringBuilder(261), 261, serial, maxComp, flags, New StringBuilder(261), 261) Then
                ' X8 gives eight zero-padded uppercase hex digits; for example, serial &H1A2B3C
                ' becomes "001A2B3C".
                Return serial.ToString("X8")
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>Configura las claves de registro que evitan que Windows ejecute
    ''' medios de almacenamiento de forma automática (barrera anti-autorun).
    ''' Objetivo HKLM (máquina) o HKCU (solo el usuario actual).</summary>
    Public Shared Sub ApplyWindowsAutorunPolicy(apply As Boolean)
        ' HKLM is tried first; HKCU is only reached when the HKLM attempt throws, for example
        ' without write access to the machine hive.
        For Each hive In {Registry.LocalMachine, Registry.CurrentUser}
            Try
                Using k = hive.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer")
                    If apply Then
                        ' &HFF sets every drive-type bit, and NoAutorun = 1 adds a second setting
                        ' that blocks autorun.
                        k.SetValue("NoDriveTypeAutoRun", &HFF, RegistryValueKind.DWord)
                        k.SetValue("NoAutorun", 1, RegistryValueKind.DWord)
                    Else
                        ' Passing False means a missing value is not treated as an error, so
                        ' undoing an unapplied policy succeeds.
                        k.DeleteValue("NoDriveTypeAutoRun", False)
                        k.DeleteValue("NoAutorun", False)
                    End If
                End Using
                If Object.ReferenceEquals(hive, Registry.LocalMachine) Then Exit For
            Catch ex As Exception
                Logger.Write("No se pudo aplicar política de autorun (" & hive.Name & "): " & ex.Message)
            End Try
        Next
    End Sub

End Class
