Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.IO
Imports C1.C1Zip

Public Class Support

    Public Shared Level_Log As Integer
    ''' <summary>
    ''' APP_NAME names the settings file (APP_NAME.ini in the application directory), prefixes every
    ''' log line, and, when it equals "XPort", selects the backup zip name.
    ''' </summary>
    Public Shared APP_NAME As String
    Public Shared FMT_NAME As String
    Public Shared ANA_NAME As String
    Public Shared TMB_NAME As String
    Public Shared ALLTMB_NAME As String

    ''' <summary>
    ''' These are the ANSI kernel32 profile functions that every INI read and write in this class
    ''' goes through.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' One zip object is shared by every backup call, so compress must create or open the target
    ''' archive before an entry is added.
    ''' </summary>
    Private Shared _zipfile As New C1ZipFile

    Public Shared Function WriteINIString(ByVal Sezione As String, ByVal Key As String, ByVal Valore As String, Optional ByVal NomeFileINI As String = "") As String
        'Write a User-String in User-Section to standard INI file "nomeMIO.ini"
        '=================================================

        If NomeFileINI = "" Then
            ' BaseDirectory ends with a backslash, so GetDirectoryName returns the directory
            ' itself; for example, "C:\app\" becomes "C:\app" and then "C:\app\XPort.ini".
            NomeFileINI = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)
            NomeFileINI = NomeFileINI & "\" & APP_NAME & ".ini"
        End If
        ' The integer result of the API is returned converted to a string, where nonzero means
        ' success.
        WriteINIString = WritePrivateProfileString(Sezione, Key, Valore, NomeFileINI)
    End Function


    Public Shared Function GetINIString(ByVal vsItem As String, ByVal vsDefault As String, ByVal vsSection As String, Optional ByVal NomeFileINI As String = "") As String
        'Read a User-String in User-Section to standard INI file "nomeMIO.ini"
        '======================================================================
        Dim Risultato As Short

        ' predispongo la stringa
        Dim Result As String = New String(" "c, 250)

        ' eseguo la funzione di lettura
        Dim Percorso As String
        If NomeFileINI = "" Then
            Percorso = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)
            NomeFileINI = Percorso & "\" & APP_NAME & ".ini"
        End If

        ' The API copies at most 249 characters plus a terminator into the 250-space buffer and
        ' returns the number of characters copied.
        Risultato = GetPrivateProfileString(vsSection, vsItem, vsDefault, Result, 250, NomeFileINI)

        ' A count of zero, whether from a missing key or an empty value, yields vsDefault; for
        ' example, a stored value of "abc" gives 3 and Left returns "abc" without the trailing
        ' padding.
        If Risultato > 0 Then
            GetINIString = Left(Result, Risultato)
        Else
            GetINIString = vsDefault
        End If

    End Function


    ''' <summary>
    ''' Looks the key up first in the section named by Mac_Add, then in GROUP, then in GLOBAL, and
    ''' returns "" if none has it; an empty value counts as absent.
    ''' </summary>
    Public Shared Function RicercaParametriINI(ByVal Mac_Add As String, ByVal Chiave As String, ByVal GROUP As String) As String

        'Ricerca Profili di connessione
        '==============================

        ' Controlla la presenza del MAC_ADDRESS nella sezione MAC_ADDRESS
        If GetINIString(Chiave, "", Mac_Add) = "" Then

            ' The comparison ignores case, so a GROUP of "global" skips the group step and goes
            ' straight to GLOBAL.
            If UCase(GROUP) = "GLOBAL" Then
                If GetINIString(Chiave, "", "GLOBAL") = "" Then
                    RicercaParametriINI = ""
                    Exit Function
                Else
                    RicercaParametriINI = GetINIString(Chiave, "", "GLOBAL")
                    Exit Function
                End If
            Else
                ' Se non presente, verifica se c'è una sezione che lo riguarda
                If GetINIString(Chiave, "", GROUP) = "" Then
                    If GetINIString(Chiave, "", "GLOBAL") = "" Then
                        RicercaParametriINI = ""
                        Exit Function
                    Else
                        RicercaParametriINI = GetINIString(Chiave, "", "GLOBAL")
                        Exit Function
                    End If
                Else
                    RicercaParametriINI = GetINIString(Chiave, "", GROUP)
                    Exit Function
                End If
            End If

        End If

        RicercaParametriINI = GetINIString(Chiave, "", Mac_Add)
        Exit Function

    End Function


    Public Shared Sub WriteToEventLog(ByVal Entry As String, ByVal LogLevel As Integer)
        Dim TraceFile As String
        Try

            TraceFile = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory) & "\Log.txt"
            ' The LOG_LEVEL string is converted to a number for this comparison, so only entries
            ' whose level is at or below the configured level are written; the default of 0 keeps
            ' only level-0 entries.
            If LogLevel <= GetINIString("LOG_LEVEL", "0", "GLOBAL", "") Then
                File.AppendAllText(TraceFile, APP_NAME & " " & Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & Entry & vbCrLf)
            End If
        Catch
            ' Any failure, including a non-numeric LOG_LEVEL or a file error, is swallowed, so
            ' logging never throws to the caller.
            Err.Clear()
        End Try

    End Sub

    Public Shared Function MD5CalcFile(ByVal TEXTTOCALC As String) As String
        Dim objENC As New System.Text.ASCIIEncoding

        'Crea il calcolatore
        Using objMD5 = New System.Security.Cryptography.MD5CryptoServiceProvider
            'calcola il Digest del testo inserito
            Dim Digest() As Byte
            ' ASCII encoding replaces non-ASCII characters with '?', so texts that differ only in
            ' those characters produce the same digest.
            Digest = objMD5.ComputeHash(objENC.GetBytes(TEXTTOCALC))
            Return ByteArrayToString(Digest)
        End Using
    End Function

    Private Shared Function ByteArrayToString(ByVal arrInput() As Byte) As String
        'converte in stringa il digest
        Dim sb As New System.Text.StringBuilder(arrInput.Length * 2)
        Dim i As Integer
        For i = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next i
        ' Each byte becomes two uppercase hex digits that are then lowered, so 171 becomes "ab"
        ' and a 16-byte MD5 digest becomes 32 characters.
        ByteArrayToString = sb.ToString().ToLower
    End Function

    Public Shared Sub Verifica_Backup_ini()

        Dim NFileBck As String
        NFileBck = "bckZGATE.zip"
        If APP_NAME = "XPort" Then
            NFileBck = "bckXPort.zip"
        End If

        Dim NomeFile, Percorso As String
        Try
            ' The backup runs only during the configured ORA_BACK hour (default "00") and only if
            ' DATA_BACK is not today, so repeated calls back up the settings file at most once a
            ' day.
            If GetINIString("ORA_BACK", "00", "GLOBAL") = Now.ToString("HH") Then

                If GetINIString("DATA_BACK", "", "GLOBAL") <> Now.ToString("yyyyMMdd") Then


                    NomeFile = APP_NAME & ".ini" & Now.ToString("yyyyMMddHHmmss")
                    Percorso = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory) & "\"

                    ' At a change of year, the existing zip is copied to a name carrying the old
                    ' year and then deleted, so a fresh zip starts; for example, DATA_BACK
                    ' 20231231 produces bckXPort_2023.zip, and an empty DATA_BACK produces
                    ' bckXPort_.zip.
                    If Left(GetINIString("DATA_BACK", "", "GLOBAL"), 4) <> Left(Now.ToString("yyyyMMdd"), 4) Then

                        If File.Exists(Percorso & NFileBck) Then
                            File.Copy(Percorso & NFileBck _
                            , Percorso & _
                            Replace(NFileBck, ".zip", "") & "_" & Left(GetINIString("DATA_BACK", "", "GLOBAL"), 4) & ".zip")
                            File.Delete(Percorso & NFileBck)
                        End If

                    End If

                    ' The settings file is copied to a timestamped name so that each day's entry
                    ' in the zip is distinct; the temporary copy is deleted once it has been
                    ' added.
                    File.Copy(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory) & "\" & APP_NAME & ".ini", Percorso & NomeFile, True)
                    compress(Percorso & NFileBck, Percorso & NomeFile)
                    File.Delete(Percorso & NomeFile)


                    ' DATA_BACK is written last, so an exception in any earlier step leaves the
                    ' date unchanged and a later call in the same hour tries the backup again.
                    WriteINIString("GLOBAL", "DATA_BACK", Now.ToString("yyyyMMdd"), "")
                End If
            End If

        Catch ex As Exception
            WriteToEventLog("Error backup file .ini - " & Err.Description, 0)
        End Try

    End Sub

    Private Shared Sub compress(ByVal Dest As String, ByVal SourceFile As String)
        If Not File.Exists(Dest) Then
            _zipfile.Create(Dest)
        Else
            _zipfile.Open(Dest)
        End If

        AddFileList(SourceFile, 0)

    End Sub

    Private Shared Sub AddFileList(ByVal files As String, ByVal pathLevels As Integer)
        ' add files    
        Dim Errori As String = ""

        Dim StartTicks As Long = DateTime.Now.Ticks
        Try

            ' Errors from adding the entry are caught and logged at level 0 rather than rethrown,
            ' so the caller still deletes the temporary copy and records the date.
            _zipfile.Entries.Add(files, pathLevels)
        Catch ex As Exception
            Errori &= vbCrLf & ex.Message
        End Try

        If Errori.Length > 0 Then
            Support.WriteToEventLog("Error backup file .ini - " & Errori, 0)
        End If


    End Sub


End Class
