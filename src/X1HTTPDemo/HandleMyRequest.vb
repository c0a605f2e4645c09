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
        Dim Current_MAC As String = Array_TERM(xz).Mac_Address
        Dim Current_GROUP As String = Array_TERM(xz).Group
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
        If messagetype = X1MessageType.Unknown Or xz = 0 Then Return False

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
                If Not X1HTTPReply.onlineereply Then Return False
                transazioni = {request.QueryString(X1HTTPReply.tag_trnsc)}
                extra = httpoptions.onlineextra
            Case Else
                If Not X1HTTPReply.keepalivereply Then Return False
                If httpoptions.syncdate Then replyString.Append(X1HTTPReply.tag_date & "=" & Now.ToString("yyyyMMdd") & vbCrLf)
                If httpoptions.synctime Then replyString.Append(X1HTTPReply.tag_time & "=" & Now.ToString("HHmmss") & vbCrLf)
                If httpoptions.ipKeepalive <> "" Then replyString.Append(X1HTTPReply.tag_ip & "=" & httpoptions.ipKeepalive & vbCrLf)
                If httpoptions.keepaliveextra <> "" Then replyString.Append(ConvertCrLf(httpoptions.keepaliveextra))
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
End Class
End Namespace
