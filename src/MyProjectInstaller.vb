Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection
Imports System.ServiceProcess

''' <summary>
''' RunInstaller(True) lets the install tool find this class, which registers one auto-starting
''' service under the LocalSystem account.
''' </summary>
<RunInstaller(True)> Public Class MyProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        ' port.txt is read after porta.txt, so it wins when both exist. With neither file, the
        ' name ends in "XPort ON PORT " with nothing after it. The file text is used unchanged,
        ' including any trailing line break.
        Dim port As String = ""
        If System.IO.File.Exists(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\porta.txt") Then
            port = System.IO.File.ReadAllText(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\porta.txt")
        End If
        If System.IO.File.Exists(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\port.txt") Then
            port = System.IO.File.ReadAllText(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\port.txt")
        End If

        ' The name is rebuilt each time the installer runs, so uninstalling targets the same
        ' service only if the port file still holds the same text.
        Me.processInstaller = New System.ServiceProcess.ServiceProcessInstaller
        Me.serviceInstaller1 = New System.ServiceProcess.ServiceInstaller

        ' Setto l'account di servizio
        Me.processInstaller.Account = ServiceAccount.LocalSystem

        ' Setto il servizio per essere eseguito automaticamente all'avvio
        Me.serviceInstaller1.StartType = ServiceStartMode.Automatic
        ' Setto il nome del servizio e la descrizione del servizio
        Me.serviceInstaller1.ServiceName = "XPort ON PORT " & port
        Me.serviceInstaller1.Description = "Communication server for X1/X2 compatible terminals"

        ' Both installers must be in Installers for the service and its process account to be
        ' registered.
        Me.Installers.Add(Me.serviceInstaller1)
        Me.Installers.Add(Me.processInstaller)

    End Sub

    Private serviceInstaller1 As ServiceInstaller
    Private processInstaller As ServiceProcessInstaller

End Class
