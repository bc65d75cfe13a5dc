' Stand-in for Windows.Storage and Windows.Networking.BackgroundTransfer (UWP), which this machine doesn't have:
' the app's local folder is a real folder (LOCAL_FOLDER moves it) and downloads are real HTTP GETs.
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports Windows.Storage
Imports Windows.Storage.Streams

Namespace Windows.Storage

    Public Class ApplicationData
        Public Shared ReadOnly Property Current As New ApplicationData

        Public ReadOnly Property LocalFolder As New StorageFolder(If(Environment.GetEnvironmentVariable("LOCAL_FOLDER"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "iot.posmon", "LocalState")))
    End Class

    Public Enum FileAccessMode
        Read = 0
        ReadWrite = 1
    End Enum

    Public Class StorageFolder
        Private ReadOnly c_path As String

        Friend Sub New(path As String)
            c_path = path
            Directory.CreateDirectory(path)
        End Sub

        Public Async Function TryGetItemAsync(name As String) As Task(Of Object)
            Dim itemPath = Path.Combine(c_path, name)
            If Directory.Exists(itemPath) Then Return New StorageFolder(itemPath)
            If File.Exists(itemPath) Then Return New StorageFile(itemPath)
            Return Nothing
        End Function

        ''' <summary>
        ''' An existing folder of that name is simply returned here, because
        ''' Directory.CreateDirectory accepts it. UWP's CreateFolderAsync with no collision option
        ''' fails when the folder already exists.
        ''' </summary>
        Public Async Function CreateFolderAsync(name As String) As Task(Of StorageFolder)
            Return New StorageFolder(Path.Combine(c_path, name))
        End Function

        Public Async Function CreateFileAsync(name As String) As Task(Of StorageFile)
            Dim filePath = Path.Combine(c_path, name)
            File.Open(filePath, FileMode.CreateNew).Dispose()
            Return New StorageFile(filePath)
        End Function

        Public Async Function GetFilesAsync() As Task(Of StorageFile())
            Return Directory.GetFiles(c_path).Select(Function(f) New StorageFile(f)).ToArray
        End Function
    End Class

    Public Class StorageFile
        Friend Sub New(path As String)
            Me.Path = path
        End Sub

        Public ReadOnly Property Path As String

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(Path)
            End Get
        End Property

        Public Async Function OpenAsync(accessMode As FileAccessMode) As Task(Of IRandomAccessStream)
            Return New FileRandomAccessStream(Path, If(accessMode = FileAccessMode.Read, FileAccess.Read, FileAccess.ReadWrite))
        End Function

        Public Function OpenReadAsync() As Task(Of IRandomAccessStream)
            Return OpenAsync(FileAccessMode.Read)
        End Function

        ''' <summary>
        ''' Deleting a file that is already gone does nothing here, because File.Delete does not
        ''' throw for a missing file. UWP's DeleteAsync fails in that case.
        ''' </summary>
        Public Async Function DeleteAsync() As Task
            File.Delete(Path)
        End Function
    End Class

End Namespace

Namespace Windows.Storage.Streams

    Public Interface IRandomAccessStream
    End Interface

    Public Class FileRandomAccessStream
        Implements IRandomAccessStream

        Friend ReadOnly Path As String
        Friend ReadOnly Stream As FileStream

        Friend Sub New(path As String, access As FileAccess)
            Me.Path = path
            Stream = New FileStream(path, FileMode.Open, access)
        End Sub
    End Class

End Namespace

Namespace System.IO

    Public Module WindowsRuntimeStreamExtensions
        <Extension>
        Public Function AsStreamForRead(windowsRuntimeStream As IRandomAccessStream) As Stream
            Return CType(windowsRuntimeStream, FileRandomAccessStream).Stream
        End Function

        <Extension>
        Public Function AsStreamForWrite(windowsRuntimeStream As IRandomAccessStream) As Stream
            Return CType(windowsRuntimeStream, FileRandomAccessStream).Stream
        End Function
    End Module

End Namespace

Namespace Windows.Networking.BackgroundTransfer

    Public Class BackgroundDownloader
        Public Function CreateDownload(uri As Uri, resultFile As StorageFile) As DownloadOperation
            Return New DownloadOperation(uri, resultFile)
        End Function
    End Class

    ''' <summary>
    ''' An HTTP GET into the file, through the same proxy settings (http_proxy) as the app's own requests.
    ''' </summary>
    Public Class DownloadOperation
        Private Shared ReadOnly s_client As New HttpClient
        Private ReadOnly c_uri As Uri
        Private ReadOnly c_file As StorageFile

        Friend Sub New(uri As Uri, file As StorageFile)
            c_uri = uri
            c_file = file
        End Sub

        Public Async Function StartAsync() As Task(Of DownloadOperation)
            Using response = Await s_client.GetAsync(c_uri)
                response.EnsureSuccessStatusCode()
                Using target = File.Create(c_file.Path)
                    Await response.Content.CopyToAsync(target)
                End Using
            End Using
            Return Me
        End Function
    End Class

End Namespace
