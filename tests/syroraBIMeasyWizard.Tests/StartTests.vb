Public Class StartTests

    <Fact>
    Public Sub J1_J2_StartOeffnetSeite1MitWillkommenstext()
        Neu()
        Dim w As Form_Wizard = WizardZeigen()
        Try
            Assert.True(w.Visible)
            Assert.True(w.a1_Pan.Visible)
            Assert.False(w.a2_Pan.Visible)
            Assert.False(w.But_back.Enabled)
            Dim Text As String = w.a1_LV.Groups(0).Header & " " & String.Join(" ", w.a1_LV.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Assert.Contains(ProgrammName, Text)
            Assert.Contains("Allplan " & ProgrammVersion, Text)
            Assert.DoesNotContain("%", Text)
            Assert.True(Allpl_PathProgram <> "" AndAlso Directory.Exists(Allpl_PathProgram & "/Prg"))
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub J3_LizenzbedingungenSchaltenWeiter()
        Neu()
        Dim w As Form_Wizard = WizardZeigen()
        Try
            w.But_fore.PerformClick()
            Assert.True(w.a2_Pan.Visible)
            Assert.False(w.But_fore.Enabled)
            w.a2_LicTrue.Checked = True
            Assert.True(w.But_fore.Enabled)
            w.a2_LicFalse.Checked = True
            Assert.False(w.But_fore.Enabled)
            w.But_back.PerformClick()
            Assert.True(w.a1_Pan.Visible)
        Finally
            w.Dispose()
        End Try
    End Sub

End Class
