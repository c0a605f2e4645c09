Imports System.Net
Imports System.Text
Imports System.IO

Namespace X1HTTPDemo
Partial Class Worker
    ''' <summary>
    ''' Saves the transactions of a batch or online request and builds the reply lines of every
    ''' request type after the APP_NAME line. False, for an unknown path or terminal or a type
    ''' whose reply flag is off, makes ProcessRequest answer 404.
    ''' </summary>
    Private Function HandleMyRequest(request As HttpListenerRequest, replyString As StringBuilder) As Boolean
        Dim Current_MAC As String = Array_TERM(indice_TERM).Mac_Address
        Dim Current_GROUP As String = Array_TERM(indice_TERM).Group
        Dim transazioni() As String
        Dim extra As String

        If request.RawUrl.Contains(X1HTTPReply.keepalivematchstring) Then
            messagetype = X1MessageType.KeepAlive
        ElseIf request.RawUrl.Contains(X1HTTPReply.onlinematchstring) Then
            messagetype = X1MessageType.Online
        ElseIf request.RawUrl.Contains(X1HTTPReply.batchmatchstring) Then
            messagetype = X1MessageType.Batch
        Else
            messagetype = X1MessageType.Unknown
        End If
        ' Index 0 is the placeholder: the MAC is in no section of the INI file.
        If messagetype = X1MessageType.Unknown Or indice_TERM = 0 Then Return False

        Select Case messagetype
            Case X1MessageType.Batch
                If Not X1HTTPReply.batchreply Then Return False
                'Una transazione per riga nel corpo della richiesta
                Dim corpo As New StringBuilder
                Dim buffer(1023) As Byte
                Dim count As Integer
                While InlineAssignHelper(count, request.InputStream.Read(buffer, 0, buffer.Length)) > 0
                    corpo.Append(Encoding.ASCII.GetString(buffer, 0, count))
                End While
                transazioni = corpo.ToString.Split(ControlChars.Cr, ControlChars.Lf)
                extra = httpoptions.batchextra
            Case X1MessageType.Online
                If Not X1HTTPReply.onlinereply Then Return False
                transazioni = {request.QueryString(X1HTTPReply.tag_trnsc)}
                extra = httpoptions.onlineextra
            Case Else
                If Not X1HTTPReply.keepalivereply Then Return False
                Consegne(request, Current_MAC, Current_GROUP)
                If httpoptions.syncdate Then replyString.Append(X1HTTPReply.tag_date & "=" & Now.ToString("yyyyMMdd") & vbCrLf)
                If httpoptions.synctime Then replyString.Append(X1HTTPReply.tag_time & "=" & Now.ToString("HHmmss") & vbCrLf)
                If httpoptions.ipKeepalive <> "" Then replyString.Append(X1HTTPReply.tag_ip & "=" & httpoptions.ipKeepalive & vbCrLf)
                If httpoptions.keepaliveextra <> "" Then replyString.Append(ConvertCrLf(httpoptions.keepaliveextra))
                ' One file or one command is out at a time; ProcessRequest appends the file's bytes.
                If Array_TERM(indice_TERM).Waiting And Array_TERM(indice_TERM).FileSent <> "" Then
                    replyString.Append(X1HTTPReply.tag_fileok & "=" & Array_TERM(indice_TERM).Nome_File & vbCrLf)
                    replyString.Append(X1HTTPReply.tag_hash & "=" & MD5CalcFile(File.ReadAllText(Array_TERM(indice_TERM).FileSent)) & vbCrLf)
                ElseIf Array_TERM(indice_TERM).Waiting Then
                    replyString.Append(X1HTTPReply.tag_commandok & "=" & Array_TERM(indice_TERM).array_Ana(0) & vbCrLf)
                End If
                Return True
        End Select

        For Each transazione As String In transazioni
            If Trim(transazione) <> "" Then SaveToFile(transazione, Current_MAC, Current_GROUP)
        Next
        ' The id line tells the terminal that its transactions are stored.
        If X1HTTPReply.ack Then replyString.Append(X1HTTPReply.tag_id & "=" & request.QueryString(X1HTTPReply.tag_id) & vbCrLf)
        If extra <> "" Then replyString.Append(ConvertCrLf(extra))
        Return True
    End Function
    ''' <summary>
    ''' Takes the terminal's confirmations, converts and distributes what waits for it, and picks
    ''' the next file of its folder, else its next command, when nothing is out.
    ''' </summary>
    Private Sub Consegne(request As HttpListenerRequest, Current_MAC As String, Current_GROUP As String)
        Dim Folder As String = RicercaParametriINI(Current_MAC, "OUTPUT_PATH", Current_GROUP) & RicercaParametriINI(Current_MAC, "FOLDER", Current_GROUP)

        'Conferma del file inviato: un hash errato lo lascia in attesa e viene rinviato
        If Array_TERM(indice_TERM).FileSent <> "" AndAlso String.Equals(request.QueryString(X1HTTPReply.tag_fileok), Array_TERM(indice_TERM).Nome_File, StringComparison.OrdinalIgnoreCase) _
            AndAlso request.QueryString(X1HTTPReply.tag_hash) = MD5CalcFile(File.ReadAllText(Array_TERM(indice_TERM).FileSent)) Then
            File.Delete(Array_TERM(indice_TERM).FileSent)
            Array_TERM(indice_TERM).FileSent = ""
            Array_TERM(indice_TERM).Waiting = False
        End If
        'Conferma del comando inviato
        If request.QueryString(X1HTTPReply.tag_commandok) <> "" And Array_TERM(indice_TERM).Waiting And Array_TERM(indice_TERM).FileSent = "" Then
            Array_TERM(indice_TERM).array_Ana = Array_TERM(indice_TERM).array_Ana.Skip(1).ToArray()
            Array_TERM(indice_TERM).Waiting = False
        End If

        Copy_File_To_All(Current_MAC, Current_GROUP)
        ' Without FOLDER, OUTPUT_PATH alone is the program's own folder: nothing there is sent.
        If RicercaParametriINI(Current_MAC, "FOLDER", Current_GROUP) = "" OrElse Not Directory.Exists(Folder) Then Exit Sub

        'Conversione anagrafiche, allarmi e causali
        Dim Input As String = RicercaParametriINI(Current_MAC, ANA_NAME, Current_GROUP)
        If Input <> "" AndAlso File.Exists(Folder & "\" & Input) Then
            Dim File_Users As String = RicercaParametriINI(Current_MAC, "FILE_USERS", Current_GROUP)
            Dim File_Cards As String = RicercaParametriINI(Current_MAC, "FILE_CARDS", Current_GROUP)
            Dim Anagrafiche As New Converti_Ana(Folder & "\" & Input, Folder & "\command.cmd", Val(RicercaParametriINI(Current_MAC, "TERM_NR", Current_GROUP)),
                RicercaParametriINI(Current_MAC, "CARDRNG", Current_GROUP), Folder & "\" & File_Users, Folder & "\" & File_Cards)
            If File_Users <> "" And File_Cards <> "" Then
                Anagrafiche.Converti_File_Anagrafiche_FILE()
            Else
                Anagrafiche.Converti_File_Anagrafiche_CMD()
            End If
        End If
        Input = RicercaParametriINI(Current_MAC, "INPUT_ALARM", Current_GROUP)
        Dim Output As String = RicercaParametriINI(Current_MAC, "OUTPUT_ALARM", Current_GROUP)
        If Input <> "" And Output <> "" AndAlso File.Exists(Folder & "\" & Input) Then
            Converti_File_Allarmi(Folder & "\" & Input, Folder & "\" & Output, RicercaParametriINI(Current_MAC, "RELE", Current_GROUP), RicercaParametriINI(Current_MAC, "FESTIVI", Current_GROUP))
            File.Delete(Folder & "\" & Input)
        End If
        Input = RicercaParametriINI(Current_MAC, "INPUT_CAUS", Current_GROUP)
        Output = RicercaParametriINI(Current_MAC, "OUTPUT_CAUS", Current_GROUP)
        If Input <> "" And Output <> "" AndAlso File.Exists(Folder & "\" & Input) Then
            Converti_File_Causali(Folder & "\" & Input, Folder & "\" & Output)
            File.Delete(Folder & "\" & Input)
        End If

        'Comandi in attesa (OnStop riscrive in command.cmd quelli non confermati)
        If (Array_TERM(indice_TERM).array_Ana Is Nothing OrElse Array_TERM(indice_TERM).array_Ana.Count = 0) AndAlso File.Exists(Folder & "\command.cmd") Then
            Array_TERM(indice_TERM).array_Ana = File.ReadAllLines(Folder & "\command.cmd").Where(Function(riga) Trim(riga) <> "").ToArray()
            File.Delete(Folder & "\command.cmd")
        End If

        If Not Array_TERM(indice_TERM).Waiting Then
            Dim Da_Inviare As FileInfo = New DirectoryInfo(Folder).GetFiles().Where(Function(f) LCase(f.Name) <> "command.cmd" And LCase(f.Name) <> "lock.lck").OrderBy(Function(f) f.Name).FirstOrDefault()
            If Da_Inviare IsNot Nothing Then
                Array_TERM(indice_TERM).FileSent = Folder & "\" & Da_Inviare.Name
                Array_TERM(indice_TERM).Nome_File = Da_Inviare.Name
                Array_TERM(indice_TERM).Waiting = True
            ElseIf Array_TERM(indice_TERM).array_Ana IsNot Nothing AndAlso Array_TERM(indice_TERM).array_Ana.Count > 0 Then
                Array_TERM(indice_TERM).Waiting = True
            End If
        End If
    End Sub
End Class
End Namespace
