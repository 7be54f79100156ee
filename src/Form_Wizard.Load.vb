' Sets up the wizard window when it loads: it fixes the window size, centres the window, scales
' fonts by a factor taken from Aufloesung, and places the footer buttons, the address labels and
' six page panels. Each panel from a2_Pan to a6_Pan copies the rectangle of a1_Pan, so all pages
' share one area to the right of the labels. The welcome, license and goodbye pages are filled
' from text resources that become one header group plus line items. Page a3 is built as grouped
' rows with path columns, folder icons and text boxes laid over particular rows, and pages a4 and
' a5 get column and progress bar layouts. Most positions are derived from controls placed earlier,
' so the order of steps matters, and the method ends by setting TabNr to 1 and calling
' Tabschaltung.
Partial Public Class Form_Wizard
    Inherits Form

#Region "Form_Wizard_Load"

    Private Sub Form_Wizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' With this in effect, any statement that raises a runtime error is skipped and loading
        ' goes on with the next one, so a failed step leaves its controls at their designer values
        ' instead of stopping the form.
        On Error Resume Next

        ' Two pixels more than the system scroll bar width is kept free in every
        ' single-text-column list below, so the column fits beside a vertical scroll bar.
        Dim ScrollWidth As Integer = SystemInformation.VerticalScrollBarWidth + 2

        Dim assemblyVersion As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName()
        Adr21.Text = assemblyVersion.Version.ToString
        Adr21.Tag = assemblyVersion.Version.Major + assemblyVersion.Version.Minor / 10 + assemblyVersion.Version.Build / 100

        ' auf Nemetschek Systems eingestellte Windowsregion
        If DezimalTrennZeichen = "" Then DezimalTrennZeichen = "."

        ' Skalierung
        Schriftgroesse = 1.0
        ' Aufloesung returns 0 when the DPI cannot be read, and 96 / 0 then gives Infinity instead
        ' of the preset 1.0. If it returns 120 the factor is 0.8, and a 9 point font becomes CInt(7.2) = 7.
        Schriftgroesse = 96 / Aufloesung()

        ' Maximum and minimum are set to the same size as the window, so the user cannot resize it
        ' and every layout value below can rely on a 720 x 560 window.
        Me.MaximumSize = New System.Drawing.Size(720, 560)
        Me.MinimumSize = New System.Drawing.Size(720, 560)
        Me.Size = New System.Drawing.Size(720, 560)

        ' Centres the window in the working area of the primary screen: on a 1366 x 728 working
        ' area this gives Left = (1366 - 720) / 2 = 323 and Top = (728 - 560) / 2 = 84.
        Me.Left = CInt((Screen.PrimaryScreen.WorkingArea.Width - Me.Size.Width) / 2)
        Me.Top = CInt((Screen.PrimaryScreen.WorkingArea.Height - Me.Size.Height) / 2)

        einlesen = True

        Me.BackColor = Color.White

        ' Moved far above the client area, so the focus text box stays on the form but is never seen.
        But_Fokus.Top = -1000

        ' Fonts are only replaced when the factor differs from 1.0, so at 96 DPI the designer
        ' fonts stay as they are, and the sizes are rounded by CInt: at 0.8 the sizes 8, 9 and 11
        ' become 6, 7 and 9.
        If Schriftgroesse <> 1.0 Then
            Me.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            But_Fokus.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse))
            FormHeader.Font = New Font("Microsoft Sans Serif", CInt(11 * Schriftgroesse))
        End If

        If Schriftgroesse <> 1.0 Then
            ' The footer fonts are set before the buttons are positioned, so the heights read in
            ' the positioning steps below are the ones for the new fonts.
            But_cancel.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            But_fore.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            But_back.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            But_help.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            But_Proxy.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            Info.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse), FontStyle.Bold)
        End If

        ' The button row is anchored to the bottom right corner of the client area with a margin
        ' of Rahmen; the cancel button is placed first and each further button is placed to the
        ' left of the one before it.
        But_cancel.Top = Me.ClientRectangle.Height - But_cancel.Height - Rahmen
        But_cancel.Left = Me.ClientRectangle.Width - But_cancel.Width - Rahmen

        But_fore.Top = But_cancel.Top
        But_fore.Left = But_cancel.Left - Rahmen - But_fore.Width

        But_back.Top = But_cancel.Top
        But_back.Left = But_fore.Left - Rahmen - But_fore.Width

        But_help.Top = But_cancel.Top
        But_help.Left = But_back.Left - Rahmen - But_help.Width

        But_Proxy.Top = But_cancel.Top
        But_Proxy.Left = But_help.Left - Rahmen - But_Proxy.Width

        ' Info lies on the same row as the buttons and reaches from the left edge of the proxy
        ' button to the right margin, with the height of the cancel button.
        Info.Left = But_Proxy.Left
        Info.Top = But_cancel.Top
        Info.Width = Me.ClientRectangle.Width - Info.Left - Rahmen
        Info.Height = But_cancel.Height

        If Schriftgroesse <> 1.0 Then
            Adr1.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse), FontStyle.Bold)
            Adr2.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse))
            Adr3.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse))
            Adr4.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse))
            Adr11.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse), FontStyle.Underline)
            Adr12.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse), FontStyle.Underline)
            Adr21.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse))
            Adr31.Font = New Font("Microsoft Sans Serif", CInt(8 * Schriftgroesse), FontStyle.Underline)
        End If

        FormClose.Top = 1
        ' Me.Width is used here rather than the client width, so the close control sits one pixel
        ' from the right edge of the whole window.
        FormClose.Left = Me.Width - 1 - FormClose.Width

        FormHeader.Top = 6
        FormHeader.Left = 2
        ' The header reaches from two pixels in to two pixels before the close control, and its
        ' text is centred in that width.
        FormHeader.Width = FormClose.Left - 2 - FormHeader.Left
        FormHeader.TextAlign = ContentAlignment.TopCenter
        FormHeader.Text = "GalmeFen | BIM-EASY " & ProgrammVersion
        Me.Text = FormHeader.Text

        Me.BackgroundImageLayout = ImageLayout.None
        Me.BackgroundImage = My.Resources.Res_Icons.HG

        ' The first label sits just below the header band of 11 * Rahmen + 2; at factor 1.0 the
        ' extra offset is 3, otherwise it is CInt(6 / factor), which at 0.8 is CInt(7.5) = 8
        ' because CInt rounds halves to the even number.
        If Schriftgroesse = 1.0 Then
            Adr1.Left = Rahmen
            Adr1.Top = 11 * Rahmen + 2 + CInt(3 * Schriftgroesse)
        Else
            Adr1.Left = Rahmen
            Adr1.Top = 11 * Rahmen + 2 + CInt(6 / Schriftgroesse)
        End If
        Adr2.Left = Rahmen
        ' Adr2 to Adr12 are stacked with no gap, each starting at the bottom of the one before it,
        ' so a change in a label height moves every label below it.
        Adr2.Top = Adr1.Top + Adr1.Height
        Adr3.Left = Rahmen
        Adr3.Top = Adr2.Top + Adr2.Height
        Adr4.Left = Rahmen
        Adr4.Top = Adr3.Top + Adr3.Height
        Adr11.Left = Rahmen
        Adr11.Top = Adr4.Top + Adr4.Height
        Adr12.Left = Rahmen
        Adr12.Top = Adr11.Top + Adr11.Height
        Adr21.Left = Rahmen
        ' The version label sits three margins above the button row, and Adr31 takes the button
        ' row itself, reaching from the left margin to one margin before the proxy button.
        Adr21.Top = But_cancel.Top - 3 * Rahmen
        Adr31.Left = Rahmen
        Adr31.Top = But_cancel.Top
        Adr31.Height = But_cancel.Height
        Adr31.Width = But_Proxy.Left - Rahmen - Rahmen

        a1_LV.DoubleBuffered(True)

        If Schriftgroesse <> 1.0 Then
        End If

        ' The page area starts at the same header band as the labels, lies to the right of Adr2
        ' plus five margins, and ends three margins above the button row: its height is client
        ' height - button height - 3 * Rahmen - top.
        a1_Pan.Top = 11 * Rahmen + 2
        a1_Pan.Left = Adr2.Width + 5 * Rahmen
        a1_Pan.Height = Me.ClientRectangle.Height - But_cancel.Height - 2 * Rahmen - Rahmen - a1_Pan.Top
        a1_Pan.Width = Me.ClientRectangle.Width - Rahmen - a1_Pan.Left

        a1_Pan.BackColor = Color.Transparent
        ' The list grows to the bottom of the panel from the top position set in the designer.
        a1_LV.Height = a1_Pan.Height - a1_LV.Top

        a1_LV.Columns.Add("Item", a1_LV.Width - ScrollWidth, HorizontalAlignment.Left)

        With a1_LV

            ' The resource text goes through ReplaceStrings and then TextToArray, which gets the
            ' list font and column width; element 0 becomes the group header and elements 1 and up
            ' become items named Info1, Info2 and so on.
            Dim Txt As String = ReplaceStrings(My.Resources.Res_Wizard.Wizard_txt, True, False)
            Dim Arr() As String = TextToArray(Txt, .Font, .Columns(0).Width)
            Dim GroupHead As New ListViewGroup(Arr(0).Trim, HorizontalAlignment.Left) With {.Name = "Welcome"}
            ' Embedded controls, groups and items are cleared first, so filling the list again
            ' does not leave earlier entries behind.
            .RemoveAllEmbeddedControls()
            .Groups.Clear()
            .Items.Clear()
            .Groups.Add(GroupHead)
            ' If the array holds only a header line, the loop does not run and the group stays
            ' empty.
            For i As Integer = 1 To UBound(Arr)
                Dim InfoItem As New ListViewItem
                With InfoItem
                    .Group = GroupHead
                    .Name = "Info" & i
                    .Text = Arr(i).Trim
                    .Tag = ""
                    .UseItemStyleForSubItems = False
                End With
                .Items.Add(InfoItem)
            Next

        End With

        '****************************

        a2_LV.DoubleBuffered(True)

        If Schriftgroesse <> 1.0 Then
            a2_LicFalse.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            a2_LicTrue.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
        End If

        ' Each further page copies the position, size and background of a1_Pan, so all pages cover
        ' the same rectangle and only a1_Pan's values need to change to move them all.
        a2_Pan.Top = a1_Pan.Top
        a2_Pan.Left = a1_Pan.Left
        a2_Pan.Height = a1_Pan.Height
        a2_Pan.Width = a1_Pan.Width
        a2_Pan.BackColor = a1_Pan.BackColor

        ' From the bottom up: a2_LicTrue sits one margin above the panel bottom, a2_LicFalse
        ' directly above it, the list ends two margins above a2_LicFalse, and the line a2_Linie
        ' runs along the list's lower edge.
        a2_LicTrue.Top = a2_Pan.Height - a2_LicTrue.Height - Rahmen
        a2_LicFalse.Top = a2_LicTrue.Top - a2_LicFalse.Height
        a2_LV.Height = a2_LicFalse.Top - Rahmen - Rahmen - a2_LV.Top
        a2_Linie.Top = a2_LV.Top + a2_LV.Height

        a2_LV.Columns.Add("Item", a2_LV.Width - ScrollWidth, HorizontalAlignment.Left)

        With a2_LV

            ' Built like the welcome page, with the license text and a group named License.
            Dim Txt As String = ReplaceStrings(My.Resources.Res_Wizard.License_txt, True, False)
            Dim Arr() As String = TextToArray(Txt, .Font, .Columns(0).Width)

            Dim GroupHead As New ListViewGroup(Arr(0).Trim, HorizontalAlignment.Left) With {.Name = "License"}

            .RemoveAllEmbeddedControls()
            .Groups.Clear()
            .Items.Clear()
            .Groups.Add(GroupHead)

            For i As Integer = 1 To UBound(Arr)
                Dim InfoItem As New ListViewItem
                With InfoItem
                    .Group = GroupHead
                    .Name = "Info" & i
                    .Text = Arr(i).Trim
                    .Tag = ""
                    .UseItemStyleForSubItems = False
                End With
                .Items.Add(InfoItem)
            Next

        End With

        '****************************

        a3_LV.DoubleBuffered(True)

        If Schriftgroesse <> 1.0 Then
            a3_SN.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            a3_FC.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
        End If

        a3_Pan.Top = a1_Pan.Top
        a3_Pan.Left = a1_Pan.Left
        a3_Pan.Height = a1_Pan.Height
        a3_Pan.Width = a1_Pan.Width
        a3_Pan.BackColor = a1_Pan.BackColor

        ' The list reaches down to the bottom of the panel; its three columns are label, a 16
        ' pixel icon column and the path.
        a3_LV.Height = a3_Pan.Height - a3_LV.Top

        a3_LV.Columns.Add("Beschreibung", 200, HorizontalAlignment.Left)
        a3_LV.Columns.Add("Icon", 16, HorizontalAlignment.Left)
        ' The path column takes the remaining width. The 200 and 16 pixel columns, one pixel per
        ' column already added and the scroll allowance are subtracted: with a width of 500 and
        ' ScrollWidth 19 this is 500 - 200 - 16 - 2 - 19 = 263.
        a3_LV.Columns.Add("Pfad", a3_LV.Width - a3_LV.Columns(0).Width - a3_LV.Columns(1).Width - a3_LV.Columns.Count - ScrollWidth, HorizontalAlignment.Left)

        ' Three groups are added in display order: the first has Allpl_Version in its header, the
        ' second gets LG_Version appended only when that value is not empty, and the third is
        ' named after ProduktName.
        Dim ItemGroupAllplan As New ListViewGroup("Nemetschek Allplan (" & Allpl_Version & ")", HorizontalAlignment.Left) With {.Name = "Allplan"}
        Dim ItemGroupLG As New ListViewGroup("syrora ListenGenerator | AttributEditor", HorizontalAlignment.Left) With {.Name = "LG"}
        If LG_Version <> "" Then
            ItemGroupLG.Header = "syrora ListenGenerator | AttributEditor (" & LG_Version & ")"
        End If
        Dim ItemGroupPro As New ListViewGroup(ProduktName & " Lizenz", HorizontalAlignment.Left) With {.Name = "Lizenz"}

        a3_LV.Groups.Add(ItemGroupAllplan)
        a3_LV.Groups.Add(ItemGroupLG)
        a3_LV.Groups.Add(ItemGroupPro)

        ' Item, SubIcon and SubPfad are reused for each row; each embedded icon takes its path
        ' from SubPfad right after its own row is built.
        Dim Item As ListViewItem
        Dim SubIcon, SubPfad As ListViewItem.ListViewSubItem

        '----------------------------------------------------- a3_Pan Programmordner

        Item = New ListViewItem
        With Item
            .Group = ItemGroupAllplan
            .Name = "z01"
            .Text = "Programmordner"
            .Tag = ""
            .UseItemStyleForSubItems = False
            ' Each path row has an empty subitem in column 1, which an embedded picture covers,
            ' and a path subitem in column 2.
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Tag = ""
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            ' The full path is kept in the Tag, while the visible text is the result of
            ' PathShorten for the width of column 2.
            SubPfad.Tag = Allpl_PathProgram & "\PRG"
            SubPfad.Text = PathShorten(Allpl_PathProgram & "\PRG", a3_LV.Columns(2).Width, a3_LV.Font, LabelSize, 20)
        End With
        a3_LV.Items.Add(Item)
        ' The picture's Tag carries the same full path, so a3_Folder_MouseClick can read it from
        ' the sender and the tooltip shows the whole path.
        Dim OrdnerIcon As System.Windows.Forms.PictureBox = New PictureBox With {.Tag = SubPfad.Tag}
        OrdnerIcon.Image = My.Resources.Res_Icons.dir1
        ' The arguments are column 1 and the row index, which must match the row's position in the
        ' list: z01 is row 0, z02 row 1, z03 row 2, and z06 to z09 are rows 5 to 8 because z04 and
        ' z05 come before them, so inserting a row earlier shifts every index that follows.
        a3_LV.AddEmbeddedControl(OrdnerIcon, 1, 0)
        AddHandler OrdnerIcon.MouseClick, AddressOf a3_Folder_MouseClick
        ToolTip1.SetToolTip(OrdnerIcon, SubPfad.Tag.ToString)

        '----------------------------------------------------- a3_Pan Datenordner

        Item = New ListViewItem
        With Item
            .Group = ItemGroupAllplan
            .Name = "z02"
            .Text = "Allgemeine Programmdaten"
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Tag = ""
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Tag = Allpl_PathProgramData
            SubPfad.Text = PathShorten(Allpl_PathProgramData, a3_LV.Columns(2).Width, a3_LV.Font, LabelSize, 20)
        End With
        a3_LV.Items.Add(Item)
        OrdnerIcon = New PictureBox With {.Tag = SubPfad.Tag}
        OrdnerIcon.Image = My.Resources.Res_Icons.dir1
        a3_LV.AddEmbeddedControl(OrdnerIcon, 1, 1)
        AddHandler OrdnerIcon.MouseClick, AddressOf a3_Folder_MouseClick
        ToolTip1.SetToolTip(OrdnerIcon, SubPfad.Tag.ToString)

        '----------------------------------------------------- a3_Pan Ablageordner

        Item = New ListViewItem
        With Item
            .Group = ItemGroupAllplan
            .Name = "z03"
            .Text = "Zentraler Dateiablageordner"
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Tag = ""
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")

            ' Built like the rows above, with the path taken from Allpl_PathNet.
            SubPfad.Tag = Allpl_PathNet
            SubPfad.Text = PathShorten(Allpl_PathNet, a3_LV.Columns(2).Width, a3_LV.Font, LabelSize, 20)
        End With
        a3_LV.Items.Add(Item)
        OrdnerIcon = New PictureBox With {.Tag = SubPfad.Tag}
        OrdnerIcon.Image = My.Resources.Res_Icons.dir1
        a3_LV.AddEmbeddedControl(OrdnerIcon, 1, 2)
        AddHandler OrdnerIcon.MouseClick, AddressOf a3_Folder_MouseClick
        ToolTip1.SetToolTip(OrdnerIcon, SubPfad.Tag.ToString)

        '----------------------------------------------------- a3_Pan Workgroupmanager

        Item = New ListViewItem
        With Item
            .Group = ItemGroupAllplan
            .Name = "z04"
            .Text = "Workgroupmanager"
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Tag = ""
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            ' This row has no path and no icon; its text is Ja (ausgecheckt) when both workgroup
            ' flags are True, Ja when only Allpl_Workgroup is True, and Nein otherwise.
            SubPfad.Tag = ""
            If Allpl_Workgroup = True Then
                If Allpl_WorkgroupCheckedOut = True Then
                    SubPfad.Text = "Ja (ausgecheckt)"
                Else
                    SubPfad.Text = "Ja"
                End If
            Else
                SubPfad.Text = "Nein"
            End If
        End With
        a3_LV.Items.Add(Item)

        '----------------------------------------------------- a3_Pan Leerzeile

        Item = New ListViewItem
        ' An empty row with no subitems, used as a spacer that ends the first group.
        With Item
            .Group = ItemGroupAllplan
            .Name = "z05"
            .Text = ""
            .Tag = ""
            .UseItemStyleForSubItems = False
        End With
        a3_LV.Items.Add(Item)

        '----------------------------------------------------- a3_Pan LG

        Item = New ListViewItem
        With Item
            .Group = ItemGroupLG
            .Name = "z06"
            .Text = "Programmordner"
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Tag = ""
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Tag = LG_PRG
            SubPfad.Text = PathShorten(LG_PRG, a3_LV.Columns(2).Width, a3_LV.Font, LabelSize, 20)
        End With
        a3_LV.Items.Add(Item)

        ' For these rows the icon is added only when the path is not empty, so an empty path shows
        ' no clickable folder icon.
        If LG_PRG <> "" Then
            OrdnerIcon = New PictureBox With {.Tag = SubPfad.Tag}
            OrdnerIcon.Image = My.Resources.Res_Icons.dir1
            a3_LV.AddEmbeddedControl(OrdnerIcon, 1, 5)
            AddHandler OrdnerIcon.MouseClick, AddressOf a3_Folder_MouseClick
            ToolTip1.SetToolTip(OrdnerIcon, SubPfad.Tag.ToString)
        End If

        '----------------------------------------------------- a3_LV LG VorlagenOrdner

        Item = New ListViewItem
        With Item
            .Group = ItemGroupLG
            .Name = "z07"
            .Text = "Vorlagenordner"
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Tag = ""
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Tag = LG_DATA
            SubPfad.Text = PathShorten(LG_DATA, a3_LV.Columns(2).Width, a3_LV.Font, LabelSize, 20)
        End With
        a3_LV.Items.Add(Item)

        If LG_DATA <> "" Then
            OrdnerIcon = New PictureBox With {.Tag = SubPfad.Tag}
            OrdnerIcon.Image = My.Resources.Res_Icons.dir1
            a3_LV.AddEmbeddedControl(OrdnerIcon, 1, 6)
            AddHandler OrdnerIcon.MouseClick, AddressOf a3_Folder_MouseClick
            ToolTip1.SetToolTip(OrdnerIcon, SubPfad.Tag.ToString)
        End If

        '----------------------------------------------------- a3_LV AttributEditor

        Item = New ListViewItem
        With Item
            .Group = ItemGroupLG
            .Name = "z08"
            .Text = "AttributEditor Daten"
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Tag = ""
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Tag = LG_AE
            SubPfad.Text = PathShorten(LG_AE, a3_LV.Columns(2).Width, a3_LV.Font, LabelSize, 20)
        End With
        a3_LV.Items.Add(Item)

        If LG_AE <> "" Then
            OrdnerIcon = New PictureBox With {.Tag = SubPfad.Tag}
            OrdnerIcon.Image = My.Resources.Res_Icons.dir1
            a3_LV.AddEmbeddedControl(OrdnerIcon, 1, 7)
            AddHandler OrdnerIcon.MouseClick, AddressOf a3_Folder_MouseClick
            ToolTip1.SetToolTip(OrdnerIcon, SubPfad.Tag.ToString)
        End If

        '----------------------------------------------------- a3_LV Schnittstellen

        Item = New ListViewItem
        With Item
            .Group = ItemGroupLG
            .Name = "z09"
            .Text = "AttributEditor Schnittstellen"
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Tag = ""
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Tag = LG_GAEB
            SubPfad.Text = PathShorten(LG_GAEB, a3_LV.Columns(2).Width, a3_LV.Font, LabelSize, 20)
        End With
        a3_LV.Items.Add(Item)

        If LG_GAEB <> "" Then
            OrdnerIcon = New PictureBox With {.Tag = SubPfad.Tag}
            OrdnerIcon.Image = My.Resources.Res_Icons.dir1
            a3_LV.AddEmbeddedControl(OrdnerIcon, 1, 8)
            AddHandler OrdnerIcon.MouseClick, AddressOf a3_Folder_MouseClick
            ToolTip1.SetToolTip(OrdnerIcon, SubPfad.Tag.ToString)
        End If

        ' When LG_PRG is empty, a3_LGweb is laid over the path column from the top of row z06 to
        ' the bottom of row z09, covering the four rows of that group; this only works because
        ' those rows were added just before.
        If LG_PRG = "" Then

            a3_LGweb.Text = "Webseite für Informationen und" & vbNewLine & "Softwaredownload aufrufen" & vbNewLine & "[Testversion/Vollversion]"
            a3_LGweb.Top = a3_LV.Items("z06").Bounds.Top
            a3_LGweb.Left = a3_LV.Left + a3_LV.Columns(0).Width + a3_LV.Columns(1).Width
            a3_LGweb.Width = a3_LV.Columns(2).Width
            a3_LGweb.Height = a3_LV.Items("z09").Bounds.Bottom - a3_LGweb.Top
            a3_LGweb.Visible = True

        End If

        Item = New ListViewItem
        With Item
            .Group = ItemGroupLG
            .Name = "z10"
            .Text = ""
            .Tag = ""
            .UseItemStyleForSubItems = False
        End With
        a3_LV.Items.Add(Item)

        '----------------------------------------------------- a3_Pan Kundennummer ...

        Item = New ListViewItem
        With Item
            .Group = ItemGroupPro
            .Name = "z11"
            .Text = "Kundennummer"
            .Tag = ""
            .UseItemStyleForSubItems = False
        End With
        a3_LV.Items.Add(Item)

        ' The serial number box is placed over the path column of the row just added, reading that
        ' row's bounds, so it has to come right after the row is added; the +3 shifts it past the
        ' column borders, and the background is one pixel taller than the box.
        a3_SN_HG.Left = a3_LV.Columns(0).Width + a3_LV.Columns(1).Width + 3
        a3_SN_HG.Top = a3_LV.Items(a3_LV.Items.Count - 1).Bounds.Top
        a3_SN_HG.Width = a3_LV.Columns(2).Width
        a3_SN_HG.Height = a3_SN.Height + 1
        a3_SN.Width = a3_SN_HG.Width

        '----------------------------------------------------- a3_Pan Aktivierungscode ...

        Item = New ListViewItem
        With Item
            .Group = ItemGroupPro
            .Name = "z12"
            .Text = "Aktivierungscode"
            .Tag = ""
            .UseItemStyleForSubItems = False
        End With
        a3_LV.Items.Add(Item)

        a3_FC_HG.Left = a3_LV.Columns(0).Width + a3_LV.Columns(1).Width + 3
        a3_FC_HG.Top = a3_LV.Items(a3_LV.Items.Count - 1).Bounds.Top
        a3_FC_HG.Width = a3_LV.Columns(2).Width
        a3_FC_HG.Height = a3_FC.Height + 1
        ' The code box is made narrower by its own height, leaving a square at the right end of
        ' a3_FC_HG for PWDview, which gets that square's size and position.
        a3_FC.Width = a3_FC_HG.Width - a3_FC.Height
        PWDview.Top = 0
        PWDview.Left = a3_FC_HG.Width - a3_FC.Height
        PWDview.Width = a3_FC.Height
        PWDview.Height = a3_FC.Height

        '----------------------------------------------------- a3_Pan Registriernummer

        Item = New ListViewItem
        With Item
            .Group = ItemGroupPro
            .Name = "z13"
            .Text = ""
            .Tag = ""
            .UseItemStyleForSubItems = False
            ' Rows z13 to z16 are added with empty text and empty subitems.
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Text = ""
        End With
        a3_LV.Items.Add(Item)

        '----------------------------------------------------- a3_Pan Keys

        Item = New ListViewItem
        With Item
            .Group = ItemGroupPro
            .Name = "z14"
            .Text = ""
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Text = ""
            ' A bold font on a single subitem only shows because UseItemStyleForSubItems is False
            ' for this item; with True, the item's own font would be used for all its cells.
            SubPfad.Font = New Font(SubPfad.Font, FontStyle.Bold)
        End With
        a3_LV.Items.Add(Item)

        '----------------------------------------------------- a3_Pan Hardwarekey

        Item = New ListViewItem
        With Item
            .Group = ItemGroupPro
            .Name = "z15"
            .Text = ""
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Text = ""
            SubPfad.Font = New Font(SubPfad.Font, FontStyle.Bold)
        End With
        a3_LV.Items.Add(Item)

        '----------------------------------------------------- a3_Pan Softwarekey

        Item = New ListViewItem
        With Item
            .Group = ItemGroupPro
            .Name = "z16"
            .Text = ""
            .Tag = ""
            .UseItemStyleForSubItems = False
            SubIcon = .SubItems.Add(.Name & "_Icon")
            SubIcon.Text = ""
            SubPfad = .SubItems.Add(.Name & "_Path")
            SubPfad.Text = ""
            SubPfad.Font = New Font(SubPfad.Font, FontStyle.Bold)
        End With
        a3_LV.Items.Add(Item)

        '****************************

        a4_LV.DoubleBuffered(True)

        If Schriftgroesse <> 1.0 Then
            a4_Download.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            a4_Summe.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
        End If

        a4_Pan.Top = a1_Pan.Top
        a4_Pan.Left = a1_Pan.Left
        a4_Pan.Height = a1_Pan.Height
        a4_Pan.Width = a1_Pan.Width
        a4_Pan.BackColor = a1_Pan.BackColor

        ' A4_Changer is a full-height strip as wide as a scroll bar along the panel's right edge.
        A4_Changer.BackColor = a1_Pan.BackColor
        A4_Changer.Top = 0
        A4_Changer.Height = a4_Pan.Height
        A4_Changer.Width = SystemInformation.VerticalScrollBarWidth
        A4_Changer.Left = a4_Pan.Width - A4_Changer.Width

        ' The line sits 35 pixels above the panel bottom, leaving that band for the download label
        ' and progress bar, and the list ends at the line.
        a4_Linie.Top = a4_Pan.Height - 35
        a4_LV.Height = a4_Linie.Top - a4_LV.Top

        a4_LV.Tag = ""
        a4_LV.Columns.Add("Icon1", 16, HorizontalAlignment.Left)
        ' The description column starts at 10 pixels and is resized once all columns exist, taking
        ' the remaining width: list width - 16 - 60 - 60 - 18 - 18 - 90 - 30, which for a 500
        ' pixel list is 208.
        a4_LV.Columns.Add("Beschreibung", 10, HorizontalAlignment.Left)
        a4_LV.Columns.Add("VersionLOC", 60, HorizontalAlignment.Right)
        a4_LV.Columns.Add("VersioWEB", 60, HorizontalAlignment.Right)
        a4_LV.Columns.Add("Icon2", 18, HorizontalAlignment.Left)
        a4_LV.Columns.Add("Icon3", 18, HorizontalAlignment.Left)
        a4_LV.Columns.Add("Download", 90, HorizontalAlignment.Right)
        a4_LV.Columns(1).Width = a4_LV.Width - 16 - 60 - 60 - 18 - 18 - 90 - 30

        a4_Download.Left = 16
        a4_Download.Top = a4_Linie.Top + 5
        ' The download label spans from 16 pixels up to the end of the web version column: for a
        ' 500 pixel list its width is 328, so it ends at 344, and a4_Summe starts 36 pixels
        ' further at 380, where the download column begins, with a width of 500 - 380 - 34 = 86.
        a4_Download.Width = a4_LV.Width - 16 - 18 - 18 - 90 - 30
        a4_Summe.Left = a4_Download.Left + a4_Download.Width + 18 + 18
        ' Centres a4_Summe on the download label: with heights 23 and 13 the offset is CInt(10 /
        ' 2) = 5.
        a4_Summe.Top = CInt((a4_Download.Height - a4_Summe.Height) / 2) + a4_Download.Top
        a4_Summe.Width = a4_LV.Width - a4_Summe.Left - 30 - 4

        a4_Summe.Text = ""

        ' The overall progress bar lies over a4_Summe, inset two pixels from its top and bottom
        ' and four pixels wider; with a maximum of 100 its values act as percentages.
        A4_PBgesamt.Left = a4_Summe.Left
        A4_PBgesamt.Top = a4_Summe.Top + 2
        A4_PBgesamt.Height = a4_Summe.Height - 4
        A4_PBgesamt.Width = a4_Summe.Width + 4
        A4_PBgesamt.maximumValue = 100.0F
        A4_PBgesamt.colorAverage = Specialcolor
        A4_PBgesamt.colorValue = Specialcolor

        '****************************

        A5_error.DoubleBuffered(True)

        If Schriftgroesse <> 1.0 Then
            LabelSize.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            A5_MainLabel.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            A5_SubLabel.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            A5_Kopieren.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
            A5_Stoppen.Font = New Font("Microsoft Sans Serif", CInt(9 * Schriftgroesse))
        End If

        '----------------------------------------------------- a5_Pan x

        a5_Pan.Top = a1_Pan.Top
        ' Page a5 is laid out top to bottom: main label, main progress bar, a gap of one bar
        ' height, sub label and sub bar, a gap of two bar heights, the copy and stop buttons, then
        ' the error list.
        a5_Pan.Left = a1_Pan.Left
        a5_Pan.Height = a1_Pan.Height
        a5_Pan.Width = a1_Pan.Width
        a5_Pan.BackColor = a1_Pan.BackColor

        A5_MainLabel.Top = 30
        A5_MainLabel.Left = 0
        A5_MainLabel.Width = a5_Pan.Width - 10
        ' Both labels take their height from LabelSize, whose font is also scaled in the step
        ' above.
        A5_MainLabel.Height = LabelSize.Height

        a5_Main.Top = A5_MainLabel.Top + A5_MainLabel.Height
        a5_Main.Left = A5_MainLabel.Left
        a5_Main.Width = A5_MainLabel.Width

        A5_SubLabel.Top = a5_Main.Top + a5_Main.Height + a5_Main.Height
        A5_SubLabel.Left = A5_MainLabel.Left
        A5_SubLabel.Width = A5_MainLabel.Width
        A5_SubLabel.Height = LabelSize.Height

        a5_Sub.Top = A5_SubLabel.Top + A5_SubLabel.Height
        a5_Sub.Left = A5_MainLabel.Left
        a5_Sub.Width = A5_MainLabel.Width

        A5_Kopieren.Top = a5_Sub.Top + a5_Sub.Height + a5_Sub.Height + a5_Sub.Height
        A5_Kopieren.Left = A5_MainLabel.Left
        A5_Kopieren.Width = 200
        ' A5_Stoppen gets the exact position and size of A5_Kopieren, so the two share one place.
        A5_Stoppen.Top = A5_Kopieren.Top
        A5_Stoppen.Left = A5_Kopieren.Left
        A5_Stoppen.Width = A5_Kopieren.Width

        ' The error list starts two bar heights below the buttons and reaches to the panel bottom,
        ' ten pixels narrower than the panel.
        A5_error.Top = A5_Kopieren.Top + A5_Kopieren.Height + a5_Sub.Height + a5_Sub.Height
        A5_error.Left = 0
        A5_error.Width = a5_Pan.Width - 10
        A5_error.Height = a5_Pan.Height - A5_error.Top

        A5_error.Columns.Add("Item", 120, HorizontalAlignment.Left)
        ' The file column takes the rest of the width after the 120 pixel item column, one pixel
        ' for the single column already added and the scroll allowance: a 500 pixel list with
        ' ScrollWidth 19 gives 500 - 120 - 1 - 19 = 360.
        A5_error.Columns.Add("File", A5_error.Width - A5_error.Columns(0).Width - A5_error.Columns.Count - ScrollWidth, HorizontalAlignment.Left)

        ' Both progress bars are reset, start at 0 and get a maximum of 100 before any copying is
        ' shown.
        a5_Main.Reset()
        a5_Main.AddValue(0)
        a5_Main.maximumValue = 100.0F
        a5_Sub.Reset()
        a5_Sub.AddValue(0)
        a5_Sub.maximumValue = 100.0F
        A5_MainLabel.Text = ""
        A5_MainLabel.Tag = ""
        A5_SubLabel.Text = ""
        A5_SubLabel.Tag = "Kopiere"

        '****************************

        a6_LV.DoubleBuffered(True)

        If Schriftgroesse <> 1.0 Then
        End If

        '----------------------------------------------------- a6_LV x

        a6_Pan.Top = a1_Pan.Top
        a6_Pan.Left = a1_Pan.Left
        a6_Pan.Height = a1_Pan.Height
        a6_Pan.Width = a1_Pan.Width
        a6_Pan.BackColor = a1_Pan.BackColor

        ' Built like the welcome page, with the goodbye text and a group named GoodBye.
        a6_LV.Height = a6_Pan.Height - a6_LV.Top

        a6_LV.Columns.Add("Item", a6_LV.Width - ScrollWidth, HorizontalAlignment.Left)

        With a6_LV

            Dim Txt As String = ReplaceStrings(My.Resources.Res_Wizard.GoodBye_txt, True, False)
            Dim Arr() As String = TextToArray(Txt, .Font, .Columns(0).Width)
            Dim GroupHead As New ListViewGroup(Arr(0).Trim, HorizontalAlignment.Left) With {.Name = "GoodBye"}

            .RemoveAllEmbeddedControls()
            .Groups.Clear()
            .Items.Clear()
            .Groups.Add(GroupHead)

            For i As Integer = 1 To UBound(Arr)
                Dim InfoItem As New ListViewItem
                With InfoItem
                    .Group = GroupHead
                    .Name = "Info" & i
                    .Text = Arr(i).Trim
                    .Tag = ""
                    .UseItemStyleForSubItems = False
                End With
                .Items.Add(InfoItem)
            Next

        End With

        ' Runs only after every page has been laid out and filled, with TabNr set to 1 before
        ' Tabschaltung is called.
        TabNr = 1
        Tabschaltung()

    End Sub

#End Region

End Class
