''' <summary>
''' Opening the wizard must show page 1 with its welcome text filled in and the back button
''' disabled, and TextToArray must wrap text to a given column width. The second test walks page 2,
''' where weiter follows the licence radio buttons and zurück returns to page 1. Each test starts
''' from Neu and disposes its wizard in Finally.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartOeffnetSeite1MitWillkommenstext()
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
            ' The program name and version must appear, and no % sign may remain, so the welcome
            ' text has been filled in.
            Assert.DoesNotContain("%", Text)
            ' A text without a final line break keeps its last line; a word wider than the column
            ' is cut where it stops fitting. The calls run aside, so that one that never returns
            ' fails the test instead of holding it.
            Dim Breite As Integer = TextRenderer.MeasureText("Donau", w.a1_LV.Font).Width
            Dim Zeilen As String()() = {Nothing, Nothing}
            Dim Lauf As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                Sub()
                    Zeilen(0) = CType(Aufruf(w, "TextToArray", "Kurz", w.a1_LV.Font, Breite), String())
                    Zeilen(1) = CType(Aufruf(w, "TextToArray", "Donaudampfschifffahrt fuhr", w.a1_LV.Font, Breite), String())
                End Sub)
            Assert.True(Lauf.Wait(20000))
            Assert.Equal({"Kurz"}, Zeilen(0))
            ' Dropping spaces must give back every letter in order. More than three lines shows
            ' the long word itself was cut, not just split from "fuhr".
            Assert.Equal("Donaudampfschifffahrtfuhr", String.Join("", Zeilen(1)).Replace(" ", ""))
            Assert.True(Zeilen(1).Length > 3)
            ' PfadeLesen, called by Neu, must have found the program path together with its Prg
            ' folder.
            Assert.True(Allpl_PathProgram <> "" AndAlso Directory.Exists(Allpl_PathProgram & "/Prg"))
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub LizenzbedingungenSchaltenWeiter()
        Neu()
        Dim w As Form_Wizard = WizardZeigen()
        Try
            ' weiter leads from page 1 to page 2, where it stays disabled until the licence is
            ' accepted.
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
