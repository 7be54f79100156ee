''' <summary>
''' The controls over the lists' cells (ListViewEmbeddedControls.ListViewEx) and the
''' package toggle on page 4 that rests on them.
''' </summary>
Public Class ControlTests

    ''' <summary>
    ''' Page 4 of a shown wizard with rows as PaketeEinlesen makes them, without the server: one row
    ''' per state tag, its picture in column 0 and 2000 bytes in the size column 6.
    ''' </summary>
    Private Function Seite4(ByVal ParamArray Tags() As String) As Form_Wizard
        Neu()
        LicOK = True : LicInfo(0) = "K1000"
        Dim w As Form_Wizard = WizardZeigen()
        FeldSetzen(w, "TabNr", 4)
        w.a1_Pan.Visible = False
        w.a4_Pan.Visible = True
        w.a4_LV.Visible = True
        For i As Integer = 0 To Tags.Length - 1
            Dim Item As New ListViewItem With {.UseItemStyleForSubItems = False, .Tag = "web01" & Format(i, "00") & ".zip"}
            For s As Integer = 1 To 5 : Item.SubItems.Add("Paket " & i) : Next
            Item.SubItems.Add("0,01 MB").Tag = 2000
            w.a4_LV.Items.Add(Item)
            w.a4_LV.AddEmbeddedControl(New PictureBox With {.Tag = Tags(i)}, 0, i)
        Next
        Application.DoEvents()
        Return w
    End Function

    ''' <summary>
    ''' The cell under the middle of a control, found by the list's own hit test: "row,column".
    ''' </summary>
    Private Function Zelle(ByVal lv As ListView, ByVal c As Control) As String
        Dim h As ListViewHitTestInfo = lv.HitTest(c.Left + c.Width \ 2, c.Top + c.Height \ 2)
        Return h.Item.Index & "," & h.Item.SubItems.IndexOf(h.SubItem)
    End Function

    Private Sub Klick(ByVal w As Form_Wizard, ByVal Zeile As Integer)
        Dim r As Drawing.Rectangle = w.a4_LV.Items(Zeile).Bounds
        Aufruf(w.a4_LV, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, w.a4_LV.Columns(0).Width + 5, r.Top + r.Height \ 2, 0))
    End Sub

    <Fact>
    Public Sub ListViewEx_SteuerelementBleibtUeberSeinerZelle()
        Dim w As Form_Wizard = Seite4(Enumerable.Repeat("akt_of", 40).ToArray)
        Try
            Dim lv As ListViewEmbeddedControls.ListViewEx = w.a4_LV
            Dim Balken As New ProgressBarEX
            lv.AddEmbeddedControl(Balken, 6, 39)
            Assert.Same(Balken, lv.GetEmbeddedControl(6, 39))
            Assert.Equal("0,0", Zelle(lv, lv.GetEmbeddedControl(0, 0)))
            ' Scrolling moves the rows (under Mono through the list's own scroll bars).
            lv.Items(39).EnsureVisible()
            Application.DoEvents()
            Assert.True(lv.Items(0).Bounds.Top < 0)
            Assert.Equal("39,6", Zelle(lv, Balken))
            lv.Columns(1).Width -= 50
            Application.DoEvents()
            Assert.Equal("39,6", Zelle(lv, Balken))
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ListViewEx_EntfernenLaesstKeinSteuerelementZurueck()
        Dim w As Form_Wizard = Seite4("akt_on", "akt_of", "akt_of")
        Try
            Dim lv As ListViewEmbeddedControls.ListViewEx = w.a4_LV
            Dim Bild As Control = lv.GetEmbeddedControl(0, 1)
            lv.RemoveEmbeddedControl(Bild)
            Assert.Null(lv.GetEmbeddedControl(0, 1))
            Assert.NotNull(lv.GetEmbeddedControl(0, 2))
            Assert.False(lv.Controls.Contains(Bild))
            lv.RemoveAllEmbeddedControls()
            Assert.Null(lv.GetEmbeddedControl(0, 0))
            Assert.Null(lv.GetEmbeddedControl(0, 2))
            Assert.Empty(lv.Controls.OfType(Of PictureBox))
        Finally
            w.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub KlickSchaltetPaketUmUndUebergehtGesperrte()
        Dim w As Form_Wizard = Seite4("akt_of", "lic_of", "pas_of")
        Try
            Klick(w, 0)
            Assert.Equal("akt_on", CStr(w.a4_LV.GetEmbeddedControl(0, 0).Tag))
            ' SummeBerechnen ran: the package is to be downloaded.
            Assert.True(w.a4_Download.Visible)
            Assert.Equal(2000L, CLng(w.a4_Summe.Tag))
            Klick(w, 1)
            Klick(w, 2)
            Assert.Equal("lic_of", CStr(w.a4_LV.GetEmbeddedControl(0, 1).Tag))
            Assert.Equal("pas_of", CStr(w.a4_LV.GetEmbeddedControl(0, 2).Tag))
            Klick(w, 0)
            Assert.Equal("akt_of", CStr(w.a4_LV.GetEmbeddedControl(0, 0).Tag))
            Assert.False(w.a4_Download.Visible)
            Assert.False(w.But_fore.Enabled)
        Finally
            w.Dispose()
        End Try
    End Sub

End Class
