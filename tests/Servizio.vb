Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' The service as the tests run it: OnStart on an XPort.ini that the test writes, with a new
''' OUTPUT_PATH holding the terminal's folder T1; Dispose runs OnStop. The test stands in for the
''' terminal over HTTP.
''' </summary>
Public Class Servizio
    Inherits ZGATE

    Public Const MAC As String = "00:11:22:33:44:55"
    Public Const Porta As String = "18080"
    ''' <summary>Where XPort.ini, Log.txt, format.dat, tformat.dat and the backups sit.</summary>
    Public Shared ReadOnly Cartella As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)
    Public ReadOnly Uscita As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Terminale As String = Path.Combine(Uscita, "T1")

    ''' <summary>
    ''' terminale: more lines of the terminal's section; altro: more sections, GLOBAL's lines first.
    ''' </summary>
    Public Sub New(Optional terminale As String = "", Optional altro As String = "")
        Directory.CreateDirectory(Me.Terminale)
        For Each nome As String In {"format.dat", "tformat.dat", "Log.txt"}
            File.Delete(Path.Combine(Cartella, nome))
        Next
        ZGATE.Array_TERM = Nothing
        File.WriteAllText(Path.Combine(Cartella, "XPort.ini"),
            "[GLOBAL]" & vbCrLf & "HTTP_IP=127.0.0.1" & vbCrLf & "HTTP_PORT=" & Porta & vbCrLf &
            "OUTPUT_PATH=" & Uscita & "\" & vbCrLf & altro & vbCrLf &
            "[" & MAC & "]" & vbCrLf & "FOLDER=T1" & vbCrLf & "TERM_NR=7" & vbCrLf & terminale & vbCrLf)
        OnStart(Nothing)
    End Sub

    Public Sub Ferma()
        OnStop()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        OnStop()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' A GET, or a POST of corpo, to the service; the status and the body as text.
    ''' </summary>
    Public Shared Function Chiedi(percorso As String, Optional corpo As String = Nothing) As (Stato As Integer, Testo As String)
        Dim richiesta As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & Porta & percorso), HttpWebRequest)
        richiesta.KeepAlive = False
        richiesta.Timeout = 10000
        If corpo IsNot Nothing Then
            richiesta.Method = "POST"
            Dim dati As Byte() = Encoding.ASCII.GetBytes(corpo)
            Using flusso As Stream = richiesta.GetRequestStream()
                flusso.Write(dati, 0, dati.Length)
            End Using
        End If
        Dim risposta As HttpWebResponse
        Try
            risposta = CType(richiesta.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            risposta = CType(ex.Response, HttpWebResponse)
        End Try
        Using risposta
            Using lettore As New StreamReader(risposta.GetResponseStream(), Encoding.ASCII)
                Return (CInt(risposta.StatusCode), lettore.ReadToEnd())
            End Using
        End Using
    End Function

    ''' <summary>A request of this terminal: "/keepalive", "/batch?id=1"…</summary>
    Public Shared Function Terminal(percorso As String, Optional corpo As String = Nothing) As (Stato As Integer, Testo As String)
        Return Chiedi(percorso & If(percorso.Contains("?"), "&", "?") & "mac=" & MAC, corpo)
    End Function

    ''' <summary>The lines of a file under OUTPUT_PATH, none when it is missing.</summary>
    Public Function Righe(nome As String) As String()
        Dim percorso As String = Path.Combine(Uscita, nome)
        Return If(File.Exists(percorso), File.ReadAllLines(percorso), New String() {})
    End Function
End Class
