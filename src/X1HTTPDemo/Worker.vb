Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Collections.Concurrent
Imports System
Imports System.Threading

Namespace X1HTTPDemo
Partial Class Worker
    ''' <summary>
    ''' The listener context for the one request this Worker answers; ProcessRequest reads the
    ''' request from it and writes the reply to it.
    ''' </summary>
    Private context As HttpListenerContext
    ''' <summary>
    ''' The default instance is replaced by the constructor argument; the closesocket and delayreply
    ''' flags read later are shared members read through the X1HTTPReply type, not through this
    ''' field.
    ''' </summary>
    Private httpoptions As X1HTTPReply = New X1HTTPReply()
    ''' <summary>
    ''' Index into Array_TERM; every Array_TERM(indice_TERM) lookup in this class, for MAC
    ''' address, group, waiting state or pending file, reads this entry.
    ''' </summary>
    Private indice_TERM As Integer
    Private messagetype As X1MessageType
    ''' <summary>
    ''' One Worker is built per incoming request, and ProcessRequest is then called on it to produce
    ''' the reply.
    ''' </summary>
    Public Sub New(context As HttpListenerContext, replyoptions As X1HTTPReply, Index As Integer)
        Me.context = context
        Me.httpoptions = replyoptions
        Me.indice_TERM = Index
    End Sub
    ''' <summary>
    ''' Replaces the four-character literal sequence backslash-r-backslash-n with a real carriage
    ''' return and line feed, so text typed with escapes in configuration becomes real line breaks.
    ''' </summary>
    Private Function ConvertCrLf(message As String) As String
        Return message.Replace("\r\n", vbCrLf) 'Convert from programmer format
    End Function
    ''' <summary>
    ''' Logs the request, asks HandleMyRequest to build the reply text, may append a pending file's
    ''' bytes after that text on keepalive requests, and writes the result either in one block or in
    ''' timed chunks.
    ''' </summary>
    Public Sub ProcessRequest()
        Dim Trovato As Boolean
        Dim Folder_Files As String = ""
        Dim response As HttpListenerResponse
        Dim responseArray_Files As Byte()

        Try
            Dim log As String = context.Request.HttpMethod & " " & context.Request.Url.ToString()
            WriteToEventLog(log, 1)
            ' Browser icon requests get a 404 status with a plain-text type and no body, and never
            ' reach HandleMyRequest.
            If context.Request.RawUrl = "/favicon.ico" Then
                response = context.Response
                response.ContentType = "text/plain"
                response.StatusCode = 404
                response.Close()
                WriteToEventLog("Not Found", 1)
            Else
                Dim replyString As StringBuilder = New StringBuilder
                ' Every reply body starts with the APP_NAME line, and HandleMyRequest appends its
                ' own lines after it.
                replyString.Append(APP_NAME & vbCrLf)
                ' A False result means there is nothing to send: with closesocket set the client
                ' gets a 404 and the connection is closed, otherwise the response is left
                ' untouched.
                If Not HandleMyRequest(context.Request, replyString) Then
                    If X1HTTPReply.closesocket Then
                        context.Response.StatusCode = 404
                        response = context.Response
                        response.ContentType = "text/plain"
                        response.Close()
                        WriteToEventLog("Not Found", 1)
                    Else
                        WriteToEventLog("Request ignored", 1)
                    End If
                Else
                    ' The reply text is sent as UTF-8 bytes, and any file content is appended
                    ' after those bytes unchanged.
                    Dim responseArray As Byte() = Encoding.UTF8.GetBytes(replyString.ToString())
                    ' A file is only sent when the terminal entry is marked as waiting and names a
                    ' file path.
                    If Array_TERM(indice_TERM).Waiting And Array_TERM(indice_TERM).FileSent <> "" Then Trovato = True
                    ' The pending file is only attached to keepalive requests; all other requests
                    ' get just the text reply even when a file is pending.
                    If Trovato AndAlso context.Request.RawUrl.Contains("/keepalive?") Then
                        Dim fs As FileStream = New FileStream(Array_TERM(indice_TERM).FileSent, FileMode.Open, FileAccess.Read)
                        Dim binaryReader As BinaryReader = New BinaryReader(fs)
                        ' The buffer holds the reply text followed by the whole file, so the file
                        ' starts at the index just after the last text byte.
                        Dim TOT_ARRAY As Long = responseArray.Length + fs.Length
                        ' CInt throws OverflowException when the combined size exceeds
                        ' Integer.MaxValue, and the outer Catch then logs the error with the
                        ' terminal's MAC address.
                        responseArray_Files = New Byte(CInt(TOT_ARRAY - 1)) {}
                        Dim idx1 As Integer = 0
                        ' Copies the text bytes first; idx1 carries on past them so the file loop
                        ' below continues at the next free slot.
                        For idx = 0 To responseArray.Length - 1
                            responseArray_Files.SetValue(responseArray(idx1), idx1)
                            idx1 += 1
                        Next
                        Try
                            ' Reads the file one byte at a time into the tail of the buffer; the
                            ' Finally closes the reader and the stream even if a read fails.
                            For idx = 0 To fs.Length - 1
                                responseArray_Files(idx1) = binaryReader.ReadByte
                                idx1 += 1
                            Next
                        Finally
                            binaryReader.Close()
                            fs.Close()
                        End Try

                    Else
                        ' With no file to attach, the buffer is a plain copy of the reply text
                        ' bytes.
                        ReDim responseArray_Files(0 To responseArray.Length - 1)
                        For idx = 0 To responseArray.Length - 1
                            responseArray_Files.SetValue(responseArray(idx), idx)
                        Next
                    End If

                    response = context.Response
                    response.ContentType = "text/plain"
                    ' ContentLength64 is set to the full size, including any file, before anything
                    ' is written, and the delayed path below must deliver exactly that many bytes.
                    response.ContentLength64 = responseArray_Files.Length

                    ' Delayed mode sends 10 bytes per second. For a 25-byte body, bytes 0-9 and
                    ' 10-19 go out in the loop, the loop stops at offset 20 because 30 exceeds 25,
                    ' and the last 5 bytes are written afterwards.
                    If X1HTTPReply.delayreply Then
                        For i As Integer = 0 To responseArray_Files.Length - 1 Step 10
                            ' Stops before a partial chunk; the Mod 10 step below sends the
                            ' remaining bytes.
                            If i + 10 > responseArray_Files.Length Then Exit For
                            response.OutputStream.Write(responseArray_Files, i, 10)
                            Thread.Sleep(1000)
                        Next
                        Dim remains As Integer
                        ' A body whose length is an exact multiple of 10 leaves a remainder of 0,
                        ' so nothing extra is written.
                        remains = responseArray_Files.Length Mod 10
                        If remains <> 0 Then
                            response.OutputStream.Write(responseArray_Files, responseArray_Files.Length - remains, remains)
                        End If
                    Else
                        response.OutputStream.Write(responseArray_Files, 0, responseArray_Files.Length)
                    End If

                    ' Closing the output stream ends the body; the response itself is only closed
                    ' below when closesocket is set.
                    response.OutputStream.Close()

                    ' Line breaks are turned into spaces so the whole reply fits on one log line.
                    WriteToEventLog("Reply: " & replyString.Replace(vbCrLf, " ").ToString(), 1)
                    If X1HTTPReply.closesocket Then response.Close()
                    Verifica_Backup_ini()
                End If
            End If
        Catch ex As Exception
            ' Any failure, including a missing pending file or an oversized buffer, is logged at
            ' level 0 together with the terminal's MAC address, and the connection is dropped with
            ' no reply.
            WriteToEventLog("Error: " & ex.Message & " - " & Array_TERM(indice_TERM).Mac_Address, 0)
            context.Response.Abort()
        End Try
    End Sub
    ''' <summary>
    ''' Writes one transaction to up to six output pairs, numbered by an empty suffix and 1 to 5,
    ''' and on the last pass also to the access file and the portal file when those are configured.
    ''' </summary>
    Private Sub SaveToFile(transaction As String, Current_MAC As String, Current_GROUP As String)
        Dim sFileToWrite As String
        Dim sFileAccToWrite As String
        Dim TMB_CONV As String
        ' An empty or null transaction writes nothing at all.
        If Not String.IsNullOrEmpty(transaction) Then
            Dim ext As Integer
            ' Pass 0 uses the key names with no suffix and passes 1 to 5 append the digit, so the
            ' keys are TMB_NAME, TMB_NAME1 and so on, with the matching FMT_NAME key chosen inside
            ' ConvertiFile.
            For ext = 0 To 5
                ' A pass is only written when either the main file key or the cumulative file key
                ' for that suffix has a value.
                If RicercaParametriINI(Current_MAC, TMB_NAME & IIf(ext = 0, "", CStr(ext)), Current_GROUP) <> "" Or RicercaParametriINI(Current_MAC, ALLTMB_NAME & IIf(ext = 0, "", CStr(ext)), Current_GROUP) <> "" Then
                    'creo TMB
                    TMB_CONV = ConvertiFile(transaction, IIf(ext = 0, "", CStr(ext)), Current_MAC, Current_GROUP)
                    sFileToWrite = ""
                    ' An empty conversion leaves the whole loop, so later suffixes and the access
                    ' and portal outputs of the last pass are skipped as well.
                    If TMB_CONV = "" Then Exit For
                    ' A configured name that already holds a folder is used as it is; a bare file
                    ' name is placed under OUTPUT_PATH.
                    If Path.GetDirectoryName(RicercaParametriINI(Current_MAC, TMB_NAME & IIf(ext = 0, "", CStr(ext)), Current_GROUP)) <> "" Then
                        'con path
                        If File.Exists(RicercaParametriINI(Current_MAC, "OUTPUT_PATH", Array_TERM(indice_TERM).Group) & RicercaParametriINI(Current_MAC, "FOLDER", Array_TERM(indice_TERM).Group) & "\Lock.lck") Then
                            sFileToWrite = RicercaParametriINI(Current_MAC, TMB_NAME & IIf(ext = 0, "", CStr(ext)), Current_GROUP) & ".$$$"
                        Else
                            sFileToWrite = RicercaParametriINI(Current_MAC, TMB_NAME & IIf(ext = 0, "", CStr(ext)), Current_GROUP)
                        End If
                    Else
                        If File.Exists(RicercaParametriINI(Current_MAC, "OUTPUT_PATH", Array_TERM(indice_TERM).Group) & RicercaParametriINI(Current_MAC, "FOLDER", Array_TERM(indice_TERM).Group) & "\Lock.lck") Then
                            sFileToWrite = RicercaParametriINI(Current_MAC, "OUTPUT_PATH", Array_TERM(indice_TERM).Group) & RicercaParametriINI(Current_MAC, TMB_NAME & IIf(ext = 0, "", CStr(ext)), Current_GROUP) & ".$$$"
                        Else
                            sFileToWrite = RicercaParametriINI(Current_MAC, "OUTPUT_PATH", Array_TERM(indice_TERM).Group) & RicercaParametriINI(Current_MAC, TMB_NAME & IIf(ext = 0, "", CStr(ext)), Current_GROUP)
                        End If

                    End If

                    ' A target whose folder does not exist is blanked, and Scrivi_File then skips
                    ' it rather than creating the folder.
                    If sFileToWrite <> "" Then
                        If Not System.IO.Directory.Exists(Path.GetDirectoryName(sFileToWrite)) Then
                            sFileToWrite = ""
                        End If
                    End If
                    '***********
                    sFileAccToWrite = ""

                    ' The cumulative file ignores Lock.lck and is always written to its own name.
                    If RicercaParametriINI(Current_MAC, ALLTMB_NAME & IIf(ext = 0, "", CStr(ext)), Current_GROUP) <> "" Then
                        If Path.GetDirectoryName(RicercaParametriINI(Current_MAC, ALLTMB_NAME & IIf(ext = 0, "", CStr(ext)), Array_TERM(indice_TERM).Group)) <> "" Then
                            sFileAccToWrite = RicercaParametriINI(Current_MAC, ALLTMB_NAME & IIf(ext = 0, "", CStr(ext)), Array_TERM(indice_TERM).Group)
                        Else
                            sFileAccToWrite = RicercaParametriINI(Current_MAC, "OUTPUT_PATH", Array_TERM(indice_TERM).Group) & RicercaParametriINI(Current_MAC, ALLTMB_NAME & IIf(ext = 0, "", CStr(ext)), Array_TERM(indice_TERM).Group)
                        End If
                    End If
                    If sFileAccToWrite <> "" Then
                        If Not System.IO.Directory.Exists(Path.GetDirectoryName(sFileAccToWrite)) Then
                            sFileAccToWrite = ""
                        End If
                    End If

                    ' Both targets get the same converted line; an empty target is skipped by
                    ' Scrivi_File.
                    Scrivi_File(sFileToWrite, sFileAccToWrite, TMB_CONV, False)

                End If
                ' The last pass also runs the extra outputs, whether or not suffix 5 itself was
                ' configured.
                If ext = 5 Then
                    ' The access file is only written when an Accessi subfolder exists under the
                    ' terminal's folder.
                    If Directory.Exists(RicercaParametriINI(Current_MAC, "OUTPUT_PATH", Array_TERM(indice_TERM).Group) & RicercaParametriINI(Current_MAC, "FOLDER", Array_TERM(indice_TERM).Group) & "\Accessi\") Then
                        ' The _ACC format suffix makes ConvertiFile map the direction through
                        ' Ritorna_Verso_ACC instead of the plain entry and exit codes.
                        TMB_CONV = ConvertiFile(transaction, "_ACC", Current_MAC, Current_GROUP)
                        sFileToWrite = RicercaParametriINI(Current_MAC, "OUTPUT_PATH", Array_TERM(indice_TERM).Group) & RicercaParametriINI(Current_MAC, "FOLDER", Array_TERM(indice_TERM).Group) & "\Accessi\accessi.dat"
                        Scrivi_File(sFileToWrite, "", TMB_CONV, False)
                    End If
                    '#Z-PORTAL_ENABLED=Y
                    'Scrittura file Z-PORTAL
                    If RicercaParametriINI(Current_MAC, "Z-PORTAL_ENABLED", Array_TERM(indice_TERM).Group) = "Y" Then
                        Dim tmb_filename As String
                        ' The portal record uses the _PORTAL format suffix and is written under
                        ' GROUP_PATH.
                        TMB_CONV = ConvertiFile(transaction, "_PORTAL", Current_MAC, Current_GROUP)
                        ' An empty Z-PORTAL_FILENAME falls back to TMB.DAT in every path built
                        ' below.
                        tmb_filename = RicercaParametriINI(Current_MAC, "Z-PORTAL_FILENAME", Array_TERM(indice_TERM).Group)
                        ' As with the other outputs, Lock.lck in the group folder diverts records
                        ' to the .$$$ sidecar.
                        If File.Exists(RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(indice_TERM).Group) & "Lock.lck") Then
                            sFileToWrite = RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(indice_TERM).Group) & IIf(tmb_filename = "", "TMB.DAT", tmb_filename) & ".$$$"
                        Else
                            ' With no lock, any records collected in the sidecar during an earlier
                            ' lock are appended to the main file and the sidecar is deleted before
                            ' the new record goes in, so records stay in arrival order.
                            sFileToWrite = RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(indice_TERM).Group) & IIf(tmb_filename = "", "TMB.DAT", tmb_filename)
                            If File.Exists(RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(indice_TERM).Group) & IIf(tmb_filename = "", "TMB.DAT", tmb_filename) & ".$$$") Then
                                File.AppendAllText(sFileToWrite, File.ReadAllText(RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(indice_TERM).Group) & IIf(tmb_filename = "", "TMB.DAT", tmb_filename) & ".$$$"))
                                File.Delete(RicercaParametriINI(Current_MAC, "GROUP_PATH", Array_TERM(indice_TERM).Group) & IIf(tmb_filename = "", "TMB.DAT", tmb_filename) & ".$$$")
                            End If
                        End If
                        ' The portal file is written with hide set, so Scrivi_File marks it hidden
                        ' after writing.
                        Scrivi_File(sFileToWrite, "", TMB_CONV, True)
                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Appends one line to each non-empty target in ASCII, making up to three attempts when a write
    ''' throws; the third failure is thrown to the caller.
    ''' </summary>
    Private Sub Scrivi_File(sFileToWrite As String, sFileAccToWrite As String, TMB_CONV As String, hide As Boolean)
        ' Tentativo counts attempts starting at 1; the third failure raises it to 4 and is
        ' thrown.
        Dim Tentativo As Integer = 1
        Dim Completato As Boolean = False
        Dim Scritto As Boolean = False
        ' The loop runs until Completato becomes True after a pass with no exception.
        Do While Not Completato
            Try
                If sFileToWrite <> "" And Not Scritto Then
                    ' The StreamWriter opens in append mode and creates the file when it is
                    ' missing, so each call adds exactly one line.
                    Using sw As New StreamWriter(sFileToWrite, True, System.Text.Encoding.ASCII)
                        sw.WriteLine(TMB_CONV)
                        sw.Close()
                        Completato = True
                    End Using
                    Scritto = True
                End If
                If sFileAccToWrite <> "" Then
                    Using sw As New StreamWriter(sFileAccToWrite, True, System.Text.Encoding.ASCII)
                        sw.WriteLine(TMB_CONV)
                        sw.Close()
                        Completato = True
                    End Using
                End If
                ' Reaching here means both writes succeeded or were skipped, which also ends the
                ' loop when both targets are empty.
                Completato = True
            Catch
                ' A retry skips the first target once it is written.
                Tentativo += 1
                If Tentativo <= 3 Then
                    Completato = False
                Else
                    Throw
                End If
                Err.Clear()
            End Try
        Loop
        ' SetAttributes replaces the file's attributes with Hidden alone.
        If hide Then File.SetAttributes(sFileToWrite, FileAttributes.Hidden)
    End Sub

    ''' <summary>
    ''' Assigns value to the ByRef target and returns the same value, so an assignment can be used
    ''' inside an expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Turns a comma-separated transaction into one output line. The fields are date (yyyyMMdd),
    ''' time (hhmmss), direction, badge code, reason code and a numeric control code, in that order.
    ''' The layout comes from format.dat when it exists, otherwise from tformat.dat, otherwise the
    ''' transaction is returned as it is.
    ''' </summary>
    Public Function ConvertiFile(TMB As String, id As String, Current_MAC As String, Current_GROUP As String) As String
        Dim Formato As String = ""
        Dim verso_entrata As String = ""
        Dim Verso_uscita As String = ""
        Dim parametro As String
        ' The format key is the FMT_NAME setting for this terminal, with id appended, such as an
        ' empty suffix, a digit, _ACC or _PORTAL.
        parametro = RicercaParametriINI(Current_MAC, FMT_NAME & id, Current_GROUP)
        Dim rTMB As String
        ' Both format files are looked for in the application's base directory.
        If File.Exists(Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat") Then
            Dim content() As String = File.ReadAllLines(Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\format.dat")
            Dim indice As Integer
            For indice = 0 To content.Count - 1
                ' format.dat is fixed-width, with the key at the start of the line; the first line
                ' beginning with the key wins.
                If Left(content(indice), Len(parametro)) = parametro Then
                    ' The layout sits in columns 43 to 107, the entry code in 108 to 110 and the
                    ' exit code in 112 to 114, each trimmed.
                    Formato = Trim(Mid(content(indice), 43, 65))
                    verso_entrata = Trim(Mid(content(indice), 108, 3))
                    Verso_uscita = Trim(Mid(content(indice), 112, 3))
                    Exit For
                End If
            Next


            indice = 0
            If Formato <> "" Then
                rTMB = ""
                ' A transaction with no comma gives a single element and is returned unchanged.
                Dim SplitTMB() As String = TMB.Split(",")
                If SplitTMB.Count = 1 Then Return TMB

                ' Only control codes up to 70 are formatted; a higher code leaves rTMB empty, and
                ' SaveToFile stops on the empty result.
                If Integer.Parse(SplitTMB(5)) <= 70 Then
                    Dim percentuale As Boolean = False
                    ' The layout is scanned one character at a time: a percent sign starts a
                    ' directive, optional digits or a minus sign give its width, and the next
                    ' letter names the field.
                    Dim Formato_array() As Char = Formato.ToCharArray

                    Dim percentuale_str As String = ""
                    Dim IsRightLeft As Boolean = False
                    Dim Count As Double
                    For indice = 0 To Formato_array.Count - 1
                        ' The percent sign itself is never copied to the output.
                        If Formato_array(indice) = "%" Then
                            percentuale = True
                            Continue For
                        End If
                        If percentuale Then
                            ' Width characters are gathered as text and read with Val when the
                            ' field letter arrives.
                            If IsNumeric(Formato_array(indice)) Or Formato_array(indice) = "-" Then
                                percentuale_str &= Formato_array(indice)
                            Else

                                Select Case Formato_array(indice).ToString
                                    Case "t" 'Terminale
                                        ' A positive width pads the value on the left with zeros
                                        ' and keeps its rightmost characters; a negative width
                                        ' pads on the right and keeps the leftmost characters.
                                        ' With TERM_NR 12, %t gives 0012 and %-6t gives 120000.
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            Else
                                                IsRightLeft = True
                                                Count = Math.Abs(Val(percentuale_str))
                                            End If
                                        Else
                                            Count = 4
                                        End If
                                        If IsRightLeft Then
                                            ' Left-aligned: value first, then zeros, cut to Count
                                            ' characters.
                                            rTMB &= Left(RicercaParametriINI(Current_MAC, "TERM_NR", Array_TERM(indice_TERM).Group) & New String("0", Count), Count)
                                        Else
                                            ' Right-aligned: zeros first, then the value, keeping
                                            ' the last Count characters, which also truncates
                                            ' longer values from the left.
                                            rTMB &= Right(New String("0", Count) & RicercaParametriINI(Current_MAC, "TERM_NR", Array_TERM(indice_TERM).Group), Count)
                                        End If
                                    ' Same padding rules as %t over the same TERM_NR value, but
                                    ' with a default width of 3.
                                    Case "i" 'Codici estesi aziende integrate
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            Else
                                                IsRightLeft = True
                                                Count = Math.Abs(Val(percentuale_str))
                                            End If
                                        Else
                                            Count = 3
                                        End If
                                        If IsRightLeft Then
                                            rTMB &= Left(RicercaParametriINI(Current_MAC, "TERM_NR", Array_TERM(indice_TERM).Group) & New String("0", Count), Count)
                                        Else
                                            rTMB &= Right(New String("0", Count) & RicercaParametriINI(Current_MAC, "TERM_NR", Array_TERM(indice_TERM).Group), Count)
                                        End If
                                    ' The reason code, field 4, with a default width of 10
                                    ' zero-padded digits.
                                    Case "n" 'Causale
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            Else
                                                IsRightLeft = True
                                                Count = Math.Abs(Val(percentuale_str))
                                            End If
                                        Else
                                            Count = 10
                                        End If
                                        If IsRightLeft Then
                                            rTMB &= Left(SplitTMB(4) & New String("0", Count), Count)
                                        Else
                                            rTMB &= Right(New String("0", Count) & SplitTMB(4), Count)
                                        End If
                                    ' The direction writes a code rather than a width-bound value;
                                    ' without _ACC, direction 0 gives the exit code from
                                    ' format.dat and any other value gives the entry code.
                                    Case "v" 'Verso
                                        If id = "_ACC" Then
                                            rTMB &= Ritorna_Verso_ACC(SplitTMB(2), SplitTMB(5), Verso_uscita, verso_entrata)
                                        Else
                                            If SplitTMB(2) = "0" Then
                                                rTMB &= Verso_uscita
                                            Else
                                                rTMB &= verso_entrata
                                            End If
                                        End If
                                    ' Date parts are fixed slices of the yyyyMMdd field: day from
                                    ' position 7, month from 5. A negative width is ignored and
                                    ' Count keeps its earlier value.
                                    Case "g"
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            End If
                                        Else
                                            Count = 2
                                        End If
                                        rTMB &= Mid(SplitTMB(0), 7, Count)
                                    Case "m"
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            End If
                                        Else
                                            Count = 2
                                        End If
                                        rTMB &= Mid(SplitTMB(0), 5, Count)
                                    ' Year width picks a right-hand slice of the four year digits:
                                    ' %a gives positions 3-4, %4a all four, %3a positions 2-4 and
                                    ' %1a position 4.
                                    Case "a"
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            End If
                                        Else
                                            Count = 2
                                        End If
                                        ' Widths above 4 are capped at 4.
                                        If Count > 4 Then Count = 4
                                        If Count = 2 Then
                                            rTMB &= Mid(SplitTMB(0), 3, Count)
                                        ElseIf Count = 4 Then
                                            rTMB &= Mid(SplitTMB(0), 1, Count)
                                        ElseIf Count = 3 Then
                                            rTMB &= Mid(SplitTMB(0), 2, Count)
                                        ElseIf Count = 1 Then
                                            rTMB &= Mid(SplitTMB(0), 4, Count)
                                        End If
                                    ' Hours come from positions 1-2 of the hhmmss field and
                                    ' minutes, under M, from positions 3-4.
                                    Case "H"
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            End If
                                        Else
                                            Count = 2
                                        End If
                                        rTMB &= Mid(SplitTMB(1), 1, Count)
                                    Case "M"
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            End If
                                        Else
                                            Count = 2
                                        End If
                                        rTMB &= Mid(SplitTMB(1), 3, Count)
                                    ' The badge code, field 3, with a default width of 6. With
                                    ' badge 345, %-6c gives 345000 and %c gives 000345.
                                    Case "c"
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            Else
                                                IsRightLeft = True
                                                Count = Math.Abs(Val(percentuale_str))
                                            End If
                                        Else
                                            Count = 6
                                        End If
                                        If IsRightLeft Then
                                            rTMB &= Left(SplitTMB(3) & New String("0", Count), Count)
                                        Else
                                            rTMB &= Right(New String("0", Count) & SplitTMB(3), Count)
                                        End If
                                    ' %b emits Count spaces, one by default.
                                    Case "b"
                                        If percentuale_str <> "" Then
                                            If Val(percentuale_str) > 0 Then
                                                Count = Val(percentuale_str)
                                            End If
                                        Else
                                            Count = 1
                                        End If
                                        rTMB &= New String(" ", Count)
                                End Select

                                ' The directive state is cleared after every field letter,
                                ' including letters the Select does not recognise, which add
                                ' nothing to the output.
                                percentuale_str = ""
                                IsRightLeft = False
                                percentuale = False

                            End If

                            'Codice formato
                        Else
                            ' Any character outside a directive is copied as a literal, and a
                            ' stray width that had no letter after it is dropped.
                            rTMB &= Formato_array(indice)
                            percentuale = False
                            IsRightLeft = False
                            percentuale_str = ""
                        End If
                    Next
                End If
            Else
                ' A key that has no line in format.dat returns the transaction unchanged.
                rTMB = TMB
            End If
        ElseIf File.Exists(Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat") Then
            ' tformat.dat is read as an INI file: the section is the format key, FORMAT holds a
            ' template, and IN and OUT default to 1 and 0.
            If GetINIString("FORMAT", "", parametro, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat") <> "" Then
                Dim indice As Integer = 0
                rTMB = ""
                Formato = GetINIString("FORMAT", "", parametro, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat")
                verso_entrata = GetINIString("IN", "1", parametro, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat")
                Verso_uscita = GetINIString("OUT", "0", parametro, Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\tformat.dat")
                ' As above, a transaction without commas is returned unchanged.
                Dim SplitTMB() As String = TMB.Split(",")
                If SplitTMB.Count = 1 Then Return TMB

                ' The template is copied and each run of placeholder letters is overwritten in
                ' place by the Mid statement, from the letter's first occurrence to its last. With
                ' TERM_NR 7, a run of TTT becomes 007.
                rTMB = Formato
                For indice = 0 To 4
                    Select Case indice
                        ' Date placeholders: exactly two or four Y take the short or full year,
                        ' and M and D take the month and day digits. This pass runs before the
                        ' time pass, so upper-case M means month and lower-case m means minute.
                        Case 0
                            'ANNO MESE GIORNO
                            'leggo formato
                            If rTMB.LastIndexOf("Y") - rTMB.IndexOf("Y") + 1 = 2 Then
                                ' A Y run of any other length is left as letters in the output.
                                Mid(rTMB, rTMB.IndexOf("Y") + 1, 2) = Mid(SplitTMB(indice), 3, 2)
                            ElseIf rTMB.LastIndexOf("Y") - rTMB.IndexOf("Y") + 1 = 4 Then
                                Mid(rTMB, rTMB.IndexOf("Y") + 1, 4) = Left(SplitTMB(indice), 4)
                            End If
                            If rTMB.IndexOf("M") >= 0 Then Mid(rTMB, rTMB.IndexOf("M") + 1, rTMB.LastIndexOf("M") - rTMB.IndexOf("M") + 1) = Mid(SplitTMB(indice), 5, 2)
                            If rTMB.IndexOf("D") >= 0 Then Mid(rTMB, rTMB.IndexOf("D") + 1, rTMB.LastIndexOf("D") - rTMB.IndexOf("D") + 1) = Mid(SplitTMB(indice), 7, 2)
                        Case 1
                            ' Time placeholders h, m and s take positions 1-2, 3-4 and 5-6 of the
                            ' hhmmss field.
                            If rTMB.IndexOf("h") >= 0 Then Mid(rTMB, rTMB.IndexOf("h") + 1, rTMB.LastIndexOf("h") - rTMB.IndexOf("h") + 1) = Mid(SplitTMB(indice), 1, 2)
                            If rTMB.IndexOf("m") >= 0 Then Mid(rTMB, rTMB.IndexOf("m") + 1, rTMB.LastIndexOf("m") - rTMB.IndexOf("m") + 1) = Mid(SplitTMB(indice), 3, 2)
                            If rTMB.IndexOf("s") >= 0 Then Mid(rTMB, rTMB.IndexOf("s") + 1, rTMB.LastIndexOf("s") - rTMB.IndexOf("s") + 1) = Mid(SplitTMB(indice), 5, 2)
                        Case 2
                            'CHECK CHE ENTRATA -  USCITA
                            If rTMB.IndexOf("V") >= 0 Then Mid(rTMB, rTMB.IndexOf("V") + 1, rTMB.LastIndexOf("V") - rTMB.IndexOf("V") + 1) = IIf(Mid(SplitTMB(indice), 1, 2) = "1", verso_entrata, Verso_uscita)
                        ' Direction: only a field equal to 1 gives the IN code; any other value,
                        ' including 0, gives the OUT code.
                        Case 3
                            'Codice azienda ID
                            If rTMB.IndexOf("X") >= 0 Then Mid(rTMB, rTMB.IndexOf("X") + 1, rTMB.LastIndexOf("X") - rTMB.IndexOf("X") + 1) = IIf(SplitTMB(indice) = "", New String("0", rTMB.LastIndexOf("X") - rTMB.IndexOf("X") + 1), Right(New String("0", rTMB.LastIndexOf("X") - rTMB.IndexOf("X") + 1) & SplitTMB(indice), rTMB.LastIndexOf("X") - rTMB.IndexOf("X") + 1))
                        ' An empty badge fills the X run with zeros; otherwise the badge is
                        ' zero-padded on the left to the run's width.
                        Case 4
                            'Causale Evento
                            If rTMB.IndexOf("C") >= 0 Then Mid(rTMB, rTMB.IndexOf("C") + 1, rTMB.LastIndexOf("C") - rTMB.IndexOf("C") + 1) = Right(New String("0", rTMB.LastIndexOf("C") - rTMB.IndexOf("C") + 1) & SplitTMB(indice), rTMB.LastIndexOf("C") - rTMB.IndexOf("C") + 1)
                    End Select
                Next
                ' The terminal number is filled after the loop, zero-padded to the width of the T
                ' run.
                If rTMB.IndexOf("T") >= 0 Then Mid(rTMB, rTMB.IndexOf("T") + 1, rTMB.LastIndexOf("T") - rTMB.IndexOf("T") + 1) = Right(New String("0", rTMB.LastIndexOf("T") - rTMB.IndexOf("T") + 1) & RicercaParametriINI(Current_MAC, "TERM_NR", Array_TERM(indice_TERM).Group), rTMB.LastIndexOf("T") - rTMB.IndexOf("T") + 1)
            Else
                rTMB = TMB
            End If
        Else
            ' With neither format file present, the transaction is written exactly as it arrived.
            rTMB = TMB
        End If
        Return rTMB
    End Function
    ''' <summary>
    ''' Returns a whole number from 33 to 58, since the upper bound of Random.Next is exclusive,
    ''' converted to a String on return.
    ''' </summary>
    Private Function genera_Random() As String
        ' A new Random is seeded from the clock on each call, so calls made close together can
        ' return the same number.
        Dim Random_N As New Random()
        Dim MN, MX, Numero As Integer
        MN = 33
        MX = 59
        Numero = Random_N.Next(MN, MX)
        Return Numero
    End Function
    ''' <summary>
    ''' Maps the control code to a single access-direction character; codes without a Case fall back
    ''' to the configured exit or entry code chosen from the direction field.
    ''' </summary>
    Private Function Ritorna_Verso_ACC(Verso_Vero As String, Campi_Controllo As String, default_Uscita As String, Default_Entrata As String)
        Dim Codice_Verso As String
        ' The control field arrives as a String and is compared against the numeric Case values.
        Select Case Campi_Controllo
            Case 33
                'ACCESSO CONSENTITO
                Return "a"
            Case 34
                'ANTICIPATO
                Return "b"
            Case 35
                Return "9"
            Case 36
                Return "9"
            Case 37
                Return "A"
            Case 38
                Return "C"
            Case 39
                Return "7"
            Case 41
                'END_W
                Return "c"
            Case 42
                'START_F
                Return "d"
            Case 44
                Return "8"
            Case 45
                'USCITA_F
                Return "e"
            Case 51
                'inizio pag
                Return "f"
            Case 52
                Return "A"
            Case 53
                'USCITA _1
                Return "h"
            Case 54
                'USCITA _2
                Return "i"
            Case 55
                'USCITA _3
                Return "j"
            Case 56
                Return "l"
            Case 59
                Return "m"
        End Select
        'FUNZIONE ENTRATA , USCITA
        If Verso_Vero = "0" Then
            ' Direction 0 means exit and any other value means entry, matching the plain v
            ' directive in ConvertiFile.
            Codice_Verso = default_Uscita
        Else
            Codice_Verso = Default_Entrata
        End If
        Return Codice_Verso
    End Function
    ''' <summary>
    ''' Rewrites an alarm schedule file into comma lines of time, relay and code followed by one 0
    ''' or 1 flag per day. It accepts two input forms: comma-separated lines and fixed 16-character
    ''' lines.
    ''' </summary>
    Public Shared Sub Converti_File_Allarmi(Input As String, output As String, Rele As String, Festivi As String)
        Dim Linea As String


        Dim Array_Split1() As String
        ' The whole input is read at once, and the output replaces any existing file only at the
        ' end.
        Dim contenuto_File() As String = File.ReadAllLines(Input)
        Linea = ""

        Dim Stringa_output As String = ""
        For idx = 0 To contenuto_File.Count - 1

            ' Blank lines and lines starting with # are skipped.
            If Left(contenuto_File(idx), 1) <> "#" And Trim(contenuto_File(idx)) <> "" Then
                Linea = ""


                If contenuto_File(idx).Contains(",") Then
                    ' In the comma form the first field is ignored, the second is a time whose
                    ' colons are removed, the third is copied, and each later field adds a flag.
                    Array_Split1 = contenuto_File(idx).Split(",")
                    For index_N = 0 To Array_Split1.Count - 1
                        If index_N > 0 Then
                            'olta i doppi punti
                            Array_Split1(index_N) = Trim(Array_Split1(index_N))
                            If index_N = 1 Then
                                ' An empty Rele gives relay 1.
                                Linea = Replace(Array_Split1(index_N), ":", "") & "," & IIf(Rele = "", "1", Rele) & ","
                            ElseIf index_N = 2 Then
                                Linea &= Array_Split1(index_N) & ","
                            ElseIf index_N > 2 Then
                                ' Only the exact text NO gives 0; any other value gives 1. With
                                ' fields X, 08:30, 2, YES, YES, NO, YES, YES, NO, NO and empty
                                ' Rele and Festivi, the line becomes 0830,1,2,11011000.
                                Linea &= IIf(Array_Split1(index_N) = "NO", "0", "1")
                            End If
                        End If
                    Next
                    ' The holiday flag is appended last: 0 when Festivi is empty, otherwise 1.
                    Linea &= IIf(Festivi = "", "0", "1")
                Else
                    ' In the fixed form, characters 1-4, 5 and 6-7 become the first three fields;
                    ' character 8 is skipped.
                    If Len(contenuto_File(idx)) = 16 Then
                        Linea = Left(contenuto_File(idx), 4) & "," & Mid(contenuto_File(idx), 5, 1) & "," & Mid(contenuto_File(idx), 6, 2) & ","
                        ' Characters 9 to 16 each add 1 for X and 0 for anything else.
                        For index2 = 9 To 16
                            If Mid(contenuto_File(idx), index2, 1) = "X" Then
                                Linea &= "1"
                            Else
                                Linea &= "0"
                            End If
                        Next
                    End If
                End If
                'costruzione file allarmi.
                If Linea <> "" And Right(Replace(Linea, ",", ""), 8) <> "00000000" Then
                    ' A line in neither form is dropped. A line is kept only if the last eight flag
                    ' characters, with commas removed, are not all zero. In the example above the last
                    ' eight are 11011000, so the line is kept.
                    Stringa_output &= Linea & vbCrLf

                End If
            End If
        Next
        File.WriteAllText(output, Stringa_output)
    End Sub
    ''' <summary>
    ''' Rewrites a reason-code file into lines of code and description, with the code taken from the
    ''' first two characters.
    ''' </summary>
    Public Shared Sub Converti_File_Causali(Input As String, output As String)
        Dim Array_split() As String
        Dim Linea As String
        Array_split = File.ReadAllLines(Input)
        Linea = ""
        For idx = 0 To Array_split.Count - 1
            ' Only lines starting with a digit are read; headers and text lines are skipped.
            If IsNumeric(Left(Array_split(idx), 1)) Then
                ' A line with no description after its two-character code is dropped. A line
                ' reading 05 Holiday becomes 05,Holiday.
                If Trim(Mid(Array_split(idx), 3)) <> "" Then

                    Linea &= Left(Array_split(idx), 2) & "," & Trim(Mid(Array_split(idx), 3)) & vbCrLf

                End If
            End If

        Next
        ' The output file is overwritten with all collected lines at once.
        File.WriteAllText(output, Linea)
    End Sub
    ''' <summary>
    ''' Distributes files dropped in the ALL folder to every terminal's folder, and files in the
    ''' group folder to the terminals of that group, deleting each source file after copying it.
    ''' </summary>
    Private Sub Copy_File_To_All(Current_Mac As String, current_group As String)
        Dim OutputPath_mac As String
        OutputPath_mac = RicercaParametriINI(Current_Mac, "OUTPUT_PATH", current_group)
        ' Without an OUTPUT_PATH for this terminal nothing is distributed.
        If OutputPath_mac = "" Then Exit Sub

        ' From here on, any failing statement is skipped and execution continues with the next
        ' one, including missing folders, failed appends and failed deletes.
        On Error Resume Next
        ' Files under OUTPUT_PATH\ALL are appended to every terminal's file of the same name,
        ' starting at Array_TERM index 1.
        Dim folder_all As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(OutputPath_mac & "ALL\")
        Dim All_File As FileInfo() = folder_all.GetFiles("*.*")

        ' The group folder is listed before the ALL loop runs, so files that the ALL loop appends
        ' into it are not picked up again in this call.
        Dim folder_files As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(OutputPath_mac & current_group & "\")
        Dim All_Group_File As FileInfo() = folder_files.GetFiles("*.*")

        Dim file1 As FileInfo
        Dim file2 As FileInfo
        Dim indice As Integer
        Dim indice1 As Integer
        'copio cartella con pulizia
        For Each file1 In All_File
            For indice = 1 To Array_TERM.Count - 1
                Call System.IO.File.AppendAllText(RicercaParametriINI(Array_TERM(indice).Mac_Address, "OUTPUT_PATH", Array_TERM(indice).Group) & RicercaParametriINI(Array_TERM(indice).Mac_Address, "FOLDER", Array_TERM(indice).Group) & "\" & System.IO.Path.GetFileName(file1.FullName), System.IO.File.ReadAllText(file1.FullName))
            Next
            ' The source is deleted after all terminals have been appended, whether or not every
            ' append succeeded.
            Call file1.Delete()
            'non cancellare tmb.dat
        Next


        For Each file2 In All_Group_File
            ' The portal file and its .$$$ sidecar, TMB.DAT unless Z-PORTAL_FILENAME names another
            ' file, stay in the group folder and are not distributed.
            If System.IO.Path.GetFileName(file2.FullName) <> GetINIString("Z-PORTAL_FILENAME", "TMB.DAT", current_group, "") AndAlso System.IO.Path.GetFileName(file2.FullName) <> GetINIString("Z-PORTAL_FILENAME", "TMB.DAT", current_group, "") & ".$$$" Then
                ' Group files only go to terminals whose Group equals current_group.
                For indice1 = 1 To Array_TERM.Count - 1
                    If Array_TERM(indice1).Group = current_group Then
                        Call System.IO.File.AppendAllText(RicercaParametriINI(Array_TERM(indice1).Mac_Address, "OUTPUT_PATH", Array_TERM(indice1).Group) & RicercaParametriINI(Array_TERM(indice1).Mac_Address, "FOLDER", Array_TERM(indice1).Group) & "\" & System.IO.Path.GetFileName(file2.FullName), System.IO.File.ReadAllText(file2.FullName))
                    End If
                Next
                ' As with the ALL folder, the group file is deleted once it has been appended to
                ' each matching terminal.
                Call file2.Delete()
            End If
        Next

    End Sub
End Class
End Namespace
