''' <summary>
''' The handler tests check how ThreatHandler turns a scan result and an optional decision into
''' quarantine, allowance or a remembered choice. The constructor runs once per test, so each one
''' starts with reset settings, AskOnDetection off, and its own work folder. Threat writes a
''' double-extension file and relies on ScanFile returning a result for it.
''' </summary>
<Collection("Ixdario")>
Public Class ThreatHandlerTests
    Private ReadOnly _work As String

    Public Sub New()
        _work = ResetState()
    End Sub

    Private Function Threat(name As String) As ScanResult
        Return New Scanner().ScanFile(WriteFile(_work, name, "amenaza " & name))
    End Function

    <Fact>
    Public Sub Without_asking_a_threat_is_quarantined()
        Dim r = Threat("a.pdf.exe")
        ' With AskOnDetection off, Handle quarantines on its own and the file leaves its path.
        Dim d = ThreatHandler.Handle(r, ThreatSource.RealTime)
        Assert.Equal(ThreatAction.Quarantine, d.Action)
        Assert.True(d.Automatic)
        Assert.True(d.Quarantined)
        Assert.False(File.Exists(r.FilePath))
    End Sub

    <Fact>
    Public Sub A_remembered_hash_is_quarantined_without_asking()
        Settings.Current.AskOnDetection = True
        Dim r = Threat("b.pdf.exe")
        Settings.Current.RememberedQuarantineHashes.Add(r.Sha256)
        ' A remembered quarantine hash wins over the supplied Allow decision.
        Dim d = ThreatHandler.Handle(r, ThreatSource.Usb, New ThreatDecision With {.Action = ThreatAction.Allow})
        Assert.True(d.Quarantined)
    End Sub

    <Fact>
    Public Sub A_session_decision_is_applied_to_the_next_threats()
        Settings.Current.AskOnDetection = True
        Dim r = Threat("c.pdf.exe")
        ' ApplyToAll marks the decision automatic for later threats but does not exclude the hash.
        Dim d = ThreatHandler.Handle(r, ThreatSource.ManualScan, New ThreatDecision With {.Action = ThreatAction.Allow, .ApplyToAll = True})
        Assert.Equal(ThreatAction.Allow, d.Action)
        Assert.True(d.Automatic)
        Assert.True(File.Exists(r.FilePath))
        Assert.False(Settings.Current.IsHashExcluded(r.Sha256))
    End Sub

    <Fact>
    Public Sub Allow_with_remember_excludes_the_hash_and_quarantine_with_remember_keeps_it()
        Dim allowed = Threat("d.pdf.exe")
        ' Allow with Remember adds the hash to the exclusions, so a rescan finds nothing.
        ThreatHandler.ApplyDecision(allowed, New ThreatDecision With {.Action = ThreatAction.Allow, .Remember = True})
        Assert.True(Settings.Current.IsHashExcluded(allowed.Sha256))
        Assert.Null(New Scanner().ScanFile(allowed.FilePath))

        Dim kept = Threat("e.pdf.exe")
        ThreatHandler.ApplyDecision(kept, New ThreatDecision With {.Action = ThreatAction.Quarantine, .Remember = True})
        Assert.True(Settings.Current.IsAlwaysQuarantine(kept.Sha256))
        ' Settings.Load reads again from disk, proving the remembered hash was saved.
        Assert.Contains(kept.Sha256, Settings.Load().RememberedQuarantineHashes)
    End Sub
End Class
