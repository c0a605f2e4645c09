' Checks the shared support code through a running Servizio: where a setting is looked up, which
' log levels are written, the daily zip of XPort.ini and the service name the installer takes from
' port.txt.
Imports System.IO
Imports System.IO.Compression
Imports System.ServiceProcess
Imports Xunit

''' <summary>
''' The settings, the log, the daily backup and the installer that every job rests on.
''' </summary>
Public Class SupportTests

    <Fact>
    Public Sub Settings_come_from_the_terminal_then_its_group_then_GLOBAL()
        Using s As New Servizio("GROUP=SEDE" & vbCrLf & "A=terminale",
                                "A=globale" & vbCrLf & "B=globale" & vbCrLf & "C=globale" & vbCrLf & "[SEDE]" & vbCrLf & "A=gruppo" & vbCrLf & "B=gruppo")
            ' Index 1 is the first terminal read from the settings; index 0 is the placeholder
            ' that unknown MACs get.
            Assert.Equal("SEDE", ZGATE.Array_TERM(1).Group)
            ' A key comes from the terminal's section first, else from its group's, else from
            ' GLOBAL, else it is empty.
            Assert.Equal("terminale", Support.RicercaParametriINI(Servizio.MAC, "A", "SEDE"))
            Assert.Equal("gruppo", Support.RicercaParametriINI(Servizio.MAC, "B", "SEDE"))
            Assert.Equal("globale", Support.RicercaParametriINI(Servizio.MAC, "C", "SEDE"))
            Assert.Equal("", Support.RicercaParametriINI(Servizio.MAC, "D", "SEDE"))
        End Using
    End Sub

    <Fact>
    Public Sub Log_keeps_only_the_levels_up_to_LOG_LEVEL()
        Using s As New Servizio(altro:="LOG_LEVEL=1")
            ' With LOG_LEVEL=1 a level-1 message is written and a level-2 one is not; the start-up
            ' lines being present shows they are logged at a level this setting keeps.
            Support.WriteToEventLog("livello uno", 1)
            Support.WriteToEventLog("livello due", 2)
            Dim log As String = File.ReadAllText(Path.Combine(Servizio.Cartella, "Log.txt"))
            Assert.Contains("XPort ", log)
            Assert.Contains("Listening...", log)
            Assert.Contains("livello uno", log)
            Assert.DoesNotContain("livello due", log)
        End Using
    End Sub

    <Fact>
    Public Sub Backup_zips_the_settings_once_a_day_in_its_hour()
        Dim zip As String = Path.Combine(Servizio.Cartella, "bckXPort.zip")
        ' Deleting the zip first lets Assert.Single count only this run's entry.
        File.Delete(zip)
        Using s As New Servizio(altro:="ORA_BACK=" & Now.ToString("HH"))
            Servizio.Terminal("/keepalive")
            Dim attesa As Integer = 0
            ' The backup can finish after the reply, so DATA_BACK is polled up to 50 times 100 ms,
            ' five seconds in all.
            Do While Support.GetINIString("DATA_BACK", "", "GLOBAL") = "" And attesa < 50
                Threading.Thread.Sleep(100)
                attesa += 1
            Loop
            Assert.Equal(Now.ToString("yyyyMMdd"), Support.GetINIString("DATA_BACK", "", "GLOBAL"))
            Using archivio As ZipArchive = ZipFile.OpenRead(zip)
                Dim voce As ZipArchiveEntry = Assert.Single(archivio.Entries)
                ' The entry is named after the settings file plus the day's date and holds a copy
                ' of XPort.ini.
                Assert.StartsWith("XPort.ini" & Now.ToString("yyyyMMdd"), voce.Name)
                Using lettore As New StreamReader(voce.Open())
                    Assert.Contains("ORA_BACK=", lettore.ReadToEnd())
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Installer_names_the_service_after_port_txt()
        Dim cartella As String = Path.GetDirectoryName(GetType(ZGATE).Assembly.Location)
        ' porta.txt is a near name that must be ignored: only port.txt gives the port; Finally
        ' removes both so no other test sees them.
        File.WriteAllText(Path.Combine(cartella, "porta.txt"), "9000")
        File.WriteAllText(Path.Combine(cartella, "port.txt"), "8080")
        Try
            Dim installer As New MyProjectInstaller()
            Dim servizio As ServiceInstaller = Assert.Single(installer.Installers.OfType(Of ServiceInstaller)())
            Assert.Equal("XPort ON PORT 8080", servizio.ServiceName)
        Finally
            File.Delete(Path.Combine(cartella, "porta.txt"))
            File.Delete(Path.Combine(cartella, "port.txt"))
        End Try
    End Sub
End Class
