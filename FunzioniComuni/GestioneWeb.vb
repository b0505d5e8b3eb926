''' <summary>
''' Network helpers: whether the network is up, and an FTP session that makes folders and uploads
''' files. ApriFtp keeps the server and credentials that every later request uses.
''' </summary>
Public Class GestioneWeb

    Public ReadOnly Directory As New DirectoryFtp(Me)

    Private Server As String
    Private Credenziali As NetworkCredential

    ''' <summary>True while this machine has a working network connection.</summary>
    Public ReadOnly Property WebSiteIsAvailable As Boolean
        Get
            Return NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
        End Get
    End Property

    ''' <summary>Opens the session and checks it with a listing of the server's root; False when the server can't be reached or refuses.</summary>
    Public Function ApriFtp(ByVal host As String, ByVal utente As String, ByVal password As String, ByVal porta As Integer) As Boolean
        Server = "ftp://" & host & ":" & porta
        Credenziali = New NetworkCredential(utente, password)
        Try
            Elenco("/")
            Return True
        Catch ex As WebException
            Close()
            Return False
        End Try
    End Function

    Public Sub Close()
        Server = Nothing
        Credenziali = Nothing
    End Sub

    Private Function Richiesta(ByVal percorso As String, ByVal metodo As String) As FtpWebRequest
        Dim Ftp As FtpWebRequest = CType(WebRequest.Create(Server & "/" & percorso.TrimStart("/"c)), FtpWebRequest)
        Ftp.Method = metodo
        Ftp.Credentials = Credenziali
        Ftp.KeepAlive = False
        Return Ftp
    End Function

    ''' <summary>The names held by a remote folder.</summary>
    Friend Function Elenco(ByVal percorso As String) As List(Of String)
        Dim Nomi As New List(Of String)
        Using Risposta As WebResponse = Richiesta(percorso.TrimEnd("/"c) & "/", WebRequestMethods.Ftp.ListDirectory).GetResponse(),
              Lettore As New StreamReader(Risposta.GetResponseStream())
            Do While Lettore.Peek() >= 0
                Nomi.Add(Path.GetFileName(Lettore.ReadLine().TrimEnd("/"c)))
            Loop
        End Using
        Return Nomi
    End Function

    ''' <summary>Makes a remote folder; one that is already there is left as it is.</summary>
    Friend Sub CreaCartella(ByVal percorso As String)
        Try
            Richiesta(percorso, WebRequestMethods.Ftp.MakeDirectory).GetResponse().Close()
        Catch ex As WebException When CType(ex.Response, FtpWebResponse)?.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable
        End Try
    End Sub

    Friend Sub Invia(ByVal locale As String, ByVal remoto As String)
        Dim Ftp As FtpWebRequest = Richiesta(remoto, WebRequestMethods.Ftp.UploadFile)
        Using Flusso As Stream = Ftp.GetRequestStream()
            Using Origine As FileStream = IO.File.OpenRead(locale)
                Origine.CopyTo(Flusso)
            End Using
        End Using
        Ftp.GetResponse().Close()
    End Sub

    Public Class DirectoryFtp

        Private ReadOnly Web As GestioneWeb

        Friend Sub New(ByVal web As GestioneWeb)
            Me.Web = web
        End Sub

        ''' <summary>
        ''' A folder name not yet used in <paramref name="remoto"/>: the name itself, else the name
        ''' followed by "_" and the first free number. The folder is made, and its name returned.
        ''' </summary>
        Public Function FindFreePath(ByVal remoto As String, ByVal nome As String) As String
            Web.CreaCartella(remoto)
            Dim Usati As List(Of String) = Web.Elenco(remoto)
            Dim Libero As String = nome
            Dim Numero As Integer = 0
            Do While Usati.Contains(Libero)
                Numero += 1
                Libero = nome & "_" & Numero
            Loop
            Web.CreaCartella(remoto & "/" & Libero)
            Return Libero
        End Function

        ''' <summary>
        ''' Uploads every file of <paramref name="locale"/> that matches <paramref name="filtro"/>,
        ''' subfolders included, into <paramref name="remoto"/>, making the folders it needs.
        ''' False when a folder or a file can't be sent. The callers' further flags don't narrow
        ''' what is sent.
        ''' </summary>
        Public Function Upload(ByVal locale As String, ByVal remoto As String, ByVal filtro As String, ParamArray opzioni() As Object) As Boolean
            Dim Destinazione As String = remoto.TrimEnd("/"c) & "/"
            Try
                Web.CreaCartella(Destinazione)
                For Each FileLocale As String In IO.Directory.GetFiles(locale, filtro)
                    Web.Invia(FileLocale, Destinazione & Path.GetFileName(FileLocale))
                Next
                For Each Cartella As String In IO.Directory.GetDirectories(locale)
                    If Not Upload(Cartella, Destinazione & Path.GetFileName(Cartella), filtro) Then Return False
                Next
                Return True
            Catch ex As WebException
                Return False
            Catch ex As IOException
                Return False
            End Try
        End Function

    End Class

End Class
