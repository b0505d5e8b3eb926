Imports System.Xml.Serialization

''' <summary>
''' The program's settings on one data folder: its options and user files, the archive in use
''' and its data folder, the texts in the user's language, and the standard look and layout of
''' the windows.
''' </summary>
Public Class ConfigurazioniSoftware

    Public ReadOnly Constants As New CostantiClass

    Public Class CostantiClass
        Public ReadOnly Application As New ApplicationClass
        Public ReadOnly Key As New KeyClass
        Public ReadOnly Messages As New MessagesClass
        Public ReadOnly Screen As New ScreenClass
        Public ReadOnly Site As New SiteClass

        Public Class ApplicationClass
            Public ReadOnly Versione As String = "1.0"
            ''' <summary>Names the subfolder that holds a backup.</summary>
            Public ReadOnly NomeSoftware As String = "GestioneSpese"
        End Class
        Public Class KeyClass
            Public ReadOnly Help As Keys = Keys.F1
        End Class
        ''' <summary>Indices of the message texts.</summary>
        Public Class MessagesClass
            Public ReadOnly Attenzione As Integer = 2
            Public ReadOnly Connessione As Integer = 4
        End Class
        ''' <summary>The screen's size against 1024 x 768: layout distances are multiplied by it.</summary>
        Public Class ScreenClass
            Public ReadOnly Width_FattoreMoltiplicativo As Double = Windows.Forms.Screen.PrimaryScreen.Bounds.Width / 1024
            Public ReadOnly Height_FattoreMoltiplicativo As Double = Windows.Forms.Screen.PrimaryScreen.Bounds.Height / 768
        End Class
        Public Class SiteClass
            ''' <summary>Remote folder of the archives uploaded to support.</summary>
            Public ReadOnly ArchiviPath As String = "/archivi"
        End Class
    End Class

    Friend ReadOnly CartellaDati As String
    Public Property CurrentArchiveID As Integer
    Public ReadOnly CurrentOptions As OpzioniClass
    Public ReadOnly CurrentUser As UtenteClass
    Public ReadOnly ToolbarImageList As New Dictionary(Of String, Image) From {{"HELP", New Bitmap(24, 24)}}

    Private Shared ReadOnly Testi As XElement = XElement.Load(GetType(ConfigurazioniSoftware).Assembly.GetManifestResourceStream("Testi.xml"))

    ''' <summary>Reads the options file (OpzioniClass.NomeXml) and the user file (UtenteClass.NomeXml) of the data folder.</summary>
    Public Sub New(ByVal cartellaDati As String)
        Me.CartellaDati = cartellaDati
        Dim FileOpzioni As String = Path.Combine(cartellaDati, OpzioniClass.NomeXml)
        Dim FileUtente As String = Path.Combine(cartellaDati, UtenteClass.NomeXml)
        CurrentOptions = FileXml.Leggi(Of OpzioniClass)(FileOpzioni)
        CurrentOptions.Percorso = FileOpzioni
        CurrentUser = FileXml.Leggi(Of UtenteClass)(FileUtente)
        CurrentUser.HasData = File.Exists(FileUtente)
    End Sub

    ''' <summary>Data folder of the archive in use, ending with the path separator: Dati for archive 0, DatiN for archive N.</summary>
    Public ReadOnly Property PercorsoFilesDB As String
        Get
            Return Path.Combine(CartellaDati, "Dati" & If(CurrentArchiveID = 0, "", CStr(CurrentArchiveID))) & Path.DirectorySeparatorChar
        End Get
    End Property

    ''' <summary>Text <paramref name="indice"/> in the user's language.</summary>
    Public Function DescrizioniInLingua(ByVal indice As Integer) As String
        Dim Testo As XElement = Testi.Elements("Testo").FirstOrDefault(Function(t) CInt(t.@ID) = indice)
        Return If(Testo?.Attribute(CurrentOptions.LinguaUtente)?.Value, String.Empty)
    End Function

    ''' <summary>The twelve months in the user's language, ID 1 to 12.</summary>
    Public ReadOnly Property GlobalMesi As List(Of GenericListClass)
        Get
            Dim Cultura As New Globalization.CultureInfo(If(CurrentOptions.LinguaUtente = "ITALIANO", "it-IT", "en-GB"))
            Return Enumerable.Range(1, 12).Select(Function(m) New GenericListClass With {.ID = m, .Descrizione = Cultura.DateTimeFormat.GetMonthName(m)}).ToList()
        End Get
    End Property

    ''' <summary>Standard settings of a window: fixed size, and keys seen by the form before its controls.</summary>
    Public Sub DefinizioneObjStd(ByVal finestra As Form, ByVal opzioni As String)
        finestra.KeyPreview = True
        finestra.FormBorderStyle = FormBorderStyle.FixedDialog
        finestra.MaximizeBox = False
        finestra.MinimizeBox = False
    End Sub

    ''' <summary>
    ''' Lays out the My* controls of <paramref name="contenitore"/> and of its panels: each takes
    ''' its text and the size its text, limits or columns need; rows follow PosizioneRiga, each
    ''' below the tallest control of the row before (and below a toolbar docked at the top), and
    ''' in a row the controls follow PosizioneColonna from left to right. A panel fits its contents.
    ''' </summary>
    Public Sub ConfigurazioneStandardOggetti(ByVal contenitore As Control, ByVal opzioni As Object)
        Dim Margine As Integer = CInt(10 * Constants.Screen.Width_FattoreMoltiplicativo)
        Dim Oggetti As List(Of Control) = contenitore.Controls.Cast(Of Control).Where(Function(c) TypeOf c Is IMyControl).ToList()
        For Each Oggetto As Control In Oggetti
            Dim Indice As Integer = CType(Oggetto, IMyControl).IndiceDescrizione
            If Indice > 0 Then Oggetto.Text = DescrizioniInLingua(Indice)
            Dim Larghezza As Integer = TextRenderer.MeasureText(Oggetto.Text, Oggetto.Font).Width
            If TypeOf Oggetto Is MyPanel Then
                ConfigurazioneStandardOggetti(Oggetto, opzioni)
                Oggetto.Size = New Size(Oggetto.Controls.Cast(Of Control).Max(Function(c) c.Right) + Margine, Oggetto.Controls.Cast(Of Control).Max(Function(c) c.Bottom) + Margine)
            ElseIf TypeOf Oggetto Is MyButton Then
                Oggetto.Width = Math.Max(CInt(75 * Constants.Screen.Width_FattoreMoltiplicativo), Larghezza + Margine * 2)
            ElseIf TypeOf Oggetto Is MyComboBox Then
                Dim Combo As MyComboBox = CType(Oggetto, MyComboBox)
                Larghezza = TextRenderer.MeasureText(New String("W"c, Combo.MaxLength), Combo.Font).Width
                For Each Voce As Object In Combo.Items
                    Larghezza = Math.Max(Larghezza, TextRenderer.MeasureText(Combo.GetItemText(Voce), Combo.Font).Width)
                Next
                Combo.Width = Larghezza + SystemInformation.VerticalScrollBarWidth + Margine
            ElseIf TypeOf Oggetto Is MyNumericBox Then
                Oggetto.Width = TextRenderer.MeasureText(New String("0"c, CType(Oggetto, MyNumericBox).MaxLength), Oggetto.Font).Width + Margine
            ElseIf TypeOf Oggetto Is MyDataGrid Then
                Dim Griglia As MyDataGrid = CType(Oggetto, MyDataGrid)
                For Each Colonna As DataGridViewColumn In Griglia.Columns
                    If TypeOf Colonna Is IMyColumn Then Colonna.HeaderText = DescrizioniInLingua(CType(Colonna, IMyColumn).IndiceDescrizione)
                Next
                Griglia.Width = Griglia.RowHeadersWidth + Griglia.Columns.Cast(Of DataGridViewColumn).Sum(Function(c) c.Width) + SystemInformation.VerticalScrollBarWidth + 3
                Griglia.Height = Griglia.ColumnHeadersHeight + Griglia.MaxRow * Griglia.RowTemplate.Height + SystemInformation.HorizontalScrollBarHeight + 3
            End If
        Next

        Dim Alto As Integer = Margine + contenitore.Controls.Cast(Of Control).Where(Function(c) c.Dock = DockStyle.Top).Sum(Function(c) c.Height)
        For Each Riga In Oggetti.GroupBy(Function(c) CType(c, IMyControl).PosizioneRiga).OrderBy(Function(r) r.Key)
            Dim Sinistra As Integer = Margine
            Dim AltezzaRiga As Integer = Riga.Max(Function(c) c.Height)
            For Each Oggetto As Control In Riga.OrderBy(Function(c) CType(c, IMyControl).PosizioneColonna)
                Oggetto.Location = New Point(Sinistra, Alto + (AltezzaRiga - Oggetto.Height) \ 2)
                Sinistra += Oggetto.Width + Margine
            Next
            Alto += AltezzaRiga + Margine
        Next
    End Sub

    ''' <summary>Opens the program's help at <paramref name="argomento"/>, or at its start when it is empty.</summary>
    Public Sub Help_Avvia(ByVal argomento As String)
        Dim Guida As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Guida.chm")
        If argomento.Length = 0 Then
            Help.ShowHelp(Nothing, Guida)
        Else
            Help.ShowHelp(Nothing, Guida, HelpNavigator.KeywordIndex, argomento)
        End If
    End Sub

End Class

''' <summary>The user's options, kept in the data folder.</summary>
Public Class OpzioniClass
    Friend Const NomeXml As String = "Opzioni.xml"
    Friend Percorso As String

    Public Property LinguaUtente As String = "ITALIANO"
    Public Property PercorsoBackup As String = String.Empty
    Public Property DataUltimoBackup As Date

    Public Sub Save()
        FileXml.Scrivi(Percorso, Me)
    End Sub
End Class

''' <summary>The registered user; HasData is False when the data folder holds no user file.</summary>
Public Class UtenteClass
    Friend Const NomeXml As String = "Utente.xml"

    Public Property Mail As String = String.Empty
    <XmlIgnore> Public Property HasData As Boolean
End Class

''' <summary>Reads and writes the program's data files as XML.</summary>
Friend Module FileXml
    ''' <summary>The file's contents, or a new empty value when the file is not there.</summary>
    Friend Function Leggi(Of T As New)(ByVal percorso As String) As T
        If Not File.Exists(percorso) Then Return New T
        Using Flusso As FileStream = File.OpenRead(percorso)
            Return CType(New XmlSerializer(GetType(T)).Deserialize(Flusso), T)
        End Using
    End Function

    Friend Sub Scrivi(Of T)(ByVal percorso As String, ByVal valore As T)
        Directory.CreateDirectory(Path.GetDirectoryName(percorso))
        Using Flusso As FileStream = File.Create(percorso)
            Call New XmlSerializer(GetType(T)).Serialize(Flusso, valore)
        End Using
    End Sub
End Module
