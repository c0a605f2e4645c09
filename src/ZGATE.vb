Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Reflection
Imports System
Imports System.Net
Imports System.Timers
Imports System.Threading
Imports System.IO

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ZGATE
    Inherits System.ServiceProcess.ServiceBase

    'Structure degli elementi 
    Public Structure TERMINALI
        ''' <summary>
        ''' One TERMINALI entry is kept per terminal section found in the INI file, and OnStop reads
        ''' the entries back to save pending commands.
        ''' </summary>
        Dim Mac_Address As String       'Indirizzo Mac del dispositivo
        Dim FileSent As String          'Nome del file inviato all'apparato (in modalità Batch)
        Dim PathFile As String
        Dim Nome_File As String
        Dim Waiting As Boolean          'Indica che il comando/file è stato inviato
        Dim HRSTOP As String            'Ora di fine scarico (in modalità Online)
        Dim LastIndex As Integer        'Ultima riga processata nel/i file Tmb
        ''' <summary>
        ''' These are the terminal's pending command lines: OnStop writes them to command.cmd when
        ''' the array is not Nothing and holds at least one line.
        ''' </summary>
        Dim array_Ana() As String
        Dim Retry As Integer            'Numero dei retry per ogni comando
        Dim Group As String             'gruppo Appartenenza del/dei terminali
    End Structure
    '                                   
    Public Structure COMANDI
        Dim mac_address As String       'Indirizzo mac del dispositivo
        Dim comando As String           'Comando inviato
    End Structure
    '
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' This is shared by the whole process. StartConnection fills it from index 1, and OnStop walks
    ''' all of its entries.
    ''' </summary>
    Public Shared Array_TERM() As TERMINALI

    Private listener As HttpListener = Nothing
    Private counterKeepAlive As Integer = 0
    Private counterOnline As Integer = 0                       'Serve al lampeggio dei led 2 e 3, finchè vale 1
    Private counterBatch As Integer = 0                        'Serve al lampeggio del led 4, finchè vale 1
    Private httpreply As XPort.X1HTTPReply = New X1HTTPReply

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This is in Finally so the base class is disposed even when disposing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    <MTAThread()>
    Public Shared Sub Main(ByVal args As String())
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase        'Array di servizi da installare

        Try
            Dim Ass_loc As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            Dim InstallParams As String() = Nothing
            Dim Action As String = ""
            ' The first argument is upper-cased, so "-i" and "-I" both install. "-U" puts "/u"
            ' before the assembly path to uninstall. Any other argument throws, and its message
            ' ends in the message box.
            If args.Length > 0 Then
                Select Case args(0).ToUpper
                    Case Is = "-I"
                        ReDim InstallParams(0)
                        InstallParams(0) = Ass_loc
                    Case Is = "-U"
                        ReDim InstallParams(1)
                        InstallParams(0) = "/u"
                        InstallParams(1) = Ass_loc
                    Case Else
                        Throw New ArgumentException("Invalid command line argument.")
                End Select
                ManagedInstallerClass.InstallHelper(InstallParams)
            Else
                ' With no arguments the program runs as a service and returns only when the
                ' service stops.
                ServicesToRun = New System.ServiceProcess.ServiceBase() {New ZGATE}
                System.ServiceProcess.ServiceBase.Run(ServicesToRun)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "peServiceTest Service Install")
        End Try
    End Sub

    'Inizializzazione dell' Oggetto servizio
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceName = "XPort"
    End Sub

    'Start Service
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' These names must be set before StartConnection, which builds the INI path from APP_NAME,
        ' here XPort.ini in the executable's folder.
        Support.APP_NAME = "XPort"
        Support.ANA_NAME = "INPUT_USR"
        Support.FMT_NAME = "FMT_OUTPUT_REC"
        Support.TMB_NAME = "REC"
        Support.ALLTMB_NAME = "ALLREC"

        StartConnection()

    End Sub
    'Stop Service
    Protected Overrides Sub OnStop()

        Dim i As Integer
        For i = 0 To Array_TERM.Count - 1
            ' Entries without commands, including the placeholder at index 0, are skipped.
            If Array_TERM(i).array_Ana IsNot Nothing Then
                If Array_TERM(i).array_Ana.Count > 0 Then
                    ' The path is OUTPUT_PATH plus FOLDER plus "\command.cmd", joined with no
                    ' separator. It relies on StartConnection having made each OUTPUT_PATH end in
                    ' a backslash.
                    IO.File.WriteAllLines(Support.RicercaParametriINI(Array_TERM(i).Mac_Address, "OUTPUT_PATH", Array_TERM(i).Group) + Support.RicercaParametriINI(Array_TERM(i).Mac_Address, "FOLDER", Array_TERM(i).Group) + "\command.cmd", Array_TERM(i).array_Ana)
                End If
            End If
        Next
        'End Service
        If listener IsNot Nothing AndAlso listener.IsListening Then
            Thread.Sleep(100)
            Support.WriteToEventLog("Stop Listening.", 0)
            listener.Stop()
        End If

    End Sub
    'Start http server
    Private Sub StartConnection()

        'Open Configuration File            (Start Comunication With the Terminal)
        If Not System.Net.HttpListener.IsSupported Then
            Support.WriteToEventLog("Windows XP SP2 or Server 2003 is required to use the HttpListener class.", 0)
            ' The method returns before the INI file is read or a listener is created.
            Exit Sub
        End If
        'Se non esiste il parametro "OUTPUT_PATH" nel GLOBAL lo imposto alla directory attuale
        If Support.GetINIString("OUTPUT_PATH", "", "GLOBAL", "") = "" Then
            ' BaseDirectory ends in a backslash, so GetDirectoryName strips it and it is added
            ' back. The stored value is the executable folder ending in "\".
            Support.WriteINIString("GLOBAL", "OUTPUT_PATH", Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) + "\", "")
        End If
        Dim MyFileIni() As String = IO.File.ReadAllLines(Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) + "\" & Support.APP_NAME & ".ini")
        ' Index 0 holds the placeholder, so terminals read from the INI file take slots 1, 2 and
        ' so on.
        Dim indice As Integer = 1
        Dim Nome_Gruppo As String = ""
        'Ricerca dei terminali nel file ini
        If Array_TERM Is Nothing Then
            'creo ma non lo utlizzo settandolo ad un prefisso che non esiste
            ReDim Preserve Array_TERM(0)
            Array_TERM(0).Mac_Address = "xxx99YYY999"
        End If

        'Se non esistono gruppi nel file INI allora Gruppo = GLOBAL
        'se esistono scorro gli array


        For riga As Integer = 0 To MyFileIni.Count - 1

            'Individuo gruppo di terminali o terminale
            If Left(MyFileIni(riga), 1) = "[" Then
                ' A section header with a colon is taken as a terminal. For example,
                ' "[00:11:22:33:44:55]" gets Mac_Address "00:11:22:33:44:55". Headers without a
                ' colon only change the current group.
                If MyFileIni(riga).Contains(":") Then

                    ' ReDim Preserve grows the array by one slot per terminal and keeps the
                    ' entries already read.
                    ReDim Preserve Array_TERM(indice)

                    Array_TERM(indice).Mac_Address = Replace(MyFileIni(riga), "[", "").Replace("]", "")
                    Array_TERM(indice).HRSTOP = ""
                    Array_TERM(indice).Group = Support.GetINIString("GROUP", "GLOBAL", Array_TERM(indice).Mac_Address, "")

                    'Indice array
                    indice += 1
                End If
                ' This runs for terminal and group headers alike, with the brackets kept. They are
                ' stripped only when the name is used as a section at the next write.
                Nome_Gruppo = MyFileIni(riga)
            End If
            'controllo che per ogni gruppo ci sia il relativo output path (che non sia nel GLOBAL)
            If Left(MyFileIni(riga), 11) = "OUTPUT_PATH" And MyFileIni(riga) <> "OUTPUT_PATH=" Then
                If Not Trim(Right(MyFileIni(riga), 1)) = "\" Then
                    Support.WriteINIString(Nome_Gruppo.Replace("[", "").Replace("]", ""), "OUTPUT_PATH", Support.GetINIString("OUTPUT_PATH", "", Nome_Gruppo.Replace("[", "").Replace("]", ""), "") + "\", "")
                End If
            End If


        Next

        'Apre la connessione solo se è già stato avviato in precedenza
        If listener Is Nothing Then listener = New HttpListener()

        If Not listener.IsListening Then
            Try
                ' Parsing only checks that HTTP_PORT is numeric, and the result is discarded. On
                ' failure the event is logged and the listener stays created but not started.
                Integer.Parse(Support.GetINIString("HTTP_PORT", "", "GLOBAL", ""))
            Catch ex As Exception
                Support.WriteToEventLog(ex.ToString, 0)
                Exit Sub
            End Try


            Try
                listener.Prefixes.Add("http://" & Support.GetINIString("HTTP_IP", "*", "GLOBAL", "") & ":" & Support.GetINIString("HTTP_PORT", "", "GLOBAL", "") & "/")

                'Start del Listener HTTP
                listener.Start()

                Support.WriteToEventLog("Listening...", 0)

                'Instanzio il thread che rimarrà sempre in attesa di richieste

                Dim t3 As New Threading.Thread(AddressOf CoreProcessRequest)
                ' CoreProcessRequest runs on its own thread, so StartConnection and OnStart return
                ' while requests are handled.
                t3.Start()
            Catch ex As Exception

                ' The listener is cleared so that a later call to StartConnection builds a new
                ' HttpListener instead of reusing the failed one.
                listener = Nothing
                Support.WriteToEventLog(ex.ToString, 0)
                Exit Sub

            End Try


        End If


    End Sub

    'Attende le richieste dei terminali: ognuna è servita da un Worker su un thread proprio
    Private Sub CoreProcessRequest()
        While listener IsNot Nothing AndAlso listener.IsListening
            Try
                Dim context As HttpListenerContext = listener.GetContext()
                ' Index 0, the placeholder, stands for a MAC that no section of the INI file names.
                Dim indice As Integer = 0
                For i As Integer = 1 To Array_TERM.Count - 1
                    If String.Equals(Array_TERM(i).Mac_Address, context.Request.QueryString(X1HTTPReply.tag_mac), StringComparison.OrdinalIgnoreCase) Then
                        indice = i
                        Exit For
                    End If
                Next
                Dim t4 As New Threading.Thread(AddressOf New X1HTTPDemo.Worker(context, httpreply, indice).ProcessRequest)
                t4.Start()
            Catch ex As Exception
                ' OnStop stops the listener, and GetContext throws: the loop ends without logging.
                If Not listener.IsListening Then Exit While
                Support.WriteToEventLog(ex.ToString, 0)
            End Try
        End While
    End Sub

    Private Sub ZGATE_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub
End Class
