' Stand-in for ComponentOne's C1.C1Zip library, which no registry here serves: only the members
' that Support's INI backup calls, doing the work through System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Namespace Global.C1.C1Zip

    Public Class C1ZipFile
        Private _fileName As String
        Private ReadOnly _entries As New C1ZipEntryCollection(Me)

        ''' <summary>
        ''' Makes a new empty zip at fileName and works on it.
        ''' </summary>
        Public Sub Create(ByVal fileName As String)
            ZipFile.Open(fileName, ZipArchiveMode.Create).Dispose()
            _fileName = fileName
        End Sub

        ''' <summary>
        ''' Works on the existing zip at fileName.
        ''' </summary>
        Public Sub Open(ByVal fileName As String)
            ZipFile.OpenRead(fileName).Dispose()
            _fileName = fileName
        End Sub

        Public ReadOnly Property Entries As C1ZipEntryCollection
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property FileName As String
            Get
                Return _fileName
            End Get
        End Property
    End Class

    Public Class C1ZipEntryCollection
        Private ReadOnly _owner As C1ZipFile

        Friend Sub New(ByVal owner As C1ZipFile)
            _owner = owner
        End Sub

        ''' <summary>
        ''' Stores the file into the zip at once, named by its file name under the last pathLevels
        ''' folders of its path.
        ''' </summary>
        Public Sub Add(ByVal fileName As String, ByVal pathLevels As Integer)
            Dim parts() As String = fileName.Split("\"c, "/"c)
            Dim entryName As String = String.Join("/", parts, Math.Max(parts.Length - 1 - pathLevels, 0), Math.Min(pathLevels + 1, parts.Length))
            Using zip As ZipArchive = ZipFile.Open(_owner.FileName, ZipArchiveMode.Update)
                zip.CreateEntryFromFile(fileName, entryName)
            End Using
        End Sub
    End Class

End Namespace
