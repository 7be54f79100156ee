''' <summary>
''' Members the program offers with no caller yet, called as a caller would.
''' </summary>
Public Class OfferedCodeTests

    <Fact>
    Public Sub MakeShortcutNurFuerVorhandenesZiel()
        ' Neu resets the shared globals and returns a new temporary folder, so every file this
        ' test makes lies under its own folder.
        Dim tmp As String = Neu()
        Dim Ziel As String = Path.Combine(tmp, "prg", "tool.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(Ziel))
        ' An empty file is enough, because MakeShortcut only checks that the target exists: for a
        ' missing target it returns an empty string and writes no link.
        File.WriteAllText(Ziel, "")
        ' The shortcut folder does not exist yet.
        Dim Ordner As String = Path.Combine(tmp, "links")
        ' The fourth argument keeps its default. The link is named Name & ".lnk" inside Ordner,
        ' joined with a backslash, and Ordner is created along the way.
        Dim Lnk As String = MakeShortcut(Ordner, "Tool", Ziel, , "Werkzeug")
        Assert.Equal(Ordner & "\Tool.lnk", Lnk)
        Dim Inhalt As String = File.ReadAllText(Lnk)
        ' Each key is matched together with its CRLF, so extra text after a value fails the check.
        ' The working directory is the target's folder, and the icon is the target with index 0.
        Assert.Contains("TargetPath=" & Ziel & vbCrLf, Inhalt)
        Assert.Contains("WorkingDirectory=" & Path.GetDirectoryName(Ziel) & vbCrLf, Inhalt)
        Assert.Contains("IconLocation=" & Ziel & ",0" & vbCrLf, Inhalt)
        Assert.Contains("Description=Werkzeug" & vbCrLf, Inhalt)
        Assert.Equal("", MakeShortcut(Ordner, "Fehlt", Path.Combine(tmp, "fehlt.exe")))
        Assert.False(File.Exists(Ordner & "\Fehlt.lnk"))
    End Sub

    <Fact>
    Public Sub ZipCreateArchivGibtZipExtractOhneAusbrechendenEintrag()
        Dim tmp As String = Neu()
        Dim Quelle As String = Path.Combine(tmp, "quelle")
        Directory.CreateDirectory(Path.Combine(Quelle, "org"))
        File.WriteAllText(Path.Combine(Quelle, "org", "a.txt"), "Inhalt")
        File.WriteAllText(Path.Combine(tmp, "boese.txt"), "draussen")
        Dim Archiv As String = Path.Combine(tmp, "paket.zip")
        ' "..\boese.txt" lies beside the source folder, so its entry leaves any target folder.
        ZipCreate(Archiv, "", Quelle, New ArrayList From {"org\a.txt", "..\boese.txt"})
        ' ZipCreate must not leave a Form_Extract open behind it; the same is checked again after
        ' the failing calls at the end.
        Assert.Empty(Application.OpenForms.OfType(Of Form_Extract))
        ' ZipGetFiles gives the entries in the order they were added. The entry for org\a.txt is
        ' stored as web/a.txt with forward slashes, and the other keeps its leading ../.
        Assert.Equal({"web/a.txt", "../boese.txt"}, ZipGetFiles(Archiv, "").Cast(Of String))
        Dim Ziel As String = Path.Combine(tmp, "aus", "ziel")
        ' ZipExtract returns the number of files written. That number is 1 here, because the
        ' ../boese.txt entry would land in tmp/aus, outside Ziel, and the check below confirms it
        ' was not written there.
        Assert.Equal(1L, ZipExtract(Archiv, "", Ziel))
        Assert.Equal("Inhalt", File.ReadAllText(Path.Combine(Ziel, "web", "a.txt")))
        Assert.False(File.Exists(Path.Combine(tmp, "aus", "boese.txt")))
        ' A missing source file reaches the caller from both ways of building an archive.
        Dim Liste As New ArrayList From {"org\a.txt", "org\fehlt.txt"}
        ' The list names a file that does not exist. Both ways of building the archive must then
        ' raise FileNotFoundException, not return.
        Assert.Throws(Of FileNotFoundException)(Sub() ZipCreate(Archiv, "", Quelle, Liste))
        Assert.Throws(Of FileNotFoundException)(Sub() ZipCreateWithProgress(Archiv, "", Quelle, Liste))
        Assert.Empty(Application.OpenForms.OfType(Of Form_Extract))
    End Sub

    <Fact>
    Public Sub INIRegistrySchreibtLiestListetUndLoescht()
        ' HKLM lies in the run folder (MONO_REGISTRY_PATH, set by tests/run.sh).
        Dim Reg As New INIRegistry
        Dim HKLM As INIRegistry.ERegistryPossibleRoots = INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE
        Dim Schluessel As String = "SOFTWARE\BIMeasyWizardTest"
        ' Finally removes the key even when an assertion fails, so the next run's CreateKey starts
        ' with no leftover values.
        Try
            Assert.True(Reg.CreateKey(HKLM, Schluessel))
            Assert.True(Reg.CreateValue(HKLM, Schluessel, "Pfad", "C:\Daten"))
            ' The integer 3 comes back from QueryAllValues as the string "3". The names and values
            ' lists are filled in step, so a name's index finds its value.
            Assert.True(Reg.CreateValue(HKLM, Schluessel, "Anzahl", 3))
            Assert.Equal("C:\Daten", Reg.QueryValue(HKLM, Schluessel, "Pfad", ""))
            Dim Namen As New List(Of String), Werte As New List(Of String)
            Assert.True(Reg.QueryAllValues(HKLM, Schluessel, Namen, Werte))
            Assert.Equal("3", Werte(Namen.IndexOf("Anzahl")))
            ' Mono's registry gives subkey names in lower case.
            Assert.Contains("BIMeasyWizardTest", Reg.GetAllChildSubKeys(HKLM, "SOFTWARE"), StringComparer.OrdinalIgnoreCase)
            Assert.True(Reg.DeleteValue(HKLM, Schluessel, "Pfad"))
            ' Once the value is deleted, QueryValue returns the default it was given.
            Assert.Equal("fehlt", Reg.QueryValue(HKLM, Schluessel, "Pfad", "fehlt"))
            ' With True, DeleteKey removes the key itself, so DoesKeyExist then reports False.
            Assert.True(Reg.DeleteKey(HKLM, Schluessel, True))
            Assert.False(Reg.DoesKeyExist(HKLM, Schluessel))
        Finally
            If Reg.DoesKeyExist(HKLM, Schluessel) Then Reg.DeleteKey(HKLM, Schluessel, True)
        End Try
    End Sub

End Class
