' Sends batch and online requests carrying transactions as a terminal would, and checks the
' status, the reply and the record files written under OUTPUT_PATH. Settings in the terminal's
' section pick the record files and their format, and format.dat or tformat.dat, when a test
' writes one, reshape each line before it is stored.
Imports System.IO
Imports Xunit

''' <summary>
''' What the terminals send: requests answered or refused, transactions saved in the record files.
''' </summary>
Public Class TransazioniTests
    ''' <summary>
    ''' Two transactions, one per CrLf-ended line, as a batch body carries them.
    ''' </summary>
    Private Const Batch As String = "20261218,101500,1,345,0,33" & vbCrLf & "20261218,171000,0,345,0,33" & vbCrLf

    <Fact>
    Public Sub Keepalive_answers_a_known_terminal_only()
        Using s As New Servizio()
            Dim risposta = Servizio.Terminal("/keepalive")
            Assert.Equal(200, risposta.Stato)
            Assert.Equal("XPort", risposta.Testo.Split(ControlChars.Cr)(0))
            ' An unknown MAC, an unknown path from a known terminal and a request with no mac each
            ' get 404.
            Assert.Equal(404, Servizio.Chiedi("/keepalive?mac=00:11:22:33:44:56").Stato)
            Assert.Equal(404, Servizio.Terminal("/other").Stato)
            Assert.Equal(404, Servizio.Chiedi("/favicon.ico").Stato)
        End Using
    End Sub

    <Fact>
    Public Sub Batch_saves_the_transactions_unchanged_without_format_files()
        Using s As New Servizio("REC=REC.txt" & vbCrLf & "ALLREC=ALLREC.txt")
            Dim risposta = Servizio.Terminal("/batch?id=42", Batch)
            ' The query's id is echoed back as the acknowledgement.
            Assert.Equal("XPort" & vbCrLf & "id=42" & vbCrLf, risposta.Testo)
            ' Servizio deletes both format files, so each line is stored exactly as sent.
            Assert.Equal(Batch.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries), s.Righe("REC.txt"))
            Assert.Equal(2, s.Righe("ALLREC.txt").Length)
            ' A record file that can't be written: no id, so the terminal sends the batch again,
            ' and the transaction already in REC is not written there once per attempt.
            Using New FileStream(Path.Combine(s.Uscita, "ALLREC.txt"), FileMode.Open, FileAccess.Read, FileShare.None)
                Assert.DoesNotContain("id=", Servizio.Terminal("/batch?id=43", Batch).Testo)
            End Using
            ' Three lines: the two of the first batch and one of the retry, whose second
            ' transaction never reaches REC once ALLREC fails.
            Assert.Equal(3, s.Righe("REC.txt").Length)
        End Using
    End Sub

    <Fact>
    Public Sub Batch_formats_through_the_format_dat_line()
        Using s As New Servizio("REC=REC.txt" & vbCrLf & "FMT_OUTPUT_REC=STD")
            ' Each line has fixed columns: the format's name padded to 42, the format padded to
            ' 65, then the in and out marks; the OTHER line first shows the match is by name, not
            ' position.
            File.WriteAllText(Path.Combine(Servizio.Cartella, "format.dat"),
                "OTHER".PadRight(42) & "%c".PadRight(65) & "I   O  " & vbCrLf &
                "STD".PadRight(42) & "%4a%m%g %H%M %v %t %-8c %3n".PadRight(65) & "E   U  " & vbCrLf)
            Servizio.Terminal("/batch?id=1", Batch)
            ' E and U come from the marks columns, and 0007 from TERM_NR=7.
            Assert.Equal({"20261218 1015 E 0007 34500000 000", "20261218 1710 U 0007 34500000 000"}, s.Righe("REC.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Batch_formats_through_the_tformat_dat_section()
        Using s As New Servizio("REC=REC.txt" & vbCrLf & "FMT_OUTPUT_REC=STD")
            File.WriteAllText(Path.Combine(Servizio.Cartella, "tformat.dat"),
                "[STD]" & vbCrLf & "FORMAT=YYMMDDhhmm-V-TTT-XXXXXXXX-CC" & vbCrLf & "IN=E" & vbCrLf & "OUT=U" & vbCrLf)
            Servizio.Terminal("/batch?id=1", Batch)
            Assert.Equal({"2612181015-E-007-00000345-00", "2612181710-U-007-00000345-00"}, s.Righe("REC.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Lock_file_diverts_the_transactions_to_the_sidecar()
        Using s As New Servizio("REC=REC.txt")
            ' A Lock.lck in the terminal folder sends the records to REC.txt.$$$ in place of
            ' REC.txt.
            File.WriteAllText(Path.Combine(s.Terminale, "Lock.lck"), "")
            Servizio.Terminal("/batch?id=1", Batch)
            Assert.Empty(s.Righe("REC.txt"))
            Assert.Equal(2, s.Righe("REC.txt.$$$").Length)
        End Using
    End Sub

    <Fact>
    Public Sub Accessi_folder_and_portal_get_their_records()
        Dim portale As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(portale)
        ' Z-PORTAL_ENABLED with GROUP_PATH also writes the records to TMB.DAT in that folder.
        Using s As New Servizio("REC=REC.txt" & vbCrLf & "Z-PORTAL_ENABLED=Y" & vbCrLf & "GROUP_PATH=" & portale & "\")
            ' An Accessi folder inside the terminal folder gets its own accessi.dat.
            Directory.CreateDirectory(Path.Combine(s.Terminale, "Accessi"))
            Servizio.Terminal("/batch?id=1", Batch)
            Assert.Equal(2, s.Righe(Path.Combine("T1", "Accessi", "accessi.dat")).Length)
            Assert.Equal(2, File.ReadAllLines(Path.Combine(portale, "TMB.DAT")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub Online_is_answered_and_saved_only_when_its_flag_is_on()
        Using s As New Servizio("REC=REC.txt")
            ' onlinereply starts off, so the request is refused before anything is saved.
            Assert.Equal(404, Servizio.Terminal("/online?id=5&trsn=20261218,101500,1,345,0,33").Stato)
            Assert.Empty(s.Righe("REC.txt"))
            X1HTTPReply.onlinereply = True
            Try
                Assert.Equal("XPort" & vbCrLf & "id=5" & vbCrLf, Servizio.Terminal("/online?id=5&trsn=20261218,101500,1,345,0,33").Testo)
            Finally
                ' The flag is shared, so it is reset even if the assertion fails, leaving other
                ' tests unaffected.
                X1HTTPReply.onlinereply = False
            End Try
            ' The trsn value is stored as one transaction.
            Assert.Equal({"20261218,101500,1,345,0,33"}, s.Righe("REC.txt"))
        End Using
    End Sub
End Class
