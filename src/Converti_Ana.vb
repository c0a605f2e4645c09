''' <summary>
''' Turns a people/badge list into terminal card and user entries, keeping only rows meant for
''' terminal n_term. Either conversion method consumes Input and deletes it.
''' </summary>
Friend Class Converti_Ana
    Dim Input As String
    Dim output As String
    Dim n_term As String
    Dim CARDRNG As String = ""
    Dim File_Users As String
    Dim File_Cards As String

    Public Sub New(ByVal INP As String, ByVal OUT As String, ByVal term As Integer, ByVal CAR As String, ByVal FILEUSR As String, ByVal FILECRDS As String)
        Input = INP
        output = OUT
        ' The Integer terminal number is stored as text, and the filter pads it to two characters.
        ' Terminal 3 becomes "03", and 123 becomes "23" because only the last two characters are
        ' kept.
        n_term = term
        ' Only whether CAR is empty matters; its contents are never read.
        CARDRNG = CAR
        File_Users = FILEUSR
        File_Cards = FILECRDS
    End Sub

    Public Sub Converti_File_Anagrafiche_CMD()
        Try
            ' Everything, including the final delete, sits inside the Try. On any failure the
            ' error is logged and Input is left in place.
            Dim vEle() As String = System.IO.File.ReadAllLines(Input)
            Dim vEleSpl() As String
            Dim Card As String = ""
            Dim User As String = ""
            Dim Out As String = ""

            For n As Integer = 0 To vEle.Count - 1
                ' A row that sets no entry, such as a blank one, writes nothing.
                Card = ""
                User = ""
                If vEle(n).Contains(",") Then
                    ' Comma rows take the code from field 2, the name from field 3 and the
                    ' terminal from field 5; all other fields are ignored.
                    vEleSpl = vEle(n).Split(",")
                    For m As Integer = 0 To vEleSpl.Count - 1
                        If m = 2 Then
                            ' The code is left-padded with zeros and cut to its last 10
                            ' characters, so "123" gives "0000000123" and longer codes lose their
                            ' leading characters.
                            User = "RM " & Right(New String("0", 10) & vEleSpl(m), 10) & " USERS """ & Right(New String("0", 10) & vEleSpl(m), 10)
                            Card = "RM 0_000000" & Right(New String("0", 10) & vEleSpl(m), 10) & " CARDS 0_000000" & Right(New String("0", 10) & vEleSpl(m), 10) & "_0000000000_" & Right(New String("0", 10) & vEleSpl(m), 10) & "_0000000000_0000000000_1_00"
                        ElseIf m = 3 Then
                            ' The name is padded with spaces or truncated to exactly 20
                            ' characters.
                            User = User & "_0000_" & Left(vEleSpl(m) & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"""
                        ElseIf m = 5 Then
                            ' A field 5 starting with "00" keeps the row for every terminal.
                            ' Otherwise its first two characters must equal the padded terminal
                            ' number, or both strings are cleared and the row is dropped. Rows
                            ' with fewer than six fields are never filtered.
                            If Left(vEleSpl(m), 2) <> "00" Then
                                If Right("00" & n_term, 2) <> Left(vEleSpl(m), 2) Then
                                    Card = ""
                                    User = ""
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                ElseIf vEle(n).Contains(" ") Then
                    ' Space rows take the code from the text before the first space and the name
                    ' from the rest; no terminal filter applies to them.
                    Dim Codice As String = Left(vEle(n), InStr(vEle(n), " ") - 1)
                    Dim Nome As String = Right(vEle(n), Len(vEle(n)) - InStr(vEle(n), " "))
                    User = "RM " & Right(New String("0", 10) & Codice, 10) & " USERS """ & Right(New String("0", 10) & Codice, 10)
                    Card = "RM 0_000000" & Right(New String("0", 10) & Codice, 10) & " CARDS 0_000000" & Right(New String("0", 10) & Codice, 10) & "_0000000000_" & Right(New String("0", 10) & Codice, 10) & "_0000000000_0000000000_1_00"
                    User = User & "_0000_" & Left(Nome & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"""
                End If
                ' An entry is emitted only when both strings are set, and each entry writes its
                ' card line before its user line.
                If Card <> "" And User <> "" Then
                    Out = Out & Card & vbCrLf & User & vbCrLf
                End If
            Next
            ' With no entries nothing is written, but Input is still deleted.
            If Out <> "" Then
                ' The enable line goes first, then the entries, then a line that sets the card
                ' range when CARDRNG is non-empty or deletes it otherwise.
                Out = "SETPAR [AccessControl]" & vbTab & vbTab & "Enabled=1" & vbCrLf & Out
                If CARDRNG <> "" Then
                    Out = Out & "RM 0000000001 CARDRNGE 0000000001_0000000000000001_9999999999999999_0000000000_0001010000_9912312359_1" & vbCrLf
                Else
                    Out = Out & "DEL CARDRNGE.TXT" & vbCrLf
                End If
                System.IO.File.AppendAllText(output, Out)
            End If
            System.IO.File.Delete(Input)

        Catch
            Support.WriteToEventLog(Err.Description, 0)
        End Try


    End Sub

    Public Sub Converti_File_Anagrafiche_FILE()
        ' There is no Try here, so a failure propagates to the caller and Input is not deleted.
        Dim vEle() As String = System.IO.File.ReadAllLines(Input)
        Dim vEleSpl() As String
        Dim Card As String = ""
        Dim User As String = ""
        Dim Out As String = ""
        Dim OutUsers As String = ""
        For n As Integer = 0 To vEle.Count - 1
            Card = ""
            User = ""
            If vEle(n).Contains(",") Then
                vEleSpl = vEle(n).Split(",")
                For m As Integer = 0 To vEleSpl.Count - 1
                    If m = 2 Then
                        ' Parsing and filtering match the command variant, but the lines carry no
                        ' RM prefixes or quotes.
                        User = Right(New String("0", 10) & vEleSpl(m), 10)
                        Card = "0_000000" & Right(New String("0", 10) & vEleSpl(m), 10) & "_0000000000_" & Right(New String("0", 10) & vEleSpl(m), 10) & "_0000000000_0000000000_1_00"
                    ElseIf m = 3 Then
                        User = User & "_0000_" & Left(vEleSpl(m) & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"
                    ElseIf m = 5 Then
                        If Left(vEleSpl(m), 2) <> "00" Then
                            If Right("00" & n_term, 2) <> Left(vEleSpl(m), 2) Then
                                Card = ""
                                User = ""
                                Exit For
                            End If
                        End If
                    End If
                Next
            ElseIf vEle(n).Contains(" ") Then
                Dim Codice As String = Left(vEle(n), InStr(vEle(n), " ") - 1)
                Dim Nome As String = Right(vEle(n), Len(vEle(n)) - InStr(vEle(n), " "))
                User = Right(New String("0", 10) & Codice, 10)
                Card = "0_000000" & Right(New String("0", 10) & Codice, 10) & "_0000000000_" & Right(New String("0", 10) & Codice, 10) & "_0000000000_0000000000_1_00"
                User = User & "_0000_" & Left(Nome & New String(" ", 20), 20) & "_0000000000_0000000000_1_0_0000000000"
            End If
            If Card <> "" And User <> "" Then
                ' Cards and users are collected separately and appended to their own files.
                Out = Out & Card & vbCrLf
                OutUsers = OutUsers & User & vbCrLf
            End If
        Next
        If Out <> "" Then
            System.IO.File.AppendAllText(File_Cards, Out)
            ' output receives only the enable line, a blank line and the card range line.
            Out = "SETPAR [AccessControl]" & vbTab & vbTab & "Enabled=1" & vbCrLf
            System.IO.File.AppendAllText(File_Users, OutUsers)
            If CARDRNG <> "" Then
                Out = Out & vbCrLf & "RM 0000000001 CARDRNGE 0000000001_0000000000000001_9999999999999999_0000000000_0001010000_9912312359_1" & vbCrLf
            Else
                Out = Out & vbCrLf & "DEL CARDRNGE.TXT" & vbCrLf
            End If
            System.IO.File.AppendAllText(output, Out)
        End If
        System.IO.File.Delete(Input)
    End Sub

End Class
