'Stand-in for the maker's WebtelDownload library: only the members ComboLiveUpdate calls.
'Each download runs in one stream on a background thread; the segment count is accepted and not split.
Imports System.IO
Imports System.Net
Imports System.Threading

Public Class ResourceLocation
    Public Property URL As String
End Class

Public Class RemoteFileInfo
    Public Property FileSize As Long
End Class

Public Class DownloadManager
    Public Shared ReadOnly Property Instance As New DownloadManager

    Public Function Add_BackGround(ByVal location As ResourceLocation, ByVal mirrors As ResourceLocation(), ByVal localFile As String, ByVal segments As Integer, ByVal autoStart As Boolean) As Downloader
        Dim d As New Downloader(location, localFile)
        If autoStart Then d.Start()
        Return d
    End Function
End Class

Public Class Downloader
    Private ReadOnly _location As ResourceLocation
    Private ReadOnly _localFile As String
    Public Property State As Core.DownloaderState = Core.DownloaderState.NeedToPrepare
    Public Property RemoteFileInfo As RemoteFileInfo
    Public Property Transfered As Long

    Friend Sub New(ByVal location As ResourceLocation, ByVal localFile As String)
        _location = location
        _localFile = localFile
    End Sub

    Public Sub Start()
        State = Core.DownloaderState.Working
        Dim t As New Thread(AddressOf Run)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Run()
        Try
            If Not Extension.Protocols.HttpFtpProtocolExtension.Enabled Then Throw New NotSupportedException("No protocol extension for " & _location.URL)
            Dim request As WebRequest = WebRequest.Create(_location.URL)
            request.Proxy = Ext.Protocols.ProxyLAN.Proxy
            Using response As WebResponse = request.GetResponse(), input As Stream = response.GetResponseStream(), output As New FileStream(_localFile, FileMode.Create)
                RemoteFileInfo = New RemoteFileInfo With {.FileSize = response.ContentLength}
                Dim buffer(8191) As Byte
                Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                While count > 0
                    output.Write(buffer, 0, count)
                    Transfered += count
                    count = input.Read(buffer, 0, buffer.Length)
                End While
            End Using
            State = Core.DownloaderState.Completed
        Catch ex As Exception
            State = Core.DownloaderState.Error
        End Try
    End Sub
End Class

Namespace Core
    Public Enum DownloaderState
        NeedToPrepare
        Working
        Completed
        [Error]
    End Enum
End Namespace

Namespace Core.Extensions
    Public Interface IExtension
    End Interface
End Namespace

Namespace Extension.Protocols
    'Creating it enables HTTP and FTP downloads.
    Public Class HttpFtpProtocolExtension
        Implements Core.Extensions.IExtension
        Friend Shared Enabled As Boolean

        Public Sub New()
            Enabled = True
        End Sub
    End Class
End Namespace

Namespace Ext.Protocols
    Public Class ProxyLAN
        Friend Shared Proxy As IWebProxy

        Public Sub setProxy(ByVal name As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
            Dim wp As New WebProxy(name, port)
            If user.Length > 0 Then wp.Credentials = New NetworkCredential(user, password)
            Proxy = wp
        End Sub

        Public Sub ResetProxy()
            Proxy = Nothing
        End Sub
    End Class
End Namespace
