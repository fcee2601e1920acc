Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Ionic.Zip
Imports Xunit

'A temporary copy of the program's folder, in which the real ComboLiveUpdate.exe runs under the test run's X display.
Public Class AppFolder
    Implements IDisposable
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "clu-" & Guid.NewGuid().ToString("N"))
    'A release laid out as the update server serves it, and as a multi-user server's share holds it.
    Public ReadOnly Release As String = Dir & "-release"
    Private ReadOnly started As New List(Of Process)

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f As String In Directory.GetFiles(bin, "*", SearchOption.AllDirectories)
            Dim copy As String = Path.Combine(Dir, f.Substring(bin.Length).TrimStart("/"c))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            File.Copy(f, copy)
        Next
        Directory.CreateDirectory(Path.Combine(Release, "LiveUpdate", "webecombo"))
    End Sub

    Public Function Run(ByVal exe As String, Optional ByVal args As String = "") As Process
        Dim info As New ProcessStartInfo("mono", exe & " " & args) With {.WorkingDirectory = Dir, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        started.Add(Process.Start(info))
        Return started.Last()
    End Function

    'Runs the program and waits for it to end by itself.
    Public Sub RunToEnd()
        Assert.True(Run("ComboLiveUpdate.exe").WaitForExit(90000), "ComboLiveUpdate.exe did not end")
    End Sub

    Public Function Text(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(Dir, name))
    End Function

    Public Sub Write(ByVal name As String, ByVal content As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Dir, name)))
        File.WriteAllText(Path.Combine(Dir, name), content)
    End Sub

    Public Shared Function Manifest(ByVal comboExe As String, ByVal liveUpdate As String, ByVal other As String, ByVal webecombo As String) As String
        Return "<root><ComboExeVer>" & comboExe & "</ComboExeVer><ComboLiveupdate>" & liveUpdate & "</ComboLiveupdate><Other>" & other &
            "</Other><webecomboversion>" & webecombo & "</webecomboversion></root>"
    End Function

    'Lays out a release: the manifest and the three zips, each holding a file named after it, WebtelComboPack.zip also the product stand-in and Other.zip a DBConnect.dll.
    Public Sub MakeRelease(ByVal manifest As String)
        File.WriteAllText(Path.Combine(Release, "LiveUpdate", "WebtelComboLiveUpdate.xml"), manifest)
        For Each part As String In {"WebtelComboPack", "ComboLiveUpdate1", "Other"}
            Using zip As New ZipFile()
                zip.AddEntry(part & ".txt", "from " & part)
                If part = "WebtelComboPack" Then zip.AddFile(Path.Combine(Dir, "WebtelComboPack.exe"), "")
                If part = "Other" Then zip.AddEntry("DBConnect.dll", "new")
                zip.Save(Path.Combine(Release, "LiveUpdate", "webecombo", part & ".zip"))
            End Using
        Next
    End Sub

    'Serves the release through the update server stand-in and points the program's proxy setting at it.
    Public Sub ServeRelease(ByVal manifest As String)
        MakeRelease(manifest)
        Dim port As Integer = PointProxyAtFreePort()
        Run("UpdateServer.exe", """" & Release & """ " & port)
        WaitFor(Function() CanConnect(port), "the update server stand-in")
    End Sub

    'Points the proxy setting at a free port of this machine, where nothing listens yet.
    Public Function PointProxyAtFreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Write("Settings/proxySetting.xml", "<root><name>127.0.0.1</name><port>" & port & "</port></root>")
        Return port
    End Function

    Private Shared Function CanConnect(ByVal port As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        Dim until As Date = Date.Now.AddSeconds(60)
        While Not condition()
            If Date.Now > until Then Throw New TimeoutException("waited for " & what)
            Thread.Sleep(200)
        End While
    End Sub

    Public Sub WaitForProduct()
        WaitFor(Function() File.Exists(Path.Combine(Dir, "WebtelComboPack.log")), "the product stand-in to start")
    End Sub

    'The visible X window whose title is exactly the given text: forms, message boxes and their buttons and labels.
    Public Shared Function Window(ByVal title As String) As String
        WaitFor(Function() Visible(title), "a window " & title)
        Return Xdotool("search --onlyvisible --name ""^" & title & "$""").Split(ChrW(10))(0)
    End Function

    Public Shared Function Visible(ByVal title As String) As Boolean
        Return Xdotool("search --onlyvisible --name ""^" & title & "$""").Length > 0
    End Function

    Public Shared Sub Click(ByVal title As String)
        Xdotool("mousemove --window " & Window(title) & " 5 5 click 1")
    End Sub

    Private Shared Function Xdotool(ByVal args As String) As String
        Dim info As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd().Trim()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In started
            If Not p.HasExited Then p.Kill()
        Next
        Try
            Directory.Delete(Dir, True)
            Directory.Delete(Release, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
