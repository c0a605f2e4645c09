' Drives the service's keepalive deliveries the way a terminal would: each test writes files into
' the terminal folder, sends keepalives through Servizio.Terminal and checks the reply lines and
' the folder afterwards. A file or a command goes out on one keepalive and is repeated on each
' later one until a keepalive confirms it with file= and hash= or with cmd=ok, so the tests
' alternate requests and confirmations in that order. Hash gives the digest the replies are
' compared with, and Comandi walks a whole command queue.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

''' <summary>
''' What the keepalives hand each terminal: the files and commands waiting in its folder.
''' </summary>
Public Class ConsegneTests

    ''' <summary>
    ''' Lowercase hex of the MD5 of the text's ASCII bytes, two digits per byte, in the form the
    ''' expected replies carry after hash= and that a terminal sends back to confirm a file.
    ''' </summary>
    Private Shared Function Hash(testo As String) As String
        Using md5 As MD5 = MD5.Create()
            Return String.Concat(md5.ComputeHash(Encoding.ASCII.GetBytes(testo)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>Confirms each command with a keepalive until none is left; the commands seen.</summary>
    Private Shared Function Comandi() As List(Of String)
        Dim visti As New List(Of String)
        Dim risposta As String = Servizio.Terminal("/keepalive").Testo
        ' Each cmd=ok drops the confirmed command and lets the same keepalive pick the next one,
        ' so the loop ends on the first reply without a cmd= line; the cap of 20 stops it if one
        ' command came back forever.
        Do While risposta.Contains("cmd=") And visti.Count < 20
            ' With no file out, the cmd= line is the last line of a keepalive reply, so everything
            ' after its four characters, less the trailing CrLf, is the command.
            visti.Add(risposta.Substring(risposta.IndexOf("cmd=") + 4).TrimEnd())
            risposta = Servizio.Terminal("/keepalive?cmd=ok").Testo
        Loop
        Return visti
    End Function

    <Fact>
    Public Sub A_file_goes_out_until_the_terminal_confirms_its_hash()
        Using s As New Servizio()
            File.WriteAllText(Path.Combine(s.Terminale, "lista.txt"), "riga 1" & vbCrLf)
            ' Expected reply: the APP_NAME line, the file's name, its hash, then the file's own
            ' bytes appended after the reply lines.
            Dim attesa As String = "XPort" & vbCrLf & "file=lista.txt" & vbCrLf & "hash=" & Hash("riga 1" & vbCrLf) & vbCrLf & "riga 1" & vbCrLf
            Assert.Equal(attesa, Servizio.Terminal("/keepalive").Testo)
            ' A wrong hash leaves the file waiting, so the identical reply comes back.
            Assert.Equal(attesa, Servizio.Terminal("/keepalive?file=lista.txt&hash=0123").Testo)
            ' The name is compared ignoring case, so LISTA.TXT confirms lista.txt; confirmation
            ' deletes the file and frees the terminal, and with nothing else waiting only the
            ' APP_NAME line follows.
            Servizio.Terminal("/keepalive?file=LISTA.TXT&hash=" & Hash("riga 1" & vbCrLf))
            Assert.False(File.Exists(Path.Combine(s.Terminale, "lista.txt")))
            Assert.Equal("XPort" & vbCrLf, Servizio.Terminal("/keepalive").Testo)
        End Using
    End Sub

    <Fact>
    Public Sub Commands_go_out_one_at_a_time_and_the_unconfirmed_are_kept_at_stop()
        Dim comandi As String
        Using s As New Servizio()
            comandi = Path.Combine(s.Terminale, "command.cmd")
            ' The blank line is dropped when the queue is loaded, so three commands wait.
            File.WriteAllText(comandi, "PRIMO" & vbCrLf & vbCrLf & "SECONDO" & vbCrLf & "TERZO" & vbCrLf)
            Assert.EndsWith("cmd=PRIMO" & vbCrLf, Servizio.Terminal("/keepalive").Testo)
            ' Loading the queue deletes command.cmd; the commands then live only in memory until
            ' the service stops.
            Assert.False(File.Exists(comandi))
            ' Unconfirmed, PRIMO is sent again.
            Assert.EndsWith("cmd=PRIMO" & vbCrLf, Servizio.Terminal("/keepalive").Testo)
            Assert.EndsWith("cmd=SECONDO" & vbCrLf, Servizio.Terminal("/keepalive?cmd=ok").Testo)
            s.Ferma()
        End Using
        ' This runs after Dispose, which calls OnStop a second time, so the rewritten command.cmd
        ' must still hold the two unconfirmed commands, once each.
        Assert.Equal({"SECONDO", "TERZO"}, File.ReadAllLines(comandi))
    End Sub

    <Fact>
    Public Sub A_people_list_becomes_commands_for_this_terminal()
        Using s As New Servizio("INPUT_USR=anag.txt")
            File.WriteAllText(Path.Combine(s.Terminale, "anag.txt"),
                "1,x,123,ROSSI MARIO,y,07" & vbCrLf & vbCrLf & "4,x" & vbCrLf & "2,x,124,BIANCHI LUCA,y,03" & vbCrLf & "3,x,125,VERDI ANNA,y,00" & vbCrLf)
            ' Within one keepalive the list is converted into command.cmd before the queue is
            ' loaded from it, so the very first reply already carries a command.
            Dim visti As List(Of String) = Comandi()
            Assert.Equal(6, visti.Count)
            Assert.StartsWith("SETPAR [AccessControl]", visti(0))
            Assert.Equal("RM 0_0000000000000123 CARDS 0_0000000000000123_0000000000_0000000123_0000000000_0000000000_1_00", visti(1))
            Assert.StartsWith("RM 0000000123 USERS ""0000000123_0000_ROSSI MARIO ", visti(2))
            Assert.Contains("0000000125 USERS", visti(4))
            Assert.Equal("DEL CARDRNGE.TXT", visti(5))
            ' Consegne deletes only the alarm and reason inputs, so the removal of anag.txt is
            ' done by the conversion itself.
            Assert.False(File.Exists(Path.Combine(s.Terminale, "anag.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub A_people_list_becomes_user_and_card_files_when_both_are_named()
        Using s As New Servizio("INPUT_USR=anag.txt" & vbCrLf & "FILE_USERS=USERS.TXT" & vbCrLf & "FILE_CARDS=CARDS.TXT")
            File.WriteAllText(Path.Combine(s.Terminale, "anag.txt"), "1,x,123,ROSSI MARIO,y,07" & vbCrLf & vbCrLf & "2,x,124,BIANCHI LUCA,y,03" & vbCrLf)
            Dim risposta As String = Servizio.Terminal("/keepalive").Testo
            Dim carta As String = "0_0000000000000123_0000000000_0000000123_0000000000_0000000000_1_00" & vbCrLf
            ' Files go out in name order, so CARDS.TXT precedes USERS.TXT; its body is the single
            ' converted card line.
            Assert.EndsWith("file=CARDS.TXT" & vbCrLf & "hash=" & Hash(carta) & vbCrLf & carta, risposta)
            ' Confirming CARDS.TXT deletes it, and the same keepalive then picks USERS.TXT.
            risposta = Servizio.Terminal("/keepalive?file=CARDS.TXT&hash=" & Hash(carta)).Testo
            Assert.Contains("file=USERS.TXT" & vbCrLf, risposta)
            Assert.EndsWith(vbCrLf & "0000000123_0000_ROSSI MARIO         _0000000000_0000000000_1_0_0000000000" & vbCrLf, risposta)
        End Using
    End Sub

    <Fact>
    Public Sub Alarm_schedule_and_reason_codes_go_out_converted()
        Using s As New Servizio("INPUT_ALARM=allarmi.txt" & vbCrLf & "OUTPUT_ALARM=ALARMS.TXT" & vbCrLf & "RELE=2" & vbCrLf & "FESTIVI=S" & vbCrLf &
                                "INPUT_CAUS=causali.txt" & vbCrLf & "OUTPUT_CAUS=REASONS.TXT")
            ' Only converted lines are expected: the comment line of the alarms, and the header
            ' and the code without text of the reasons, give no output line.
            File.WriteAllText(Path.Combine(s.Terminale, "allarmi.txt"), "# orari" & vbCrLf & "X, 08:30, 3, YES, YES, NO, YES, YES, NO, NO" & vbCrLf & "0900102 XX.XX..." & vbCrLf)
            File.WriteAllText(Path.Combine(s.Terminale, "causali.txt"), "Causali" & vbCrLf & "05 Ferie" & vbCrLf & "06" & vbCrLf)
            Dim allarmi As String = Servizio.Terminal("/keepalive").Testo
            Assert.Contains("file=ALARMS.TXT" & vbCrLf, allarmi)
            Dim orari As String = "0830,2,3,11011001" & vbCrLf & "0900,1,02,11011000" & vbCrLf
            Assert.EndsWith(vbCrLf & orari, allarmi)
            ' ALARMS.TXT sorts before REASONS.TXT, so the reasons go out only once the alarms are
            ' confirmed.
            Dim causali As String = Servizio.Terminal("/keepalive?file=ALARMS.TXT&hash=" & Hash(orari)).Testo
            Assert.Contains("file=REASONS.TXT" & vbCrLf, causali)
            Assert.EndsWith(vbCrLf & "05,Ferie" & vbCrLf, causali)
            ' Consegne deletes each input right after converting it.
            Assert.False(File.Exists(Path.Combine(s.Terminale, "allarmi.txt")))
            Assert.False(File.Exists(Path.Combine(s.Terminale, "causali.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ALL_folder_reaches_every_terminal_and_a_group_folder_its_own()
        ' altro's sections are written before the terminal's own, so T2 joins group SEDE with T1
        ' while T3 belongs to no group.
        Using s As New Servizio("GROUP=SEDE",
                                "[AA:BB:CC:DD:EE:02]" & vbCrLf & "FOLDER=T2" & vbCrLf & "GROUP=SEDE" & vbCrLf &
                                "[AA:BB:CC:DD:EE:03]" & vbCrLf & "FOLDER=T3")
            For Each cartella As String In {"T2", "T3", "ALL", "SEDE"}
                Directory.CreateDirectory(Path.Combine(s.Uscita, cartella))
            Next
            File.WriteAllText(Path.Combine(s.Uscita, "ALL", "tutti.txt"), "a tutti")
            File.WriteAllText(Path.Combine(s.Uscita, "SEDE", "sede.txt"), "alla sede")
            ' A single keepalive from T1 spreads ALL's file to every terminal folder and SEDE's
            ' file to the folders of that group's terminals, leaving ALL empty.
            Servizio.Terminal("/keepalive")
            For Each terminale As String In {"T1", "T2", "T3"}
                Assert.Equal("a tutti", File.ReadAllText(Path.Combine(s.Uscita, terminale, "tutti.txt")))
            Next
            Assert.True(File.Exists(Path.Combine(s.Uscita, "T2", "sede.txt")))
            Assert.False(File.Exists(Path.Combine(s.Uscita, "T3", "sede.txt")))
            Assert.Empty(Directory.GetFiles(Path.Combine(s.Uscita, "ALL")))
            ' sede.txt sorts before tutti.txt, so it is the file T1 gets; the first keepalive
            ' already picked it, and unconfirmed it comes again.
            Assert.Equal("XPort" & vbCrLf & "file=sede.txt", String.Join(vbCrLf, Servizio.Terminal("/keepalive").Testo.Split({vbCrLf}, StringSplitOptions.None).Take(2)))
        End Using
    End Sub
End Class
