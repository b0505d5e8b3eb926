Imports System.Xml.Serialization

''' <summary>An entry of a list shown in a combo box.</summary>
Public Class GenericListClass
    Public Property ID As Integer
    Public Property Descrizione As String = String.Empty
End Class

Public Enum TipoMovimentoClass
    Spesa = 0
    Entrata = 1
End Enum

''' <summary>A description with its category.</summary>
Public Class VoceClass
    Public Property Descrizione As String = String.Empty
    ''' <summary>Empty when none is assigned.</summary>
    Public Property Categoria As String = String.Empty
End Class

''' <summary>A stored income or expense; Load remembers where it came from, so Save writes it back there.</summary>
Public Class MovimentoClass
    Inherits VoceClass
    Public Property Data As Date
    Public Property Consuntivo As Decimal

    Friend FileOrigine As String
    Friend Posizione As Integer
End Class

Public Class SpesaClass
    Inherits MovimentoClass
    Public Property Pagato As Boolean
    ''' <summary>Code of the configured movement that made it; 0 for none.</summary>
    Public Property Codice As Integer
    Public Property Preventivo As Decimal
End Class

Public Class EntrataClass
    Inherits MovimentoClass
    Public Property IsIncassata As Boolean
End Class

''' <summary>
''' The records of one kind in the archive in use: one file a month, "&lt;prefix&gt; MM.xml" in the
''' year's folder of PercorsoFilesDB.
''' </summary>
Public MustInherit Class Movimenti(Of T As {MovimentoClass, New})
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Protected MustOverride ReadOnly Property Prefisso As String

    ''' <summary>
    ''' Every record of the months from <paramref name="meseDa"/>/<paramref name="annoDa"/> to
    ''' <paramref name="meseA"/>/<paramref name="annoA"/>; a month with no file gives none. The
    ''' callers' further flags don't narrow what is read.
    ''' </summary>
    Public Function Load(ByVal meseDa As Integer, ByVal annoDa As Integer, ByVal meseA As Integer, ByVal annoA As Integer, ParamArray opzioni() As Object) As List(Of T)
        Dim Elenco As New List(Of T)
        For Mese As Integer = annoDa * 12 + meseDa - 1 To annoA * 12 + meseA - 1
            Dim FileMese As String = Path.Combine(ConfigurazioniSoftware.PercorsoFilesDB, CStr(Mese \ 12), Prefisso & " " & (Mese Mod 12 + 1).ToString("00") & ".xml")
            Dim Registrati As List(Of T) = FileXml.Leggi(Of List(Of T))(FileMese)
            For Posizione As Integer = 0 To Registrati.Count - 1
                Registrati(Posizione).FileOrigine = FileMese
                Registrati(Posizione).Posizione = Posizione
            Next
            Elenco.AddRange(Registrati)
        Next
        Return Elenco
    End Function

    ''' <summary>Every record of every year folder.</summary>
    Friend Function LoadTutti() As List(Of T)
        Dim Elenco As New List(Of T)
        For Each Cartella As String In Directory.GetDirectories(ConfigurazioniSoftware.PercorsoFilesDB)
            Dim Anno As Integer
            If Integer.TryParse(Path.GetFileName(Cartella), Anno) Then Elenco.AddRange(Load(1, Anno, 12, Anno))
        Next
        Return Elenco
    End Function

    ''' <summary>Writes each record loaded by Load back over the stored one, in its month file.</summary>
    Public Sub Save(ByVal movimenti As List(Of T))
        For Each FileMese In movimenti.GroupBy(Function(m) m.FileOrigine)
            Dim Registrati As List(Of T) = FileXml.Leggi(Of List(Of T))(FileMese.Key)
            For Each Movimento As T In FileMese
                Registrati(Movimento.Posizione) = Movimento
            Next
            FileXml.Scrivi(FileMese.Key, Registrati)
        Next
    End Sub
End Class

Public Class Spese
    Inherits Movimenti(Of SpesaClass)
    Protected Overrides ReadOnly Property Prefisso As String = "GestioneSpese"
End Class

Public Class Entrate
    Inherits Movimenti(Of EntrataClass)
    Protected Overrides ReadOnly Property Prefisso As String = "GestioneEntrate"
End Class

''' <summary>A row of a table of recurrences: Descrizione is the row's key, Ricorrenze its count of records.</summary>
Public Class RicorrenzaClass
    Inherits VoceClass
    Public Property Ricorrenze As Integer
End Class

''' <summary>
''' A table of the archive in use that counts the records of each key, kept in FileArchivio and
''' read on first use. A row whose count reaches zero is dropped.
''' </summary>
Public MustInherit Class TabellaRicorrenze
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Protected MustOverride ReadOnly Property NomeXml As String
    ''' <summary>The key under which a record is counted.</summary>
    Protected MustOverride Function Chiave(ByVal movimento As MovimentoClass) As String

    Protected Tabella As List(Of RicorrenzaClass)

    Public ReadOnly Property FileArchivio As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property

    Public Sub LoadTable()
        Tabella = FileXml.Leggi(Of List(Of RicorrenzaClass))(FileArchivio)
    End Sub

    Public Sub SaveTable()
        FileXml.Scrivi(FileArchivio, Righe())
    End Sub

    Protected Function Righe() As List(Of RicorrenzaClass)
        If Tabella Is Nothing Then LoadTable()
        Return Tabella
    End Function

    ''' <summary>Raises the count of each record's key; the row takes the record's category when it has one.</summary>
    Public Sub AddRicorrenza(ByVal movimenti As IEnumerable(Of MovimentoClass))
        For Each Movimento As MovimentoClass In movimenti
            Dim Riga As RicorrenzaClass = Righe().Find(Function(r) r.Descrizione = Chiave(Movimento))
            If Riga Is Nothing Then
                Riga = New RicorrenzaClass With {.Descrizione = Chiave(Movimento)}
                Tabella.Add(Riga)
            End If
            If Movimento.Categoria.Length > 0 Then Riga.Categoria = Movimento.Categoria
            Riga.Ricorrenze += 1
        Next
    End Sub

    ''' <summary>Lowers the count of each record's key, dropping a row at zero.</summary>
    Public Sub RemoveRicorrenza(ByVal movimenti As IEnumerable(Of MovimentoClass))
        For Each Movimento As MovimentoClass In movimenti
            Dim Riga As RicorrenzaClass = Righe().Find(Function(r) r.Descrizione = Chiave(Movimento))
            If Riga IsNot Nothing Then
                Riga.Ricorrenze -= 1
                If Riga.Ricorrenze <= 0 Then Tabella.Remove(Riga)
            End If
        Next
    End Sub
End Class

''' <summary>The descriptions in use, each with its last category and its count of records.</summary>
Public MustInherit Class DescrizioniUtilizzate
    Inherits TabellaRicorrenze

    Protected MustOverride Function Movimenti() As IEnumerable(Of MovimentoClass)

    Protected Overrides Function Chiave(ByVal movimento As MovimentoClass) As String
        Return movimento.Descrizione
    End Function

    ''' <summary>The rows as stored. The callers' flags don't narrow them.</summary>
    Public Function Load(ParamArray opzioni() As Object) As List(Of RicorrenzaClass)
        LoadTable()
        Return Tabella
    End Function

    ''' <summary>The category of the row whose description matches, in any case and spacing; empty when none.</summary>
    Public Function GetLastCategoria(ByVal descrizione As String) As String
        Dim Riga As RicorrenzaClass = Righe().Find(Function(r) r.Descrizione.Trim.ToLower = descrizione.Trim.ToLower)
        Return If(Riga?.Categoria, String.Empty)
    End Function

    ''' <summary>Rebuilds the table from every record of every year, oldest first, and saves it.</summary>
    Public Sub RiccorrenzeRecalculateAll()
        Tabella = New List(Of RicorrenzaClass)
        AddRicorrenza(Movimenti().OrderBy(Function(m) m.Data))
        SaveTable()
    End Sub
End Class

Public Class SpeseUtilizzate
    Inherits DescrizioniUtilizzate
    Protected Overrides ReadOnly Property NomeXml As String = "SpeseUtilizzate.xml"

    Protected Overrides Function Movimenti() As IEnumerable(Of MovimentoClass)
        Return New Spese With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.LoadTutti()
    End Function
End Class

Public Class EntrateUtilizzate
    Inherits DescrizioniUtilizzate
    Protected Overrides ReadOnly Property NomeXml As String = "EntrateUtilizzate.xml"

    Protected Overrides Function Movimenti() As IEnumerable(Of MovimentoClass)
        Return New Entrate With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.LoadTutti()
    End Function
End Class

''' <summary>The categories in use, each with its count of records; Descrizione holds the category.</summary>
Public MustInherit Class CategorieUtilizzate
    Inherits TabellaRicorrenze

    Protected Overrides Function Chiave(ByVal movimento As MovimentoClass) As String
        Return movimento.Categoria
    End Function
End Class

Public Class CategorieSpeseUtilizzate
    Inherits CategorieUtilizzate
    Protected Overrides ReadOnly Property NomeXml As String = "CategorieSpeseUtilizzate.xml"
End Class

Public Class CategorieEntrateUtilizzate
    Inherits CategorieUtilizzate
    Protected Overrides ReadOnly Property NomeXml As String = "CategorieEntrateUtilizzate.xml"
End Class

''' <summary>A configured (recurring) movement.</summary>
Public Class MovimentoConfiguratoClass
    Public Property Tipo As TipoMovimentoClass
    Public Property Codice As Integer
    Public Property Descrizione As String = String.Empty
    Public Property Importo As Decimal
    Public Property DataInizio As Date
    ''' <summary>1 when the movement has an end date.</summary>
    Public Property DataFineSeleziona As Integer
    Public Property RipetiOgniTipo As Integer
    Public Property RipetiOgni As Integer
    ''' <summary>Date.MinValue when there is none.</summary>
    Public Property DataFine As Date
End Class

''' <summary>The configured movements of the archive in use.</summary>
Public Class MovimentiConfigura
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>The movements of one type. The callers' further arguments don't narrow them.</summary>
    Public Function Load(ByVal tipo As TipoMovimentoClass, ParamArray opzioni() As Object) As List(Of MovimentoConfiguratoClass)
        Return FileXml.Leggi(Of List(Of MovimentoConfiguratoClass))(ConfigurazioniSoftware.PercorsoFilesDB & "MovimentiConfigura.xml").FindAll(Function(m) m.Tipo = tipo)
    End Function
End Class

Public Class ArchivioClass
    Public Property ID As Integer
    Public Property Descrizione As String = String.Empty
End Class

''' <summary>The list of archives, kept in the data folder as NomeXml. Archive 0, the main one, is always among them.</summary>
Public Class Archivi
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public ReadOnly Property NomeXml As String = "Archivi.xml"

    Public ReadOnly Property FileArchivio As String
        Get
            Return Path.Combine(ConfigurazioniSoftware.CartellaDati, NomeXml)
        End Get
    End Property

    ''' <summary>The archives. The callers' flags don't narrow them.</summary>
    Public Function Load(ParamArray opzioni() As Object) As List(Of ArchivioClass)
        Dim Elenco As List(Of ArchivioClass) = FileXml.Leggi(Of List(Of ArchivioClass))(FileArchivio)
        If Not Elenco.Exists(Function(a) a.ID = 0) Then Elenco.Insert(0, New ArchivioClass With {.ID = 0, .Descrizione = "Principale"})
        Return Elenco
    End Function
End Class
