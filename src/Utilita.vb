' A maintenance window for the data files. It can delete stored monthly income and expense files
' (all years, one year, or one month of a year), back up and restore every archive's data folder
' to or from a chosen folder, and upload every archive's XML files over FTP. It also opens a
' categorisation dialog and exports the data to a spreadsheet. Load builds the controls on a
' row/column grid, and ConfiguraOggetti then fixes their pixel positions. Backup, restore, upload
' and export each walk the archive list. They set ConfigurazioniSoftware.CurrentArchiveID to each
' archive before reading PercorsoFilesDB, then put the saved ID back.
Option Strict On
Option Explicit On 
Imports Configurazioni
Imports Configurazioni.MyApplication
Imports Configurazioni.MyForm
Imports Configurazioni.MyFormControls
Imports Configurazioni.TipoMovimentoClass
Imports Configurazioni.GenericListClass
Imports Configurazioni.GlobalClass
Imports System.IO

''' <summary>
''' The form reads every setting, language string, path and option through ConfigurazioniSoftware,
''' so that property must be set before the form is shown.
''' </summary>
Public Class Utilita
    Inherits Configurazioni.MyForm

#Region " Proprietà aggiuntive della Form "

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>
    ''' Load reads this property, and so does every handler, with no check for Nothing. It is also
    ''' handed on to GestioneArchivi and to every helper object the handlers create, so all of them
    ''' share one configuration instance.
    ''' </summary>
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

#End Region

#Region " Oggetti e Variabili Form "

    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    ''' <summary>
    ''' This field is not ReadOnly because the upload handler replaces it with a new instance to
    ''' reconnect between archives.
    ''' </summary>
    Private FunzioniWeb As New FunzioniComuni.GestioneWeb
    ''' <summary>
    ''' These controls are created with the form but get their grid positions and parents only in
    ''' Load. The panel group (check box, month combo, year box, OK) chooses what btnOK deletes.
    ''' </summary>
    Private ReadOnly lblBilanciAll As New MyLabel(1)
    Private ReadOnly lblBilanciAnno As New MyLabel(1)
    Private ReadOnly lblBilanciMese As New MyLabel(1)
    Private ReadOnly panelBilanci As New MyPanel
    Private ReadOnly chkBilanciAll As New MyCheckBox
    Private ReadOnly txtBilanciAnno As New MyNumericBox
    Private ReadOnly cmbBilanciMese As New MyComboBox(1)
    Private ReadOnly btnCategorizza As New MyButton(1)
    Private ReadOnly btnBackup As New MyButton(1)
    Private ReadOnly btnRestore As New MyButton(1)
    Private ReadOnly btnInvioArchivio As New MyButton(1)
    Private ReadOnly btnExportComplete As New MyButton(1)
    Private ReadOnly btnOK As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)
    ''' <summary>
    ''' Backup and restore use this archive manager. The upload and export handlers declare their
    ''' own local Archivi with the same name, which hides this field inside them.
    ''' </summary>
    Private ReadOnly GestioneArchivi As New Archivi
    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton

#End Region


#Region " Evento Load "

    ''' <summary>
    ''' Handlers are attached here, not with Handles, because the controls are created in code. Each
    ''' control's PosizioneRiga is set from the control above it, so the rows form a chain: panel,
    ''' then backup, restore, categorise, upload, export, cancel.
    ''' </summary>
    Private Sub Utilita_Load(sender As Object, e As EventArgs) Handles Me.Load

        AddHandler chkBilanciAll.CheckedChanged, AddressOf chkBilanciAll_CheckedChanged
        AddHandler btnCategorizza.Click, AddressOf btnCategorizza_Click
        AddHandler btnBackup.Click, AddressOf btnBackup_Click
        AddHandler btnRestore.Click, AddressOf btnRestore_Click
        AddHandler btnInvioArchivio.Click, AddressOf btnInvioArchivio_Click
        AddHandler btnExportComplete.Click, AddressOf btnExportComplete_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while controls are added and laid out, and is shown again only
        ' after ConfiguraOggetti has sized it.
        Visible = False

        With ConfigurazioniSoftware
            ' *************************
            ' *  Impostazione oggetti STANDARD della finestra
            ' *************************
            .DefinizioneObjStd(Me, "")
            MyBase.Text = ConfigurazioniSoftware.DescrizioniInLingua(730) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(1) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"
        End With

        ' The archive manager gets the shared configuration here, before any click handler can
        ' call its Load.
        GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware

        ' *************************
        ' *  Toolbar STANDARD
        ' *************************
        tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(3) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Buttons.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
        MyBase.Controls.Add(tlbStandard)

        ' *************************
        ' *  OGGETTI
        ' *************************

        panelBilanci.PosizioneRiga = 1
        MyBase.Controls.Add(panelBilanci)
        With chkBilanciAll
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            panelBilanci.Controls.Add(chkBilanciAll)
        End With
        With lblBilanciAll
            .IndiceDescrizione = 732
            .PosizioneRiga = chkBilanciAll.PosizioneRiga
            panelBilanci.Controls.Add(lblBilanciAll)
        End With

        With lblBilanciMese
            .IndiceDescrizione = 709
            ' The month and year selectors share the row below the check box, laid out left to
            ' right as month label, month combo, year label, year box.
            .PosizioneRiga = chkBilanciAll.PosizioneRiga + 1
            .PosizioneColonna = chkBilanciAll.PosizioneColonna
            panelBilanci.Controls.Add(lblBilanciMese)
        End With

        With cmbBilanciMese
            .PosizioneRiga = lblBilanciMese.PosizioneRiga
            .PosizioneColonna = lblBilanciMese.PosizioneColonna + 1
            .DropDownStyle = ComboBoxStyle.DropDownList
            panelBilanci.Controls.Add(cmbBilanciMese)
            With .Items
                ' The first entry has ID 0 and stands for the whole year; btnOK treats any ID of 0
                ' as no month chosen. btnOK casts the selected item to GenericListClass, so the
                ' GlobalMesi entries added after it are expected to be of that type.
                Dim item As New GenericListClass
                item.ID = 0
                item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(734)
                .Add(item)
                For Each MeseItem In ConfigurazioniSoftware.GlobalMesi
                    .Add(MeseItem)
                Next
            End With
            .ValueMember = "ID"
            .DisplayMember = "Descrizione"
            ' Index 0 selects the whole-year entry, so a fresh form targets an entire year.
            .SelectedIndex = 0
        End With

        With lblBilanciAnno
            .IndiceDescrizione = 711
            .PosizioneRiga = lblBilanciMese.PosizioneRiga
            .PosizioneColonna = cmbBilanciMese.PosizioneColonna + 1
            panelBilanci.Controls.Add(lblBilanciAnno)
        End With

        With txtBilanciAnno
            .PosizioneRiga = lblBilanciAnno.PosizioneRiga
            .PosizioneColonna = lblBilanciAnno.PosizioneColonna + 1
            .Definisci_Limiti(9999, 2000, 0)
            ' The year box starts empty; ConfiguraOggetti fills in the current year once the
            ' layout is done.
            .Text = String.Empty
            panelBilanci.Controls.Add(txtBilanciAnno)
        End With

        With btnOK
            .IndiceDescrizione = 19
            .PosizioneRiga = lblBilanciAnno.PosizioneRiga + 1
            panelBilanci.Controls.Add(btnOK)
        End With

        With btnBackup
            .IndiceDescrizione = 801
            ' The backup button takes the first form row under the panel, and each following
            ' button takes the row under the one before.
            .PosizioneRiga = panelBilanci.PosizioneRiga + 1
            MyBase.Controls.Add(btnBackup)
        End With

        With btnRestore
            .IndiceDescrizione = 802
            .PosizioneRiga = btnBackup.PosizioneRiga + 1
            MyBase.Controls.Add(btnRestore)
        End With



        With btnCategorizza
            .IndiceDescrizione = 834
            .PosizioneRiga = btnRestore.PosizioneRiga + 1
            MyBase.Controls.Add(btnCategorizza)
        End With

        With btnInvioArchivio
            .IndiceDescrizione = 733
            .PosizioneRiga = btnCategorizza.PosizioneRiga + 1
            MyBase.Controls.Add(btnInvioArchivio)
        End With

        With btnExportComplete
            .Text = "Esportazione completa archivi"
            .PosizioneRiga = btnInvioArchivio.PosizioneRiga + 1
            ' The export button stays hidden but still holds its grid row, so the cancel button,
            ' placed one row below it, leaves that row empty.
            .Visible = False
            MyBase.Controls.Add(btnExportComplete)
        End With

        With btnAnnulla
            .IndiceDescrizione = 9
            .PosizioneRiga = btnExportComplete.PosizioneRiga + 1
            MyBase.Controls.Add(btnAnnulla)
        End With

        ' This call must come after every control has been added, because it reads widths and tops
        ' that the standard configuration has just assigned.
        ConfiguraOggetti()

        Visible = True

    End Sub

#End Region

#Region " Eventi KeyPress e KeyDown "
    ''' <summary>
    ''' Enter is turned into Tab, so pressing Enter moves focus to the next control instead of
    ''' triggering a button.
    ''' </summary>
    Private Sub Utilita_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then
            SendKeys.Send(ChrW(Keys.Tab))
        End If
    End Sub
    Private Sub Utilita_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' The help topic is chosen by language: only the exact value "ITALIANO" opens the Italian
        ' topic, and any other language opens the English one. The toolbar button does the same.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Eliminazione Archivi")
            Else
                ConfigurazioniSoftware.Help_Avvia("Delete File")
            End If
        End If
    End Sub
#End Region

#Region " Evento FormClosing e Disposed "

    Private Sub Utilita_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The form is disposed as soon as closing starts, whether it was closed by the cancel
        ' button, the upload handler or the window frame.
        Dispose()
    End Sub
    Private Sub Utilita_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed

    End Sub

#End Region

#Region " Funzioni generiche "

    ''' <summary>
    ''' The standard configuration runs first and sets control sizes and tops. Left edges and the
    ''' form size are then derived from them, with every fixed margin scaled by the screen factors.
    ''' With a factor of 1, a panel width of 300 and a cancel width of 80: panel left is 10, cancel
    ''' left is 10 + 300 − 80 = 230, and the form width is 230 + 80 + 20 = 330.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' *************************
        ' *  Imposto la Form
        ' *************************
        lblBilanciAll.Left = CInt(chkBilanciAll.Left + chkBilanciAll.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        txtBilanciAnno.Text = CStr(Now.Date.Year)
        panelBilanci.Left = CInt(10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        ' The buttons below the panel all copy the backup button's width and left edge, so they
        ' line up as one column as wide as the panel.
        btnBackup.Width = panelBilanci.Width
        btnBackup.Left = panelBilanci.Left
        btnRestore.Width = btnBackup.Width
        btnCategorizza.Width = btnBackup.Width
        btnInvioArchivio.Width = btnBackup.Width
        btnExportComplete.Width = btnBackup.Width
        btnRestore.Left = btnBackup.Left
        btnCategorizza.Left = btnBackup.Left
        btnInvioArchivio.Left = btnBackup.Left
        btnExportComplete.Left = btnBackup.Left
        btnAnnulla.Left = panelBilanci.Left + panelBilanci.Width - btnAnnulla.Width
        ' btnOK is a child of the panel, so it is centred in panel coordinates. A panel width of
        ' 300 and a button width of 80 give a left edge of 110.
        btnOK.Left = CInt((panelBilanci.Width - btnOK.Width) / 2)

        Width = CInt(btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        Height = CInt(btnAnnulla.Top + btnAnnulla.Height + 45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
        ' The toolbar tooltip is right-aligned to the form's final width, so it must be set after
        ' Width.
        tlbStandard.ToolTip.Left = Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height
        CenterToScreen()

    End Sub

#End Region

#Region " Evento Click per arrestare operazioni "

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

#End Region

#Region " Eventi CheckedChanged sulle CheckBox delle Proprietà dei Bilanci da Cancellare "

    ''' <summary>
    ''' Checking "all" clears and disables the year and month selectors, because that deletion
    ''' ignores them. Unchecking restores the current year. In both cases the month goes back to the
    ''' whole-year entry.
    ''' </summary>
    Private Sub chkBilanciAll_CheckedChanged(sender As Object, e As EventArgs)
        If chkBilanciAll.Checked Then
            txtBilanciAnno.Text = String.Empty
            txtBilanciAnno.Enabled = False
            cmbBilanciMese.Enabled = False
        Else
            txtBilanciAnno.Text = CStr(Now.Date.Year)
            txtBilanciAnno.Enabled = True
            cmbBilanciMese.Enabled = True
        End If
        cmbBilanciMese.SelectedIndex = 0
    End Sub

#End Region

#Region " Evento Click sulla barra dei Menu STANDARD) "

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            ConfigurazioniSoftware.Help_Avvia("Eliminazione Archivi")
        Else
            ConfigurazioniSoftware.Help_Avvia("Delete File")
        End If
    End Sub

#End Region

#Region " Eventi Click Pulsanti "

    ''' <summary>
    ''' Deletes balance files after two Yes/No confirmations, both defaulting to No. The scope
    ''' follows the controls. With the check box set, every matching file in every subfolder is
    ''' deleted. With a month chosen, only that month of the typed year is deleted. With month ID 0,
    ''' all months of that year are deleted. Recurring entries loaded from the files being deleted
    ''' are first removed from the "used" tables, so those tables stay in step with the data.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        Dim messaggio As String = ConfigurazioniSoftware.DescrizioniInLingua(145) & System.Environment.NewLine & System.Environment.NewLine
        ' The month ID is read before the branches because both the message text and the deletion
        ' step depend on whether it is greater than zero.
        Dim bilancioMese As Integer = CType(cmbBilanciMese.SelectedItem, GenericListClass).ID
        If chkBilanciAll.Checked = True Then
            messaggio += ConfigurazioniSoftware.DescrizioniInLingua(146)
        ElseIf txtBilanciAnno.Enabled Then
            messaggio += ConfigurazioniSoftware.DescrizioniInLingua(147)
            If bilancioMese > 0 Then
                messaggio += " (" & ConfigurazioniSoftware.DescrizioniInLingua(148) & ": " & cmbBilanciMese.Text & " - " & txtBilanciAnno.Text & ")"
            Else
                messaggio += " (" & ConfigurazioniSoftware.DescrizioniInLingua(149) & ": " & txtBilanciAnno.Text & ")"
            End If
        End If
        messaggio += System.Environment.NewLine
        messaggio += System.Environment.NewLine
        messaggio += ConfigurazioniSoftware.DescrizioniInLingua(150)

        ' A Yes/No box has no Cancel answer, so "not No" goes ahead only on Yes.
        If MessageBox.Show(messaggio, ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.No Then
            If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(151) & System.Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(152), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.No Then

                Cursor = Cursors.WaitCursor

                Dim Spese As New Spese
                Dim Entrate As New Entrate
                Spese.ConfigurazioniSoftware = ConfigurazioniSoftware
                Entrate.ConfigurazioniSoftware = ConfigurazioniSoftware

                Dim SpeseUtilizzate As New SpeseUtilizzate
                Dim EntrateUtilizzate As New EntrateUtilizzate
                SpeseUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
                EntrateUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware

                ' This works only inside the current archive's PercorsoFilesDB, because
                ' CurrentArchiveID is not changed here. Names are compared in upper case, so
                ' "gestioneSpese 01.xml" is matched too.
                If chkBilanciAll.Checked Then
                    For Each DirEntry As String In Directory.GetDirectories(ConfigurazioniSoftware.PercorsoFilesDB)
                        For Each FileEntry As String In Directory.GetFiles(DirEntry)
                            If Path.GetFileName(FileEntry).ToUpper.StartsWith("GESTIONEENTRATE") OrElse Path.GetFileName(FileEntry).ToUpper.StartsWith("GESTIONESPESE") Then
                                FunzioniFiles.File.Delete(FileEntry)
                            End If
                        Next
                        ' GetFiles counts only files, so a year folder holding other files is
                        ' kept. Only folders left with no files are removed.
                        If My.Computer.FileSystem.GetFiles(DirEntry).Count = 0 Then
                            FunzioniFiles.Directory.Delete(DirEntry)
                        End If
                    Next
                    ' Deleting everything also removes both "used" table files, since no stored
                    ' entry is left for them to refer to.
                    FunzioniFiles.File.Delete(SpeseUtilizzate.FileArchivio)
                    FunzioniFiles.File.Delete(EntrateUtilizzate.FileArchivio)
                ElseIf txtBilanciAnno.Enabled AndAlso FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & txtBilanciAnno.Text) Then
                    If bilancioMese > 0 Then
                        ' The month's entries are loaded before their file is deleted, because
                        ' RemoveRicorrenza needs them to clear matching rows from the used table.
                        ' The same month and year are passed for both pairs of arguments.
                        Dim entList As List(Of EntrataClass) = Entrate.Load(bilancioMese, Integer.Parse(txtBilanciAnno.Text), bilancioMese, Integer.Parse(txtBilanciAnno.Text), True, False)
                        EntrateUtilizzate.LoadTable()
                        EntrateUtilizzate.RemoveRicorrenza(entList)
                        EntrateUtilizzate.SaveTable()
                        ' The month number is given a leading zero and cut to two characters, so
                        ' month 3 gives "GestioneEntrate 03.xml" and month 12 gives
                        ' "GestioneEntrate 12.xml". This is the layout the export parses.
                        Dim FileXml As String = ConfigurazioniSoftware.PercorsoFilesDB & txtBilanciAnno.Text & "\GestioneEntrate " & FunzioniStringhe.Stringa_Destra("0" & bilancioMese, 2) & ".xml"
                        FunzioniFiles.File.Delete(FileXml)

                        Dim speList As List(Of SpesaClass) = Spese.Load(bilancioMese, Integer.Parse(txtBilanciAnno.Text), bilancioMese, Integer.Parse(txtBilanciAnno.Text), True, False, True)
                        SpeseUtilizzate.LoadTable()
                        SpeseUtilizzate.RemoveRicorrenza(speList)
                        SpeseUtilizzate.SaveTable()
                        FileXml = ConfigurazioniSoftware.PercorsoFilesDB & txtBilanciAnno.Text & "\GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & bilancioMese, 2) & ".xml"
                        FunzioniFiles.File.Delete(FileXml)
                    Else
                        ' For a whole year the two used tables are loaded once, updated month by
                        ' month, and saved once after the loop, rather than saved twelve times.
                        Dim FileXml As String
                        EntrateUtilizzate.LoadTable()
                        SpeseUtilizzate.LoadTable()
                        ' The loop runs once for each entry in GlobalMesi, so with twelve months
                        ' it covers 1 to 12.
                        For mese As Integer = 1 To ConfigurazioniSoftware.GlobalMesi.Count
                            Dim entList As List(Of EntrataClass) = Entrate.Load(mese, Integer.Parse(txtBilanciAnno.Text), mese, Integer.Parse(txtBilanciAnno.Text), True, False)
                            EntrateUtilizzate.RemoveRicorrenza(entList)
                            FileXml = ConfigurazioniSoftware.PercorsoFilesDB & txtBilanciAnno.Text & "\GestioneEntrate " & FunzioniStringhe.Stringa_Destra("0" & mese.ToString, 2) & ".xml"
                            FunzioniFiles.File.Delete(FileXml)

                            Dim speList As List(Of SpesaClass) = Spese.Load(mese, Integer.Parse(txtBilanciAnno.Text), mese, Integer.Parse(txtBilanciAnno.Text), True, False, True)
                            SpeseUtilizzate.RemoveRicorrenza(speList)
                            FileXml = ConfigurazioniSoftware.PercorsoFilesDB & txtBilanciAnno.Text & "\GestioneSpese " & FunzioniStringhe.Stringa_Destra("0" & mese.ToString, 2) & ".xml"
                            FunzioniFiles.File.Delete(FileXml)
                        Next
                        EntrateUtilizzate.SaveTable()
                        SpeseUtilizzate.SaveTable()
                    End If

                    ' This runs after either branch, so the year folder is removed once its last
                    ' file is gone.
                    If My.Computer.FileSystem.GetFiles(ConfigurazioniSoftware.PercorsoFilesDB & txtBilanciAnno.Text).Count = 0 Then
                        FunzioniFiles.Directory.Delete(ConfigurazioniSoftware.PercorsoFilesDB & txtBilanciAnno.Text)
                    End If
                End If

                ' Unchecking returns the form to its default state. If the box was checked, the
                ' CheckedChanged handler runs and re-enables the selectors with the current year.
                chkBilanciAll.Checked = False

                Cursor = Cursors.Default
            End If
        End If
    End Sub

    ''' <summary>
    ''' A backup lives in a subfolder named after NomeSoftware inside the chosen folder. If that
    ''' subfolder already exists, the user is asked whether to delete it. Answering No leaves it in
    ''' place, so the existence test fails, an error message appears and nothing is copied. Each
    ''' archive's data folder is copied to "Dati" for ID 0 or to "Dati" plus its ID otherwise, so
    ''' archive 2 goes to "Dati2". The archive list file is copied alongside.
    ''' </summary>
    Private Sub btnBackup_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor
        Dim fbDialog As New System.Windows.Forms.FolderBrowserDialog
        With fbDialog
            .Description = ConfigurazioniSoftware.DescrizioniInLingua(803)
            ' The dialog opens at the last backup path only if that path is set and still exists;
            ' otherwise it uses its own default.
            If ConfigurazioniSoftware.CurrentOptions.PercorsoBackup.Length > 0 AndAlso FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.PercorsoBackup) Then
                .SelectedPath = ConfigurazioniSoftware.CurrentOptions.PercorsoBackup
            End If
            If .ShowDialog() = DialogResult.OK AndAlso .SelectedPath.Length > 0 Then
                Dim cartellaSelezionata As String = .SelectedPath & "\" & ConfigurazioniSoftware.Constants.Application.NomeSoftware
                If FunzioniFiles.Directory.TestaEsistenza(cartellaSelezionata) Then
                    If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(171) & System.Environment.NewLine & System.Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(172), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                        FunzioniFiles.Directory.Delete(cartellaSelezionata)
                    End If
                End If
                If Not FunzioniFiles.Directory.TestaEsistenza(cartellaSelezionata) Then
                    Dim ActID As Integer = ConfigurazioniSoftware.CurrentArchiveID
                    For Each Archivio As ArchivioClass In GestioneArchivi.Load(True, False)
                        ConfigurazioniSoftware.CurrentArchiveID = Archivio.ID
                        Dim DirDati As String = cartellaSelezionata & "\Dati"
                        If Archivio.ID <> 0 Then
                            DirDati &= Archivio.ID.ToString
                        End If
                        FunzioniFiles.Directory.Copy(ConfigurazioniSoftware.PercorsoFilesDB, DirDati)
                    Next
                    If FunzioniFiles.File.TestaEsistenza(GestioneArchivi.FileArchivio) Then
                        ' The archive list file is copied under its plain NomeXml name, the same
                        ' name the restore handler looks for.
                        File.Copy(GestioneArchivi.FileArchivio, cartellaSelezionata & "\" & GestioneArchivi.NomeXml, True)
                    End If
                    ConfigurazioniSoftware.CurrentArchiveID = ActID
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(173), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ConfigurazioniSoftware.CurrentOptions.DataUltimoBackup = Date.Now
                    ' The chosen parent folder is stored, not the NomeSoftware subfolder, so the
                    ' next backup rebuilds the same subfolder and the restore dialog starts where
                    ' the backup went.
                    ConfigurazioniSoftware.CurrentOptions.PercorsoBackup = .SelectedPath
                    ConfigurazioniSoftware.CurrentOptions.Save()
                Else
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(174), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End With
        fbDialog.Dispose()
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Restore accepts either the folder chosen for backup or the NomeSoftware folder inside it. If
    ''' that subfolder exists, it is used.
    ''' </summary>
    Private Sub btnRestore_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor

        Dim fbDialog As New System.Windows.Forms.FolderBrowserDialog
        With fbDialog
            .Description = ConfigurazioniSoftware.DescrizioniInLingua(804)
            If ConfigurazioniSoftware.CurrentOptions.PercorsoBackup.Length > 0 AndAlso FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.PercorsoBackup) Then
                .SelectedPath = ConfigurazioniSoftware.CurrentOptions.PercorsoBackup
            End If
            If .ShowDialog() = DialogResult.OK AndAlso .SelectedPath.Length > 0 Then
                Dim cartellaSelezionata As String = .SelectedPath
                If FunzioniFiles.Directory.TestaEsistenza(cartellaSelezionata & "\" & ConfigurazioniSoftware.Constants.Application.NomeSoftware) Then
                    cartellaSelezionata &= "\" & ConfigurazioniSoftware.Constants.Application.NomeSoftware
                End If
                If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(175), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    ' The archive list is restored before the loop, so GestioneArchivi.Load then
                    ' walks the archives recorded in the backup rather than the ones present
                    ' before.
                    If FunzioniFiles.File.TestaEsistenza(cartellaSelezionata & "\" & GestioneArchivi.NomeXml) Then
                        File.Copy(cartellaSelezionata & "\" & GestioneArchivi.NomeXml, GestioneArchivi.FileArchivio, True)
                    End If
                    Dim ActID As Integer = ConfigurazioniSoftware.CurrentArchiveID
                    For Each Archivio As ArchivioClass In GestioneArchivi.Load(True, False)
                        ConfigurazioniSoftware.CurrentArchiveID = Archivio.ID
                        Dim DirDati As String = cartellaSelezionata & "\Dati"
                        If Archivio.ID <> 0 Then
                            DirDati &= Archivio.ID.ToString
                        End If
                        ' Each archive's data folder is emptied and then refilled from the backup.
                        ' For archive ID 3 the source is "Dati3" in the chosen folder; for ID 0 it
                        ' is just "Dati". An archive with no folder in the backup is left as it is.
                        If FunzioniFiles.Directory.TestaEsistenza(DirDati) Then
                            FunzioniFiles.Directory.Delete(ConfigurazioniSoftware.PercorsoFilesDB)
                            FunzioniFiles.Directory.Copy(DirDati, ConfigurazioniSoftware.PercorsoFilesDB)
                        End If
                    Next
                    ConfigurazioniSoftware.CurrentArchiveID = ActID
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(176), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(177), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End With
        fbDialog.Dispose()
        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Uploads the archives over FTP after a warning whose default answer is No. The remote folder
    ''' name comes from the user's mail through Mail_to_String, or is "trialuser" when there is no
    ''' user data. FindFreePath then picks a free path under ArchiviPath for it. The "*.xml" files
    ''' of each archive go to "dati" for ID 0 or "dati" plus the ID otherwise. The first failed
    ''' upload stops the loop and marks the operation as failed.
    ''' </summary>
    Private Sub btnInvioArchivio_Click(sender As Object, e As EventArgs)
        Dim Messaggio As String = "Procedendo con l’operazione, verranno inviati, al supporto tecnico di Quasavan, gli archivi per essere testati. Quasavan si impegna a trattare gli archivi secondo le Normative vigenti e a NON conservare gli stessi una volta ritenute risolte le problematiche tecniche oggetto della segnalazione." & System.Environment.NewLine &
                                  "In nessun caso Quasavan, i suoi collaboratori e Rivenditori potranno essere ritenuti responsabili per danni di qualsiasi tipo (inclusi danni al sistema, perdita di dati, accessi, benefici o altri vantaggi economici) sorti, o connessi in qualsiasi modo, con questo servizio." & System.Environment.NewLine & System.Environment.NewLine &
                                  "Se ha qualche dubbio sull'identità, abilità tecnica o altro aspetto riguardante la nostra Società, non proceda con l’operazione!" & System.Environment.NewLine & System.Environment.NewLine &
                                  "Vuole quindi procedere con l'operazione?"
        If MessageBox.Show(Messaggio, ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.No Then
            ' If the site check fails, only the connection error is shown and the form stays open.
            ' Once the check passes, the form is hidden, and it is closed at the end whether or
            ' not the FTP connection opened.
            If FunzioniWeb.WebSiteIsAvailable Then
                Visible = False
                Dim sito As String
                If ConfigurazioniSoftware.CurrentUser.HasData Then
                    sito = FunzioniStringhe.Mail_to_String(ConfigurazioniSoftware.CurrentUser.Mail)
                Else
                    sito = "trialuser"
                End If

                If FunzioniWeb.ApriFtp("ftp.supporto.example", "FTP_USER", "FTP_PASSWORD", 21217) Then
                    Dim WaitingForm As New Configurazioni.Waiting
                    WaitingForm.ConfigurazioniSoftware = ConfigurazioniSoftware
                    ' The waiting window runs on its own thread, so it can keep drawing while this
                    ' thread blocks on the uploads.
                    Dim wt As New Threading.Thread(AddressOf WaitingForm.WaitingStart)
                    WaitingForm.LastExecutionProgress.Add(60)
                    WaitingForm.OperationsInProgress.Add(ConfigurazioniSoftware.DescrizioniInLingua(894))
                    wt.Start()

                    Dim Successo As Boolean = True

                    ' Every archive of one upload shares this base folder, each under its own
                    ' "dati" subfolder.
                    Dim dati As String = ConfigurazioniSoftware.Constants.Site.ArchiviPath & "/" & FunzioniWeb.Directory.FindFreePath(ConfigurazioniSoftware.Constants.Site.ArchiviPath, sito)

                    Dim GestioneArchivi As New Archivi
                    GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware
                    Dim ActID As Integer = ConfigurazioniSoftware.CurrentArchiveID
                    For Each Archivio As ArchivioClass In GestioneArchivi.Load(True, False)
                        ConfigurazioniSoftware.CurrentArchiveID = Archivio.ID
                        Dim DirDati As String = dati & "/dati"
                        If Archivio.ID <> 0 Then
                            DirDati &= Archivio.ID.ToString.Trim()
                            ' Reconnect FTP
                            FunzioniWeb.Close()
                            FunzioniWeb = New FunzioniComuni.GestioneWeb
                            FunzioniWeb.ApriFtp("ftp.supporto.example", "FTP_USER", "FTP_PASSWORD", 21217)
                        End If
                        ' The local folder is read after CurrentArchiveID has been switched, so
                        ' each pass uploads a different archive's files.
                        If Not FunzioniWeb.Directory.Upload(ConfigurazioniSoftware.PercorsoFilesDB, $"{DirDati}/", "*.xml", False) Then
                            Successo = False
                            Exit For
                        End If
                    Next
                    ConfigurazioniSoftware.CurrentArchiveID = ActID

                    FunzioniWeb.Close()

                    ' NextStep tells the waiting window to finish. The empty loop then holds this
                    ' thread until the waiting thread has ended, so the result message appears
                    ' only after that window is gone.
                    WaitingForm.NextStep()

                    Do
                    Loop While wt.IsAlive

                    ' True vuol dire successo, quindi avviso l'utente che l'invio è stato eseguito
                    If Successo Then
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(153), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(154), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    FunzioniWeb.Close()

                End If

                Close()
            Else
                With ConfigurazioniSoftware.Constants.Messages
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(.Connessione), ConfigurazioniSoftware.DescrizioniInLingua(.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' The categorisation dialog is modal and shares the same configuration. The wait cursor stays
    ''' on until it closes.
    ''' </summary>
    Private Sub btnCategorizza_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor
        Dim Categorizzazione As New Categorizzazione
        Categorizzazione.ConfigurazioniSoftware = ConfigurazioniSoftware
        Categorizzazione.ShowDialog()
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Builds one worksheet per archive, named after the archive's description, on a zero-based
    ''' grid. Columns 1 to 8 list the configured expense movements. Income entries go in columns 12
    ''' to 16. Expense entries take those columns shifted by 9, so 21 to 25, with the code in 26 and
    ''' the estimate in 27. Row 0 holds the headers of all three blocks, and each block uses its own
    ''' row counter so the blocks grow independently.
    ''' </summary>
    Private Sub btnExportComplete_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor
        Dim GestioneArchivi As New Archivi
        GestioneArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware
        Dim Entrate As New Entrate
        Entrate.ConfigurazioniSoftware = ConfigurazioniSoftware
        Dim Spese As New Spese
        Spese.ConfigurazioniSoftware = ConfigurazioniSoftware

        Dim Workbook As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook
        Dim ws As SpreadsheetGear.IWorksheet
        Dim sheetIndex As Integer = 0
        Dim EntColID As Integer = 11 + 1
        Dim EntDesID As Integer = EntColID + 1
        Dim EntCatID As Integer = EntDesID + 1
        Dim EntConID As Integer = EntCatID + 1
        Dim EntIncID As Integer = EntConID + 1
        Dim SpeColsOffSet As Integer = 9

        Dim ActID As Integer = ConfigurazioniSoftware.CurrentArchiveID
        For Each Archivio As ArchivioClass In GestioneArchivi.Load(True, False)
            ConfigurazioniSoftware.CurrentArchiveID = Archivio.ID
            sheetIndex += 1
            ' The workbook's existing sheets are reused first, by zero-based position, and a new
            ' sheet is added only once sheetIndex passes the current count.
            If sheetIndex > Workbook.Worksheets.Count Then
                ws = Workbook.Worksheets.Add()
            Else
                ws = Workbook.Worksheets(sheetIndex - 1)
            End If
            Dim EntRow As Integer = 0
            Dim SpeRow As Integer = 0
            With ws
                .Name = Archivio.Descrizione

                Dim MovConfigura As New MovimentiConfigura
                MovConfigura.ConfigurazioniSoftware = ConfigurazioniSoftware

                Dim RowIndex As Integer = 0
                .Cells(RowIndex, 1).Value = "Codice"
                .Cells(RowIndex, 2).Value = "Descrizione"
                .Cells(RowIndex, 3).Value = "Importo"
                .Cells(RowIndex, 4).Value = "DataInizio"
                .Cells(RowIndex, 5).Value = "DataFineSeleziona"
                .Cells(RowIndex, 6).Value = "RipetiOgniTipo"
                .Cells(RowIndex, 7).Value = "RipetiOgni"
                .Cells(RowIndex, 8).Value = "DataFine"
                RowIndex += 1
                ' Only expense-type configured movements are listed; the empty second argument is
                ' passed as is.
                For Each Movimento As MovimentoConfiguratoClass In MovConfigura.Load(TipoMovimentoClass.Spesa, "")
                    .Cells(RowIndex, 1).Value = Movimento.Codice
                    .Cells(RowIndex, 2).Value = Movimento.Descrizione
                    .Cells(RowIndex, 3).Value = Movimento.Importo
                    .Cells(RowIndex, 4).Value = Movimento.DataInizio
                    ' A DataFineSeleziona of exactly 1 is written as "Yes"; any other value is
                    ' written as "No".
                    If Movimento.DataFineSeleziona = 1 Then
                        .Cells(RowIndex, 5).Value = "Yes"
                    Else
                        .Cells(RowIndex, 5).Value = "No"
                    End If
                    .Cells(RowIndex, 6).Value = Movimento.RipetiOgniTipo
                    .Cells(RowIndex, 7).Value = Movimento.RipetiOgni
                    ' Date.MinValue means the movement has no end date, so the cell is left blank.
                    ' Other dates are written as year-MM-dd, so month 3 and day 5 end in "-03-05".
                    If Movimento.DataFine <> Date.MinValue Then
                        .Cells(RowIndex, 8).Value = Movimento.DataFine.Year.ToString.Trim & "-" & Movimento.DataFine.Month.ToString.Trim.PadLeft(2, "0"c) & "-" & Movimento.DataFine.Day.ToString.Trim.PadLeft(2, "0"c)
                    End If
                    RowIndex += 1
                Next

                .Cells(EntRow, EntColID).Value = "Entata Data"
                .Cells(EntRow, EntDesID).Value = "Entrata Descrizione"
                .Cells(EntRow, EntCatID).Value = "Entrata Categoria"
                .Cells(EntRow, EntConID).Value = "Entrata Consuntivo"
                .Cells(EntRow, EntIncID).Value = "Entrata Incassata"
                EntRow += 1
                .Cells(SpeRow, EntColID + SpeColsOffSet).Value = "Spesa Data"
                .Cells(SpeRow, EntDesID + SpeColsOffSet).Value = "Spesa Descrizione"
                .Cells(SpeRow, EntCatID + SpeColsOffSet).Value = "Spesa Categoria"
                .Cells(SpeRow, EntConID + SpeColsOffSet).Value = "Spesa Consuntivo"
                .Cells(SpeRow, EntIncID + SpeColsOffSet).Value = "Spesa Pagata"
                .Cells(SpeRow, EntIncID + SpeColsOffSet + 1).Value = "Spesa Codice Config"
                .Cells(SpeRow, EntIncID + SpeColsOffSet + 2).Value = "Spesa Preventivo"
                SpeRow += 1
                For Each cartella As String In Directory.GetDirectories(ConfigurazioniSoftware.PercorsoFilesDB)
                    ' InStrRev is 1-based and Substring is 0-based, so the position of the last
                    ' path separator, the one GetDirectories joins with, is exactly where the
                    ' folder name starts. For "/Db/15", InStrRev gives 4 and Substring(4) gives
                    ' "15". Only folders with a numeric name are read as years.
                    If IsNumeric(cartella.Substring(InStrRev(cartella, Path.DirectorySeparatorChar))) Then
                        ' A year folder's number becomes the year of every entry loaded from its
                        ' files.
                        Dim Year As Integer = CInt(cartella.Substring(InStrRev(cartella, Path.DirectorySeparatorChar)))
                        For Each fileDati As String In Directory.GetFiles(cartella)
                            If Path.GetFileName(fileDati).ToUpper.StartsWith("GESTIONEENTRATE") Then
                                ' "GestioneEntrate " is 16 characters long, so the month digits
                                ' start at index 16: "GestioneEntrate 07.xml" gives "07", which
                                ' becomes 7.
                                Dim Month As Integer = CInt(Path.GetFileName(fileDati).Substring(16, 2))
                                For Each Entrata As EntrataClass In Entrate.Load(Month, Year, Month, Year, True, False)
                                    ' The date is rebuilt from the folder year, the file month and
                                    ' the entry's own day, with month and day padded to two
                                    ' digits.
                                    .Cells(EntRow, EntColID).Value = Year.ToString.Trim & "-" & Month.ToString.Trim.PadLeft(2, "0"c) & "-" & Entrata.Data.Day.ToString.Trim.PadLeft(2, "0"c)
                                    .Cells(EntRow, EntDesID).Value = Entrata.Descrizione
                                    .Cells(EntRow, EntCatID).Value = Entrata.Categoria
                                    .Cells(EntRow, EntConID).Value = Entrata.Consuntivo
                                    If Entrata.IsIncassata Then
                                        .Cells(EntRow, EntIncID).Value = "Yes"
                                    Else
                                        .Cells(EntRow, EntIncID).Value = "No"
                                    End If
                                    EntRow += 1
                                Next
                            ElseIf Path.GetFileName(fileDati).ToUpper.StartsWith("GESTIONESPESE") Then
                                ' "GestioneSpese " is 14 characters long, so the two month digits
                                ' start at index 14.
                                Dim Month As Integer = CInt(Path.GetFileName(fileDati).Substring(14, 2))
                                For Each Spesa As SpesaClass In Spese.Load(Month, Year, Month, Year, True, False, True)
                                    .Cells(SpeRow, EntColID + SpeColsOffSet).Value = Year.ToString.Trim & "-" & Month.ToString.Trim.PadLeft(2, "0"c) & "-" & Spesa.Data.Day.ToString.Trim.PadLeft(2, "0"c)
                                    .Cells(SpeRow, EntDesID + SpeColsOffSet).Value = Spesa.Descrizione
                                    .Cells(SpeRow, EntCatID + SpeColsOffSet).Value = Spesa.Categoria
                                    .Cells(SpeRow, EntConID + SpeColsOffSet).Value = Spesa.Consuntivo
                                    If Spesa.Pagato Then
                                        .Cells(SpeRow, EntIncID + SpeColsOffSet).Value = "Yes"
                                    Else
                                        .Cells(SpeRow, EntIncID + SpeColsOffSet).Value = "No"
                                    End If
                                    .Cells(SpeRow, EntIncID + SpeColsOffSet + 1).Value = Spesa.Codice
                                    .Cells(SpeRow, EntIncID + SpeColsOffSet + 2).Value = Spesa.Preventivo
                                    SpeRow += 1
                                Next
                            End If
                        Next
                    End If
                Next
            End With
        Next
        ' The saved archive ID is put back only after every archive has been exported, so during
        ' the loop PercorsoFilesDB follows each archive in turn.
        ConfigurazioniSoftware.CurrentArchiveID = ActID
        ' The file is named after the current user's mail address and written in the Excel 97-2003
        ' .xls format inside the current archive's PercorsoFilesDB.
        ws.SaveAs(ConfigurazioniSoftware.PercorsoFilesDB & ConfigurazioniSoftware.CurrentUser.Mail & ".xls", SpreadsheetGear.FileFormat.Excel8)
        ' A full collection followed by waiting for finalizers runs once the workbook has been
        ' saved and is no longer used.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Cursor = Cursors.Default

    End Sub

#End Region


End Class
