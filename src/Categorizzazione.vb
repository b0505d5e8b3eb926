' Lets the user choose expenses or income, lists each distinct description with its category and
' usage count, and writes edited categories back to the stored records. Form_Load builds every
' control in code and calls ConfiguraOggetti for layout. btnVisualizza_Click fills dtCategorieGrid
' and records the loaded type in tipoCaricato. btnRicalcola_Click recalculates usage counts and
' reloads. btnOK_Click turns the grid into a description-to-category map, updates matching records
' in every data folder, saves them, and then adjusts the category usage table. The grid, checkbox
' and Ricalcola button stay hidden until the first load, and OK does nothing before then.
Imports System.IO
Imports DevComponents.DotNetBar
Imports C1.Win.C1TrueDBGrid

Imports Configurazioni

Public Class Categorizzazione

    Private _ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
    ''' <summary>
    ''' Must be set before the form loads, because Form_Load dereferences it at once and hands it to
    ''' both usage helpers.
    ''' </summary>
    Public Property ConfigurazioniSoftware() As Configurazioni.ConfigurazioniSoftware
        Get
            ConfigurazioniSoftware = _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As Configurazioni.ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

    Private ReadOnly lblTipo As New Configurazioni.MyLabel(1)
    Private ReadOnly cmbTipo As New Configurazioni.MyComboBox(1)

    Private ReadOnly btnVisualizza As New Configurazioni.MyButton(1)
    Private ReadOnly btnRicalcola As New Configurazioni.MyButton(1)

    ''' <summary>
    ''' Replaced by a fresh table on every load, so unsaved edits in the grid are lost when
    ''' Visualizza or Ricalcola is pressed. btnOK_Click reads the rows from here.
    ''' </summary>
    Private dtCategorieGrid As DataTable = New DataTable()
    ' The type whose rows the grid holds, which OK writes back, whatever the combo shows since.
    Private tipoCaricato As Integer
    Private ReadOnly gridCategorie As New Configurazioni.MyDataGrid

    Private ReadOnly gridCategorie_colMovimentoDescrizione As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridCategorie_colCategoria As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridCategorie_colUtilizzi As New Configurazioni.MyDataGridNumericColumn

    Private ReadOnly lblCategorizzaAncheGiaAssegnate As New Configurazioni.MyLabel(1)
    Private ReadOnly chkCategorizzaAncheGiaAssegnate As New Configurazioni.MyCheckBox

    Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton

    Private ReadOnly btnOK As New Configurazioni.MyButton(1)
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)

    ''' <summary>
    ''' Supplies the expense descriptions with their last category and usage count. Its
    ''' configuration is assigned in Form_Load.
    ''' </summary>
    Private ReadOnly GestioneSpeseUtilizzate As New Configurazioni.SpeseUtilizzate
    Private ReadOnly GestioneEntrateUtilizzate As New Configurazioni.EntrateUtilizzate

#Region "Init Form"
    ''' <summary>
    ''' Every control is created in code, so click handlers are attached with AddHandler rather than
    ''' Handles.
    ''' </summary>
    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        AddHandler Me.btnVisualizza.Click, AddressOf Me.btnVisualizza_Click
        AddHandler Me.btnRicalcola.Click, AddressOf Me.btnRicalcola_Click
        AddHandler Me.btnOK.Click, AddressOf Me.btnOK_Click
        AddHandler Me.btnAnnulla.Click, AddressOf Me.btnAnnulla_Click

        GestioneSpeseUtilizzate.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
        GestioneEntrateUtilizzate.ConfigurazioniSoftware = Me.ConfigurazioniSoftware

        ' Keeps the form hidden while controls are added and positioned. It is shown again only
        ' after ConfiguraOggetti has computed sizes.
        Me.Visible = False

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(834) & _
                    " (" & ConfigurazioniSoftware.DescrizioniInLingua(1) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

        'Help
        Me.tlbBtnHelp.TooltipText = ConfigurazioniSoftware.DescrizioniInLingua(3) & _
                                    " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        Me.tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList.Item("HELP")
        Me.tlbStandard.MenuBarTab.Buttons.Add(Me.tlbBtnHelp)
        AddHandler Me.tlbBtnHelp.Click, AddressOf Me.tlbBtnHelp_Click
        Me.Controls.Add(Me.tlbStandard)
        '-

        With Me.lblTipo
            .IndiceDescrizione = 783
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        Me.Controls.Add(Me.lblTipo)
        With Me.cmbTipo
            .PosizioneRiga = Me.lblTipo.PosizioneRiga
            .PosizioneColonna = 2
            .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            .Definisci_MaxLenght(10)
        End With
        Me.Controls.Add(Me.cmbTipo)
        ' The combo holds two items, ID 0 and ID 1. Every later test checks only for 0 (expenses),
        ' so any other value is treated as income.
        Dim datalist_tipo As New System.Collections.Generic.List(Of Configurazioni.GenericListClass)
        Dim GenericListClass_tipo As New Configurazioni.GenericListClass
        GenericListClass_tipo.ID = 0
        GenericListClass_tipo.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(784) '"Spese"
        datalist_tipo.Add(GenericListClass_tipo)
        GenericListClass_tipo = New Configurazioni.GenericListClass
        GenericListClass_tipo.ID = 1
        GenericListClass_tipo.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(785) '"Entrate"
        datalist_tipo.Add(GenericListClass_tipo)
        Me.cmbTipo.DisplayMember = "Descrizione"
        Me.cmbTipo.ValueMember = "ID"
        Me.cmbTipo.DataSource = datalist_tipo
        ' Starts on expenses, so Visualizza always has a value to read.
        Me.cmbTipo.SelectedValue = 0

        With Me.btnVisualizza
            .IndiceDescrizione = 57
            .PosizioneRiga = Me.cmbTipo.PosizioneRiga
            .PosizioneColonna = 3
        End With
        Me.Controls.Add(Me.btnVisualizza)

        With Me.btnRicalcola
            .IndiceDescrizione = 898
            .PosizioneRiga = Me.cmbTipo.PosizioneRiga
            .PosizioneColonna = 4
            ' Stays hidden until data has been loaded at least once. btnVisualizza_Click makes it
            ' visible.
            .Visible = False
        End With
        Me.Controls.Add(Me.btnRicalcola)

        'GRID
        With Me.gridCategorie_colMovimentoDescrizione
            .IndiceDescrizione = 787
            .DataField = "Descrizione"
            ' Column widths follow the screen width. On a 1920-pixel screen the two text columns
            ' get CInt(576) each and the count column gets CInt(115.2) = 115.
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.3)
            ' Only Categoria is editable. Descrizione is the key btnOK_Click matches on, and
            ' Ricorrenze is computed.
            .Locked = True
        End With
        With Me.gridCategorie_colCategoria
            .IndiceDescrizione = 833
            .DataField = "Categoria"
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Sinistra
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.3)
        End With
        With Me.gridCategorie_colUtilizzi
            .IndiceDescrizione = 897
            .DataField = "Ricorrenze"
            .Width = CInt(My.Computer.Screen.Bounds.Width * 0.06)
            .Locked = True
        End With

        With Me.gridCategorie
            .PosizioneRiga = Me.cmbTipo.PosizioneRiga + 1
            .AllowAddNew = False
            .AllowDelete = False
            .MaxRow = 25
            .HScrollBar.Style = ScrollBarStyleEnum.Automatic
            .Columns.Add(Me.gridCategorie_colMovimentoDescrizione)
            .Columns.Add(Me.gridCategorie_colCategoria)
            .Columns.Add(Me.gridCategorie_colUtilizzi)
            ' Hidden until the first load. btnOK_Click uses this visibility to tell whether any
            ' data exists to save.
            .Visible = False
        End With
        Me.Controls.Add(Me.gridCategorie)

        With Me.chkCategorizzaAncheGiaAssegnate
            .PosizioneRiga = Me.gridCategorie.PosizioneRiga + 1
            .PosizioneColonna = 1
            .Visible = False
        End With
        Me.Controls.Add(Me.chkCategorizzaAncheGiaAssegnate)
        With Me.lblCategorizzaAncheGiaAssegnate
            .IndiceDescrizione = 835
            .PosizioneRiga = Me.chkCategorizzaAncheGiaAssegnate.PosizioneRiga
            .Visible = False
        End With
        Me.Controls.Add(Me.lblCategorizzaAncheGiaAssegnate)

        With Me.btnOK
            .IndiceDescrizione = 19
            .PosizioneRiga = Me.lblCategorizzaAncheGiaAssegnate.PosizioneRiga + 1
        End With
        Me.Controls.Add(Me.btnOK)
        With Me.btnAnnulla
            .IndiceDescrizione = 9
            .PosizioneRiga = Me.btnOK.PosizioneRiga
        End With
        Me.Controls.Add(Me.btnAnnulla)

        ' Runs after every control has been added, because it positions controls relative to each
        ' other's final sizes.
        ConfiguraOggetti()
        Me.Visible = True

    End Sub

    ''' <summary>
    ''' Same topic logic as tlbBtnHelp_Click: a named topic in Italian, an empty topic for any other
    ''' language. Keep both in step.
    ''' </summary>
    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Categorizzazione Movimenti")
            Else
                ConfigurazioniSoftware.Help_Avvia("")
            End If
        End If
    End Sub

    Private Sub Form_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' Turns Enter into Tab so the key moves focus to the next control.
        If e.KeyChar = ChrW(Keys.Enter) Then
            System.Windows.Forms.SendKeys.Send(vbTab)
        End If
    End Sub

#End Region

#Region "Pulsanti"

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

#End Region

#Region "ConfiguraOggetti"

    ''' <summary>
    ''' Applies the standard layout first, then overrides positions. Cancel's right edge lines up
    ''' with the grid's right edge, and OK sits 30 scaled units to its left. With a factor of 1, a
    ''' grid at Left 10 with Width 600, and a Cancel width of 80, Cancel lands at 530. The form
    ''' width becomes 530 + 80 + 20 = 630.
    ''' </summary>
    Private Sub ConfiguraOggetti()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        Me.gridCategorie.Left = Me.lblTipo.Left
        ' Adds 10 scaled units to whatever width the standard configuration gave the grid.
        Me.gridCategorie.Width += CInt(10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)

        Me.lblCategorizzaAncheGiaAssegnate.Left = CInt(Me.chkCategorizzaAncheGiaAssegnate.Left + Me.chkCategorizzaAncheGiaAssegnate.Width + (10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo))

        Me.btnAnnulla.Left = Me.gridCategorie.Left + Me.gridCategorie.Width - Me.btnAnnulla.Width
        Me.btnOK.Left = CInt(Me.btnAnnulla.Left - Me.btnOK.Width - (30 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo))

        Me.Width = CInt(Me.btnAnnulla.Left + Me.btnAnnulla.Width + (20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo))
        Me.Height = CInt(Me.btnAnnulla.Top + Me.btnAnnulla.Height + (45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo))

        ' Right-aligns the toolbar tooltip with the new form width, so it must follow the form
        ' resize.
        Me.tlbStandard.ToolTip.Left = Me.Width - Me.tlbStandard.ToolTip.Width
        Me.tlbStandard.ToolTip.Height = Me.tlbStandard.Height

        Me.CenterToScreen()

    End Sub

#End Region

#Region "Help"

    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            ConfigurazioniSoftware.Help_Avvia("Categorizzazione Movimenti")
        Else
            ConfigurazioniSoftware.Help_Avvia("")
        End If
    End Sub

#End Region

#Region "Carica"

    ''' <summary>
    ''' Rebuilds the grid from scratch for the selected type. Descriptions are lowercased and
    ''' trimmed, so "Affitto " and "affitto" collapse into one row "affitto". When a description
    ''' repeats, the first occurrence keeps its category and count.
    ''' </summary>
    Private Sub btnVisualizza_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.cmbTipo.SelectedValue Is Nothing Then Exit Sub

        'Eseguo la procedura di caricamento dei dati
        Me.Cursor = Cursors.WaitCursor

        Me.gridCategorie.Visible = False

        ' Creates a new table rather than clearing the old one, so the previous DataView binding
        ' is dropped when the grid is rebound below.
        dtCategorieGrid = New DataTable()

        With Me.dtCategorieGrid.Columns
            .Add("Descrizione", GetType(String))
            .Add("Categoria", GetType(String))
            .Add("Ricorrenze", GetType(Integer))
        End With

        ' Saved here so OK writes to the type actually loaded, even if the combo has changed
        ' since.
        Me.tipoCaricato = DirectCast(Me.cmbTipo.SelectedValue, Integer)
        If Me.tipoCaricato = 0 Then
            'SPESE

            For Each sp In GestioneSpeseUtilizzate.Load(False)
                ' Looks for an existing row with the same normalised description. Single quotes
                ' are doubled for the filter syntax, so l'auto becomes 'l''auto'.
                Dim searchDescrizione = New DataView(Me.dtCategorieGrid, "Descrizione = '" & sp.Descrizione.ToLower().Trim().Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
                If searchDescrizione.Count = 0 Then
                    With Me.dtCategorieGrid.Rows.Add()
                        .Item("Descrizione") = sp.Descrizione.ToLower().Trim()
                        .Item("Categoria") = sp.Categoria
                        .Item("Ricorrenze") = sp.Ricorrenze
                    End With
                End If
            Next

            Dim GestioneMovimentiConfigura As New MovimentiConfigura
            GestioneMovimentiConfigura.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
            ' Adds configured expense movements that have no usage entry yet. These rows take
            ' their last known category and leave Ricorrenze as DBNull.
            For Each movimento In GestioneMovimentiConfigura.Load(TipoMovimentoClass.Spesa, "")
                Dim searchDescrizione = New DataView(Me.dtCategorieGrid, "Descrizione = '" & movimento.Descrizione.ToLower().Trim().Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
                If searchDescrizione.Count = 0 Then
                    With Me.dtCategorieGrid.Rows.Add()
                        .Item("Descrizione") = movimento.Descrizione.ToLower().Trim()
                        ' Receives the raw description, not the lowercased and trimmed one stored
                        ' in the row.
                        .Item("Categoria") = GestioneSpeseUtilizzate.GetLastCategoria(movimento.Descrizione)
                    End With
                End If
            Next
        Else
            'ENTRATE
            For Each en In Me.GestioneEntrateUtilizzate.Load(False)
                ' Only usage entries are read for income. There is no second pass over configured
                ' movements as there is for expenses.
                Dim searchDescrizione = New DataView(Me.dtCategorieGrid, "Descrizione = '" & en.Descrizione.ToLower().Trim().Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
                If searchDescrizione.Count = 0 Then
                    With Me.dtCategorieGrid.Rows.Add()
                        .Item("Descrizione") = en.Descrizione.ToLower().Trim()
                        .Item("Categoria") = en.Categoria
                        .Item("Ricorrenze") = en.Ricorrenze
                    End With
                End If
            Next
        End If

        ' Sorts only the view by description. The table itself keeps insertion order, and
        ' btnOK_Click reads the table directly.
        Dim dv As DataView = New DataView(Me.dtCategorieGrid, String.Empty, "Descrizione", DataViewRowState.CurrentRows)
        Me.gridCategorie.SetDataBinding(dv, String.Empty, True)

        Me.gridCategorie.Visible = True
        Me.chkCategorizzaAncheGiaAssegnate.Visible = True
        Me.lblCategorizzaAncheGiaAssegnate.Visible = True

        Me.btnRicalcola.Visible = True

        Me.Cursor = Cursors.Default

    End Sub

#End Region

#Region "Ricalcola"

    ''' <summary>
    ''' Uses the combo's current value, not tipoCaricato. The reload below then makes both agree
    ''' again.
    ''' </summary>
    Private Sub btnRicalcola_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Metto il cursore in clessidra
        Me.Cursor = Cursors.WaitCursor

        ' Zero means expenses, matching the combo IDs set in Form_Load.
        If DirectCast(Me.cmbTipo.SelectedValue, Integer) = 0 Then
            Me.GestioneSpeseUtilizzate.RiccorrenzeRecalculateAll()
        Else
            Me.GestioneEntrateUtilizzate.RiccorrenzeRecalculateAll()
        End If


        ' Reloads the grid so the recalculated counts appear. sender and e are not used by the
        ' handler, so Nothing is passed.
        btnVisualizza_Click(Nothing, Nothing)

        ' Ripristino il cursore standard
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#Region "Salvataggio"

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Nothing to save until Visualizza has filled the grid at least once.
        If Not Me.gridCategorie.Visible Then Exit Sub

        ' Commits any cell still being edited to the bound table before the rows are read.
        Me.gridCategorie.UpdateData()
        ' Marks every row unchanged. The loop below still reads all rows, not only the edited
        ' ones.
        Me.dtCategorieGrid.AcceptChanges()

        ' Maps each normalised description to its category. Rows with a null or blank category are
        ' skipped, so clearing a cell never removes a category from stored records. Only trailing
        ' blanks are removed from the category.
        Dim categorie As New Dictionary(Of String, String)

        For Each riga As DataRow In Me.dtCategorieGrid.Rows
            If riga("Categoria") IsNot DBNull.Value AndAlso riga("Categoria").ToString.TrimEnd.Length > 0 Then
                ' Keys are lowercased with surrounding blanks removed, the same way each stored
                ' record's description is looked up below. Both sides must be normalised alike
                ' or records stop matching.
                If Not categorie.ContainsKey(riga("Descrizione").ToString.ToLower.Trim) Then
                    categorie.Add(riga("Descrizione").ToString.ToLower.Trim, riga("Categoria").ToString.TrimEnd)
                End If
            End If
        Next

        If Me.tipoCaricato = 0 Then
            ' spese
            Dim GestioneSpese As New Spese
            GestioneSpese.ConfigurazioniSoftware = Me.ConfigurazioniSoftware

            Dim spese_RemoveRicorrenza As List(Of SpesaClass) = New List(Of SpesaClass)
            Dim spese As List(Of SpesaClass) = New List(Of SpesaClass)
            ' Substring leaves just the folder name only when PercorsoFilesDB ends with a path
            ' separator. Every folder except "files" must have a numeric name, or CInt throws.
            For Each cDir In Directory.GetDirectories(Me.ConfigurazioniSoftware.PercorsoFilesDB)
                cDir = cDir.Substring(Me.ConfigurazioniSoftware.PercorsoFilesDB.Length)
                If cDir.ToLower = "files" Then
                    ' salta cartella files che è riservata
                Else
                    ' The numeric folder name is passed as both the second and fourth argument,
                    ' with 1 and 12 as the first and third.
                    For Each sp In GestioneSpese.Load(1, CInt(cDir), 12, CInt(cDir), True, False, True)
                        ' With the checkbox cleared, only records without a category are touched.
                        ' With it checked, every matching record is overwritten. Example: a record
                        ' "Affitto" in category "Casa", with the grid saying "Abitazione", stays
                        ' unchanged unless the box is checked. If checked, it is queued for
                        ' removal under "Casa" and then set to "Abitazione".
                        If Me.chkCategorizzaAncheGiaAssegnate.Checked OrElse sp.Categoria.Length = 0 Then
                            If categorie.ContainsKey(sp.Descrizione.ToLower.Trim) Then
                                If sp.Categoria.Length > 0 Then
                                    ' Vuol dire che non lo devo più considerare corretto, lo metto da togliere!
                                    Dim spesa_RemoveRicorrenza As SpesaClass = New SpesaClass
                                    ' A separate object is needed because sp.Categoria is
                                    ' overwritten just below. This copy keeps the old category for
                                    ' RemoveRicorrenza.
                                    spesa_RemoveRicorrenza.Descrizione = sp.Descrizione
                                    spesa_RemoveRicorrenza.Categoria = sp.Categoria
                                    spese_RemoveRicorrenza.Add(spesa_RemoveRicorrenza)
                                End If
                                sp.Categoria = categorie(sp.Descrizione.ToLower.Trim)
                                ' Only changed records are collected, so Save receives just those,
                                ' not every record loaded.
                                spese.Add(sp)
                            End If
                        End If
                    Next
                End If
            Next
            ' Records are saved before the usage table is adjusted. If the save fails, the table
            ' is left as it was.
            GestioneSpese.Save(spese)

            ' Ricorrenze

            Dim GestioneCategorieSpeseUtilizzate As New CategorieSpeseUtilizzate
            GestioneCategorieSpeseUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
            ' Old categories are removed from the usage table before the new ones are added,
            ' and nothing is written until SaveTable.
            GestioneCategorieSpeseUtilizzate.RemoveRicorrenza(spese_RemoveRicorrenza)
            GestioneCategorieSpeseUtilizzate.AddRicorrenza(spese)
            GestioneCategorieSpeseUtilizzate.SaveTable()

        Else
            ' entrate
            Dim GestioneEntrate As New Entrate
            GestioneEntrate.ConfigurazioniSoftware = Me.ConfigurazioniSoftware

            Dim entrate_RemoveRicorrenza As List(Of EntrataClass) = New List(Of EntrataClass)
            Dim entrate As List(Of EntrataClass) = New List(Of EntrataClass)
            ' Same folder walk and numeric-name rule as the expense branch.
            For Each cDir In Directory.GetDirectories(Me.ConfigurazioniSoftware.PercorsoFilesDB)
                cDir = cDir.Substring(Me.ConfigurazioniSoftware.PercorsoFilesDB.Length)
                If cDir.ToLower = "files" Then
                    ' salta cartella files che è riservata
                Else
                    ' The income Load takes one argument fewer than the expense Load, so the two
                    ' calls are not interchangeable.
                    For Each en In GestioneEntrate.Load(1, CInt(cDir), 12, CInt(cDir), True, True)
                        If Me.chkCategorizzaAncheGiaAssegnate.Checked OrElse en.Categoria.Length = 0 Then
                            If categorie.ContainsKey(en.Descrizione.ToLower.Trim) Then
                                If en.Categoria.Length > 0 Then
                                    ' Keeps the old category before en.Categoria is overwritten,
                                    ' as in the expense branch.
                                    Dim entrata_RemoveRicorrenza As EntrataClass = New EntrataClass
                                    entrata_RemoveRicorrenza.Descrizione = en.Descrizione
                                    entrata_RemoveRicorrenza.Categoria = en.Categoria
                                    entrate_RemoveRicorrenza.Add(entrata_RemoveRicorrenza)
                                End If

                                en.Categoria = categorie(en.Descrizione.ToLower.Trim)
                                entrate.Add(en)
                            End If
                        End If
                    Next
                End If
            Next
            GestioneEntrate.Save(entrate)

            Dim GestioneCategorieEntrateUtilizzate As New CategorieEntrateUtilizzate
            GestioneCategorieEntrateUtilizzate.ConfigurazioniSoftware = ConfigurazioniSoftware
            ' Removal happens before addition and SaveTable writes last, the same order as for
            ' expenses.
            GestioneCategorieEntrateUtilizzate.RemoveRicorrenza(entrate_RemoveRicorrenza)
            GestioneCategorieEntrateUtilizzate.AddRicorrenza(entrate)
            GestioneCategorieEntrateUtilizzate.SaveTable()

        End If

        ' Shown after either branch completes, even when no record matched. The form stays open
        ' for further edits.
        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(185), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

#End Region

End Class
