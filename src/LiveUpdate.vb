Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml
Imports Ionic.Zip

Imports WebtelDownload
Imports WebtelDownload.Core.Extensions
Imports WebtelDownload.Extension.Protocols

Public Class LiveUpdate
    'Variables
    Dim i As Integer = 0
    ''' <summary>
    ''' Version read from the client's own manifest in compareXML. LoadData, MoveOriginalFile and
    ''' RollBack use it to name the backup folder UpdateVer\Ver&lt;glb_ver&gt;. For example, a
    ''' client version of 3.2 gives UpdateVer\Ver3.2. On the forced full-update path it is never
    ''' assigned, so it stays 0 and the folder is UpdateVer\Ver0.
    ''' </summary>
    Dim glb_ver As Double
    ''' <summary>
    ''' Overall version in the downloaded manifest. Timer1_Tick runs LoadData only when this is
    ''' greater than varclient; the forced full-update path in compareXML sets it to 1 to guarantee
    ''' that.
    ''' </summary>
    Dim varserver As Double
    ''' <summary>
    ''' Overall version in the local Config manifest. The forced full-update path sets it to 0, so
    ''' the comparison in Timer1_Tick always passes there.
    ''' </summary>
    Dim varclient As Double
    Private taketime As Integer
    'download var
    Private _oStream As Stream
    Private _oFile As FileStream
    Dim recived As Boolean = True
    Private _iTotalBytes As Integer
    Private _oWebClient As WebClient
    Private Const _iBUFFER_SIZE As Integer = 8192
    Private _DataBuffer() As Byte = New Byte(_iBUFFER_SIZE - 1) {}
    '--Variables

    'Update related Variables
    Dim boolcomboexe As Boolean = False
    ''' <summary>
    ''' Same as boolcomboexe, but for the second executable package (ComboLiveUpdate1.zip);
    ''' MoveOriginalFile moves ComboLiveUpdate.exe into the backup folder.
    ''' </summary>
    Dim boolwebecomboLiveUpdate As Boolean = False
    ''' <summary>
    ''' Same as the other two flags, for Other.zip. MoveOriginalFile copies the three DLLs and
    ''' RegisterCOM.exe into the backup folder, rather than moving them.
    ''' </summary>
    Dim Other As Boolean = False
    ''' <summary>
    ''' Base location for every remote path: either an HTTP root or a UNC root of the form
    ''' "\\server". Paths are built by appending forward-slash segments such as
    ''' "/LiveUpdate/webecombo/Other.zip".
    ''' </summary>
    Dim CommonPath As String
    ''' <summary>
    ''' Set by CheckMultiUser. It decides whether a share can be used as the source and whether
    ''' downloads are pushed to the server share afterwards.
    ''' </summary>
    Dim MultiUserInstalled As Boolean = False
    Dim ClientName As String
    ''' <summary>
    ''' True when updates are copied from the server share instead of downloaded. DownloadUpdatexml
    ''' then copies the manifest, and compareXML checks that each needed zip exists on the share.
    ''' </summary>
    Dim LocalUpdate As Boolean = False
    Dim extensions As List(Of IExtension)
    ''' <summary>
    ''' Set by StopTaxSrv as soon as it finds any instance of the server processes. StartTaxSRV
    ''' restarts the service only when this is True, so a service that was not running beforehand is
    ''' left alone.
    ''' </summary>
    Dim IsClosedByUs As Boolean = False

#Region "LiveUpdate_Load"
    ''' <summary>
    ''' Runs the whole check before the form is usable: decide the user mode, pick a source, fetch
    ''' the server manifest, compare versions, then arm Timer1. The download itself happens later in
    ''' LoadData.
    ''' </summary>
    Private Sub LiveUpdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Enable HTTP & FTP extension to enable internet connection
            extensions = New List(Of IExtension)()
            extensions.Add(New HttpFtpProtocolExtension())
        Catch ex As Exception

        End Try

        Try
            ' CheckMultiUser ends the process itself when no configuration file exists. Other
            ' exceptions thrown while reading it are swallowed here, which leaves
            ' MultiUserInstalled False.
            CheckMultiUser() 'check if multiuser ro single user \\ setting
        Catch ex As Exception

        End Try
        Try
            ' Single-user always uses the first HTTP host. Multi-user uses the server share only
            ' when the local.dll marker is in the startup folder. If ReadServerName fails it
            ' returns an empty string, and CommonPath becomes just "\\".
            If MultiUserInstalled = False Then
                CommonPath = "http://liveupdate.northwind.example"    'TAx
            Else  'its MULTIUSER
                If File.Exists(Application.StartupPath + "\local.dll") Then
                    CommonPath = "\\" & ReadServerName()
                    LocalUpdate = True
                Else
                    CommonPath = "http://liveupdate.northwind.example"  'TAx
                End If
            End If
            Lbl_Source.Text = "Updating From : " & CommonPath

            ' One retry is made. Without the local marker, the second attempt switches to the
            ' alternate host. With it, the same share path is tried again. In local mode a failed
            ' copy throws instead of returning False, so control goes straight to the Catch below.
            If DownloadUpdatexml() = False Then
                'Local update implemented so no need of outside Update Try only if not Local Update
                If Not File.Exists(Application.StartupPath + "\local.dll") Then
                    CommonPath = "http://liveupdate.northwindapi.example"   'TAx
                    Lbl_Source.Text = "Updating From : " & CommonPath
                End If

                If DownloadUpdatexml() = False Then
                    MessageBox.Show("Northwind server under maintenance. Please try after some time.")
                    ' Leaves with Timer1 still disabled. No download is ever started, and the form
                    ' stays open until the user closes it.
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' Any failure while choosing the source or fetching the manifest ends up here. The
            ' marker is removed so the next run does not try the share, and End then stops the
            ' process outright.
            MessageBox.Show(ex.Message, "Web-e-combo Live Update", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblInfo.Refresh()
            lblInfo.Text = "LiveUpdate Failed"
            Try
                If File.Exists(Application.StartupPath + "\local.dll") Then
                    File.Delete(Application.StartupPath + "\local.dll")
                End If
            Catch ex2 As Exception

            End Try
            My.Resources.ResourceManager.ReleaseAllResources()
            For Each obj_Process As Process In Process.GetProcesses()
                If obj_Process.ProcessName.ToLower = "ComboLiveUpdate" Or obj_Process.ProcessName.ToLower = "ComboLiveUpdate.exe" Then
                    obj_Process.CloseMainWindow()
                    If obj_Process.HasExited = False Then obj_Process.Kill()
                End If
            Next
            GC.Collect()
            GC.WaitForPendingFinalizers()
            End 'exit code if update fail
        End Try
        Try
            ' compareXML fills the package flags, the status list and the two version fields. A
            ' missing version tag makes its node lookup return Nothing, and the resulting
            ' exception is caught here.
            compareXML()
        Catch ex As Exception
            MsgBox(ex.Message)
            lblInfo.Refresh()
            lblInfo.Text = "LiveUpdate Failed"
            Try
                If File.Exists(Application.StartupPath + "\local.dll") Then
                    File.Delete(Application.StartupPath + "\local.dll")
                End If
            Catch ex2 As Exception

            End Try
            ' Shell with Wait False returns immediately, so the started program runs independently
            ' while this process goes on to End.
            Shell(Application.StartupPath & "\ComboLiveUpdate.exe", AppWinStyle.NormalFocus, False, -1) 'to show update fail
            My.Resources.ResourceManager.ReleaseAllResources()
            For Each obj_Process As Process In Process.GetProcesses()
                If obj_Process.ProcessName.ToLower = "ComboLiveUpdate" Or obj_Process.ProcessName.ToLower = "ComboLiveUpdate.exe" Then
                    obj_Process.CloseMainWindow()
                    If obj_Process.HasExited = False Then obj_Process.Kill()
                End If
            Next
            GC.Collect()
            GC.WaitForPendingFinalizers()
            End 'exit code when matching fails
        End Try
        ' Timer1 is enabled only after a successful compare. This defers LoadData to the first
        ' tick, so the form can paint before the blocking download work starts.
        Timer1.Enabled = True
    End Sub
#End Region

#Region "Multiuser Check"
    ''' <summary>
    ''' The configuration is read from the system folder first, then from Settings under the startup
    ''' folder. Only the UConfig element is used. Although the file is named .dll, it is loaded as
    ''' XML.
    ''' </summary>
    Public Sub CheckMultiUser()
        MultiUserInstalled = False
        Dim Multiuser As String = ""
        Dim PathOfConfiguration As String = ""
        PathOfConfiguration = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
        ' With neither file present there is no way to decide the mode, so the user is told and
        ' End terminates the application.
        If File.Exists(PathOfConfiguration + "\WINa86pz.dll") Or File.Exists(Application.StartupPath + "\Settings\WINa86pz.dll") Then
            Dim Doc As XmlDocument = New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the file are not fetched
            ' while loading.
            Doc.XmlResolver = Nothing
            Try
                ' If loading the system-folder copy fails (for example, because only the Settings
                ' copy exists), the Settings copy is tried. A failure there propagates to the
                ' caller.
                Doc.Load(PathOfConfiguration + "\WINa86pz.dll")
            Catch ex2 As Exception
                Doc.Load(Application.StartupPath + "\Settings\WINa86pz.dll")
            End Try
            Dim config As Xml.XmlNodeList = Doc.GetElementsByTagName("UConfig")
            ' If there is no UConfig element, config(0) is Nothing and this line throws. The
            ' caller swallows that, leaving single-user mode.
            Multiuser = config(0).InnerText.Trim
            ' Only the second fixed token selects multi-user. The first token and any other text
            ' both give single-user.
            If Multiuser = "bheubdl59jgfd" Then
                Multiuser = "SingleUser"
            ElseIf Multiuser = "qfzqj76me23bp" Then
                Multiuser = "MultiUser"
            Else
                Multiuser = "SingleUser"
            End If
        Else
            MsgBox("Unable to Load Configuration Setting." & vbCrLf & "Please Contact to Vendor or Reinstall Product." & vbCrLf & vbCrLf & "Application Terminated.", MsgBoxStyle.Critical, "Configuration Error")
            End
        End If

        If Multiuser = "MultiUser" Then
            MultiUserInstalled = True
            ClientName = System.Environment.MachineName
        Else
            MultiUserInstalled = False
        End If
    End Sub

    ''' <summary>
    ''' Takes the first character of the system folder path as the drive letter, so
    ''' "C:\Windows\system32" gives "C". It then loads a settings XML at a fixed path on that drive
    ''' and returns its ServerName text. Any failure, such as a missing file or tag, returns an
    ''' empty string.
    ''' </summary>
    Public Function ReadServerName() As String
        'get server name
        Dim servername As String
        Dim doc As XmlDocument
        Try
            doc = New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load((Strings.Left(System.Environment.GetFolderPath(Environment.SpecialFolder.System), 1) & ":\Program Files\MySQL\MySQL Server 5.0\Settings\Config.xml"))
            servername = doc.GetElementsByTagName("ServerName").Item(0).InnerText
        Catch ex As Exception
            servername = ""
        End Try
        ReadServerName = servername
    End Function
#End Region

#Region "Download Update"
    ''' <summary>
    ''' Places the server manifest at Temp\WebtelComboLiveUpdate.xml and returns True on success.
    ''' LoadData, compareXML and CopyFilesToserver all read from this Temp folder, so its contents
    ''' belong to the current run.
    ''' </summary>
    Private Function DownloadUpdatexml() As Boolean
        Dim xmlPath As String
        Dim logicalPath As String

        DownloadUpdatexml = False
        ' The same forward-slash path serves both HTTP and UNC sources, because Windows file APIs
        ' accept "/" as a separator.
        xmlPath = CommonPath & "/LiveUpdate/WebtelComboLiveUpdate.xml"
        Try
            ' Temp is emptied first, so zips left by an earlier run are not unpacked again by
            ' movefile or pushed to the server. Failures here are ignored, and old files can then
            ' survive.
            If Directory.Exists(Application.StartupPath & "\Temp") Then
                Try
                    Directory.Delete(Application.StartupPath & "\Temp", True)
                    Directory.CreateDirectory(Application.StartupPath & "\Temp")
                Catch ex As Exception

                End Try
            Else
                Try
                    Directory.CreateDirectory(Application.StartupPath & "\Temp")
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try


        ' The copy is not inside a Try, so a missing share file throws to the caller instead of
        ' returning False. The target cannot already exist because Temp was just recreated.
        If LocalUpdate = True Then
            logicalPath = Application.StartupPath & "\Temp\WebtelComboLiveUpdate.xml"
            File.Copy(xmlPath, logicalPath)
            DownloadUpdatexml = True
        Else
            logicalPath = Application.StartupPath & "\Temp\WebtelComboLiveUpdate.xml"

            _oWebClient = New WebClient

            Dim name As String = ""
            Dim port As Integer = 0
            Dim uname As String = ""
            Dim pwd As String = ""
            ' A proxy is used only when both a host and a positive port were read. It
            ' authenticates with the logged-on Windows user's default credentials rather than the
            ' stored user name and password.
            getproxySetting(Application.StartupPath, name, port, uname, pwd)
            If name.Length > 0 And port > 0 Then
                Dim wp As New WebProxy("http://" & name & ":" & port)
                wp.Credentials = CredentialCache.DefaultCredentials

                _oWebClient.Proxy = wp
            End If
            Try
                ' A failed download is logged and the function returns False, which lets the Load
                ' handler retry against the alternate host.
                _oWebClient.DownloadFile(xmlPath, logicalPath)
                DownloadUpdatexml = True
            Catch ex As Exception
                WriteLog("DownloadUpdatexml Exception = " & ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Reads the proxy host, port, user and password from Settings\proxySetting.xml. Each node is
    ''' read independently: a missing node makes SelectSingleNode return Nothing, and the resulting
    ''' exception sets just that value to its default. InnerXml returns escaped characters as entity
    ''' text.
    ''' </summary>
    Public Sub getproxySetting(ByVal path As String, ByRef name As String, ByRef port As Integer, ByRef uname As String, ByRef pwd As String)
        Dim strFile As String = path & "\Settings\proxySetting.xml"
        Try
            If File.Exists(strFile) Then
                Dim objXmlDoc As New XmlDocument
                objXmlDoc.XmlResolver = Nothing
                objXmlDoc.Load(strFile)
                Try
                    name = objXmlDoc.SelectSingleNode("root/name").InnerXml
                Catch ex As Exception
                    name = ""
                End Try
                Try
                    ' Val reads leading digits only, so "8080x" gives 8080 and non-numeric text
                    ' gives 0, which turns the proxy off.
                    port = Val(objXmlDoc.SelectSingleNode("root/port").InnerXml)
                Catch ex As Exception
                    port = 0
                End Try
                Try
                    uname = objXmlDoc.SelectSingleNode("root/username").InnerXml
                Catch ex As Exception
                    uname = ""
                End Try
                Try
                    pwd = objXmlDoc.SelectSingleNode("root/password").InnerXml
                Catch ex As Exception
                    pwd = ""
                End Try
            Else
                ' If a load error happens before this point, the outer Catch leaves the ByRef
                ' arguments as the caller passed them. Both callers pass empty strings and 0.
                name = ""
                port = 0
                uname = ""
                pwd = ""
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Btn Cancel & Timer1 Tick"
    ''' <summary>
    ''' Closing is only possible after confirmation. While LoadData runs on the UI thread, this
    ''' click is handled only during its Application.DoEvents calls.
    ''' </summary>
    Private Sub btn_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_cancel.Click
        If MsgBox("Do you want to stop updation process ?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "Live Update") = MsgBoxResult.No Then Exit Sub

        Me.Close()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Disabled first so the tick runs once. When the versions are equal, compareXML has
        ' already launched the main program and ended, so this check guards the remaining cases.
        Timer1.Enabled = False
        If (varserver > varclient) Then LoadData()
    End Sub
#End Region

    'LoadVersion Start.
    Sub LoadData()
        ' Work runs in fixed order: download the flagged zips into Temp, back up current files,
        ' stop the server processes and unpack, swap the manifest, push the files to the server
        ' share if needed, clean up, restart the service, launch the main program and End. Every
        ' failure path ends the process, so control never returns to the form.
        Try


            ' The backup folder is created before any download. That lets the Catch below delete
            ' it as a unit when a download fails, so no half-filled backup is left.
            If (Directory.Exists(Application.StartupPath & "\UpdateVer") = False) Then
                Directory.CreateDirectory(Application.StartupPath & "\UpdateVer")
            End If
            If (Directory.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver) = False) Then
                Directory.CreateDirectory(Application.StartupPath & "\UpdateVer\Ver" & glb_ver)
            End If

            If boolcomboexe = True Then
                lblInfo.Refresh()
                lblInfo.Text = "Downloading the List Of Updates..(Web-e-Combo)"
                ' Download blocks until the transfer finishes or throws, so the three packages
                ' download strictly one after another.
                _iTotalBytes = 0 : recived = False
                downloadComboExe()
            End If


            List_status.Refresh()
            ' The class field i is the loop counter. After Exit For it holds the matched index;
            ' with no match it ends at Items.Count. For example, with 3 items and a match at 0,
            ' item 1 becomes TopItem. With no match, i + 1 exceeds the last index and TopItem is
            ' unchanged.
            For Me.i = 0 To List_status.Items.Count - 1
                If (List_status.Items.Item(i).Text = "WEB-e-Combo Updates") Then
                    List_status.Items.Item(i).Text = "Downloading Completed (Web-e-Combo)"
                    List_status.Items.Item(i).Checked = True
                    Exit For
                End If
            Next
            If (i + 1) <= (List_status.Items.Count - 1) Then
                List_status.TopItem = List_status.Items.Item(i + 1)
            End If
            List_status.Refresh()
            ProgressBar1.Visible = False
            ' compareXML adds a status entry only for each flagged package, so for an unflagged
            ' package the search below finds nothing and changes nothing.
            If boolwebecomboLiveUpdate = True Then
                lblInfo.Refresh()
                lblInfo.Text = "Downloading the List Of Updates..(LiveUpdate)"
                _iTotalBytes = 0 : recived = False
                downloadLiveUpdate()
            End If

            List_status.Refresh()
            For Me.i = 0 To List_status.Items.Count - 1
                If (List_status.Items.Item(i).Text = "ComboLiveupdate") Then
                    List_status.Items.Item(i).Text = "Downloading Completed (LiveUpdate)"
                    List_status.Items.Item(i).Checked = True
                    Exit For
                End If
            Next
            If (i + 1) <= (List_status.Items.Count - 1) Then
                List_status.TopItem = List_status.Items.Item(i + 1)
            End If
            List_status.Refresh()
            ProgressBar1.Visible = False

            If Other = True Then
                lblInfo.Refresh()
                lblInfo.Text = "Downloading the List Of Updates..(Others)"
                _iTotalBytes = 0 : recived = False
                downloadOthers()
            End If

            List_status.Refresh()
            For Me.i = 0 To List_status.Items.Count - 1
                If (List_status.Items.Item(i).Text = "Others Files Updates") Then
                    List_status.Items.Item(i).Text = "Downloading Completed (Others)"
                    List_status.Items.Item(i).Checked = True
                    Exit For
                End If
            Next
            If (i + 1) <= (List_status.Items.Count - 1) Then
                List_status.TopItem = List_status.Items.Item(i + 1)
            End If
            List_status.Refresh()
            ProgressBar1.Visible = False
        Catch ex As Exception
            ' Any download error, including the WebException that Download throws for an Error
            ' state, lands here. The backup folder is removed because nothing has been replaced
            ' yet. The main program is then relaunched and the process ends.
            If Directory.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver) Then
                Dim di As New IO.DirectoryInfo(Application.StartupPath & "\UpdateVer\Ver" & glb_ver)
                di.Delete(True)
            End If
            lblInfo.Refresh()
            lblInfo.Text = "LiveUpdate Failed"
            Shell(Application.StartupPath & "\WebtelComboPack.exe", AppWinStyle.NormalFocus, False, -1) 'to show update fail
            My.Resources.ResourceManager.ReleaseAllResources()
            For Each obj_Process As Process In Process.GetProcesses()
                If obj_Process.ProcessName.ToLower = "ComboLiveUpdate" Or obj_Process.ProcessName.ToLower = "ComboLiveUpdate.exe" Then
                    obj_Process.CloseMainWindow()
                    If obj_Process.HasExited = False Then obj_Process.Kill()
                End If
            Next
            GC.Collect()
            GC.WaitForPendingFinalizers()
            End 'to exit from component zipped file is corrupt
        End Try


        Me.Refresh()
        Me.Text = "Live Update"
        lblInfo.Refresh()
        lblInfo.Text = "Taking Files Backup... "
        Application.DoEvents()
        Try
            ' MoveOriginalFile swallows its own per-file errors, so this Catch fires only when the
            ' backup folder cannot be created.
            MoveOriginalFile()
        Catch ex As Exception
            lblInfo.Text = "Error Moving Old Files : Rolling Back Old Files."
            RollBack()
            lblInfo.Refresh()
            lblInfo.Text = "LiveUpdate Failed"
            My.Resources.ResourceManager.ReleaseAllResources()
            For Each obj_Process As Process In Process.GetProcesses()
                If obj_Process.ProcessName.ToLower = "ComboLiveUpdate" Or obj_Process.ProcessName.ToLower = "ComboLiveUpdate.exe" Then
                    obj_Process.CloseMainWindow()
                    If obj_Process.HasExited = False Then obj_Process.Kill()
                End If
            Next
            GC.Collect()
            GC.WaitForPendingFinalizers()
            End
        End Try
        Application.DoEvents()


        lblInfo.Refresh()
        lblInfo.Text = "Updating Latest Files .. "

        Try
            ' The server processes are stopped before unpacking so they do not hold the files
            ' being overwritten. movefile throws on the first entry that cannot be extracted.
            StopTaxSrv()
            movefile()
        Catch ex As Exception
            lblInfo.Text = "Error Updating Files : Rolling Back Previous Files."
            ' RollBack restores from UpdateVer\Ver<glb_ver>. The service is restarted even on
            ' failure, so the server side is not left down.
            RollBack()
            StartTaxSRV()
            MsgBox(ex.Message)
            lblInfo.Refresh()
            lblInfo.Text = "LiveUpdate Failed"
            Shell(Application.StartupPath & "\WebtelComboPack.exe", AppWinStyle.NormalFocus, False, -1) 'to show update fail
            My.Resources.ResourceManager.ReleaseAllResources()
            For Each obj_Process As Process In Process.GetProcesses()
                If obj_Process.ProcessName.ToLower = "ComboLiveUpdate" Or obj_Process.ProcessName.ToLower = "ComboLiveUpdate" Then
                    obj_Process.CloseMainWindow()
                    If obj_Process.HasExited = False Then obj_Process.Kill()
                End If
            Next
            GC.Collect()
            GC.WaitForPendingFinalizers()
            End
        End Try

        'Update WebtelComboLiveUpdate.xml
        If File.Exists(Application.StartupPath + "\Config\WebtelComboLiveUpdate.xml") Then
            ' The current Config manifest is archived into the backup folder, replacing any
            ' earlier archive, and then replaced with the downloaded one. The next compareXML
            ' therefore sees the new versions. If the delete succeeds but the copy fails, Config
            ' has no manifest and the next run takes the full-update path.
            Try

                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboLiveUpdate.xml") Then
                    File.Delete(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboLiveUpdate.xml")
                    File.Copy(Application.StartupPath & "\Config\WebtelComboLiveUpdate.xml", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboLiveUpdate.xml")
                Else
                    Try
                        File.Copy(Application.StartupPath & "\Config\WebtelComboLiveUpdate.xml", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboLiveUpdate.xml")
                    Catch ex As Exception

                    End Try

                End If


                File.Delete(Application.StartupPath & "\Config\WebtelComboLiveUpdate.xml")
                File.Copy(Application.StartupPath & "\Temp\WebtelComboLiveUpdate.xml", Application.StartupPath & "\Config\WebtelComboLiveUpdate.xml")
            Catch ex As Exception

            End Try
        Else
            ' With no local manifest, the downloaded one seeds both the backup folder and Config.
            Try
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboLiveUpdate.xml") Then
                    File.Delete(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboLiveUpdate.xml")
                    File.Copy(Application.StartupPath & "\Temp\WebtelComboLiveUpdate.xml", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboLiveUpdate.xml")
                Else
                    Try
                        File.Copy(Application.StartupPath & "\Temp\WebtelComboLiveUpdate.xml", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboLiveUpdate.xml")
                    Catch ex As Exception

                    End Try

                End If


                File.Copy(Application.StartupPath & "\Temp\WebtelComboLiveUpdate.xml", Application.StartupPath & "\Config\WebtelComboLiveUpdate.xml")
            Catch ex As Exception

            End Try
        End If


        'Copy Downloaded Files TO Live Update shared Folder
        If MultiUserInstalled = True Then
            ' Only a multi-user run that downloaded from the internet pushes the files. They go to
            ' \\server\Liveupdate, the same location a local-mode run reads through CommonPath
            ' "\\server" plus "/LiveUpdate/...".
            If LocalUpdate = False Then
                Application.DoEvents()
                lblInfo.Refresh()
                lblInfo.Text = "Updating Files to Server .. "
                CopyFilesToserver(ReadServerName())
            End If
        End If


        Try
            'Delete Temp Directory
            Dim di As New IO.DirectoryInfo(Application.StartupPath & "\Temp")
            ' In the push case the files have already been moved out of Temp. Otherwise the
            ' downloaded zips and manifest are discarded here.
            di.Delete(True)
        Catch ex As Exception

        End Try

        Application.DoEvents()
        lblInfo.Refresh()
        lblInfo.Text = "Download Complete !!"

        ' StartTaxSRV only acts if StopTaxSrv found a server process earlier in this run.
        StartTaxSRV()
        Try
            ' End terminates this process right after starting the main program, so the Catch
            ' below is never reached from End.
            Shell(Application.StartupPath & "\WebtelComboPack.exe", AppWinStyle.NormalFocus, False, -1)
            My.Resources.ResourceManager.ReleaseAllResources()
            For Each obj_Process As Process In Process.GetProcesses()
                If obj_Process.ProcessName.ToLower = "ComboLiveUpdate" Or obj_Process.ProcessName.ToLower = "ComboLiveUpdate.exe" Then
                    obj_Process.CloseMainWindow()
                    If obj_Process.HasExited = False Then obj_Process.Kill()
                End If
            Next

            GC.Collect()
            GC.WaitForPendingFinalizers()
            End 'to exit from   component zipped file is corrupt
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Kills every process under each of three name variants and logs the counts.
    ''' GetProcessesByName takes names without ".exe". IsClosedByUs becomes True as soon as one
    ''' instance is found, even if its Kill then fails.
    ''' </summary>
    Private Sub StopTaxSrv()
        Try
            Dim p As Process()

            p = Process.GetProcessesByName("TaxSrv")
            WriteLog("TaxSrv Instance Found = " & p.Length)
            If p.Length > 0 Then
                For Each pobj As Process In p
                    IsClosedByUs = True
                    Try
                        pobj.Kill()
                    Catch ex As Exception
                        WriteLog("Close TaxSrv Instance Error : " & ex.Message)
                    End Try

                Next
                WriteLog(p.Length & " TaxSrv Instance Closed")
            End If
            p = Process.GetProcessesByName("TaxSrv~1")
            WriteLog("TaxSrv~1 Instance Found = " & p.Length)
            If p.Length > 0 Then
                For Each pobj As Process In p
                    IsClosedByUs = True
                    Try
                        pobj.Kill()
                    Catch ex As Exception
                        WriteLog("Close TaxSrv~1 Instance Error : " & ex.Message)
                    End Try

                Next
                WriteLog(p.Length & " TaxSrv~1 Instance Closed")
            End If
            p = Process.GetProcessesByName("TaxSrv~2")
            WriteLog("TaxSrv~2 Instance Found = " & p.Length)
            If p.Length > 0 Then
                For Each pobj As Process In p
                    IsClosedByUs = True
                    Try
                        pobj.Kill()
                    Catch ex As Exception
                        WriteLog("Close TaxSrv~2 Instance Error : " & ex.Message)
                    End Try

                Next
                WriteLog(p.Length & " TaxSrv~2 Instance Closed")
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Restarts the service only when no instance of any of the three names is running and
    ''' StopTaxSrv had found one. It starts Net.exe without waiting, so the log line reports the
    ''' launch, not the service's actual state.
    ''' </summary>
    Public Sub StartTaxSRV()
        Try
            WriteLog("TaxSrv Instance = " & Process.GetProcessesByName("TaxSrv").Length)
            WriteLog("TaxSrv~1 Instance = " & Process.GetProcessesByName("TaxSrv~1").Length)
            WriteLog("TaxSrv~2 Instance = " & Process.GetProcessesByName("TaxSrv~2").Length)
            WriteLog("TaxSrv ISClosedByUs = " & IsClosedByUs)

            If Process.GetProcessesByName("TaxSrv").Length = 0 AndAlso Process.GetProcessesByName("TaxSrv~1").Length = 0 AndAlso Process.GetProcessesByName("TaxSrv~2").Length = 0 Then
                If IsClosedByUs = True Then
                    ' Creating the controller does not contact the service; reading Status does. A
                    ' missing service therefore throws there, and the outer Catch logs it.
                    Dim objServiceController As New System.ServiceProcess.ServiceController("WebtelServer")

                    If objServiceController.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        WriteLog("Start Service When Stoped")

                    ElseIf objServiceController.Status = ServiceProcess.ServiceControllerStatus.Paused Then
                        WriteLog("Start Service When Paused")
                    End If

                    If objServiceController.Status = ServiceProcess.ServiceControllerStatus.Stopped OrElse objServiceController.Status = ServiceProcess.ServiceControllerStatus.Paused Then
                        Try
                            Dim objproc As New Process
                            objproc.StartInfo.FileName = "Net.exe"
                            objproc.StartInfo.Arguments = "Start WebtelServer 5"
                            objproc.Start()

                            WriteLog("WebtelServer Service Start ")
                        Catch ex As Exception
                            WriteLog("on start WebtelServer Srvice function Exception = " & ex.Message)
                        End Try

                    End If
                End If

            End If


        Catch ex As Exception
            WriteLog("StartTaxSRV Error : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The two executables are moved into the backup folder, so they are absent from the startup
    ''' folder until unpacking writes new copies. The DLLs and RegisterCOM.exe are copied and stay
    ''' in place. A backup of the same name is deleted first, because neither Move nor Copy here
    ''' overwrites. Each file has its own Try, so a missing file does not stop the rest.
    ''' </summary>
    Private Sub MoveOriginalFile()

        If (Directory.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver) = False) Then
            Directory.CreateDirectory(Application.StartupPath & "\UpdateVer\Ver" & glb_ver)
        End If

        If boolcomboexe = True Then
            Try
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboPack.exe") Then
                    File.Delete(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboPack.exe")
                    File.Move(Application.StartupPath & "\WebtelComboPack.exe", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboPack.exe")
                Else
                    File.Move(Application.StartupPath & "\WebtelComboPack.exe", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboPack.exe")

                End If

            Catch ex As Exception

            End Try
            ' Clearing each flag after backing up means a second call would not back the files up
            ' again.
            boolcomboexe = False
        End If
        If boolwebecomboLiveUpdate = True Then
            Try

                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\ComboLiveUpdate.exe") Then
                    File.Delete(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\ComboLiveUpdate.exe")
                    File.Move(Application.StartupPath & "\ComboLiveUpdate.exe", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\ComboLiveUpdate.exe")
                Else
                    File.Move(Application.StartupPath & "\ComboLiveUpdate.exe", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\ComboLiveUpdate.exe")

                End If
            Catch ex As Exception

            End Try
            boolwebecomboLiveUpdate = False

        End If

        If Other = True Then


            Try
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBConnect.dll") Then
                    File.Delete(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBConnect.dll")
                    File.Copy(Application.StartupPath & "\DBConnect.dll", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBConnect.dll")
                Else
                    File.Copy(Application.StartupPath & "\DBConnect.dll", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBConnect.dll")

                End If
            Catch ex As Exception

            End Try
            Try
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBServiceSrv.dll") Then
                    File.Delete(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBServiceSrv.dll")
                    File.Copy(Application.StartupPath & "\DBServiceSrv.dll", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBServiceSrv.dll")
                Else
                    File.Copy(Application.StartupPath & "\DBServiceSrv.dll", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBServiceSrv.dll")

                End If
            Catch ex As Exception

            End Try
            Try
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RemoteClass.dll") Then
                    File.Delete(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RemoteClass.dll")
                    File.Copy(Application.StartupPath & "\RemoteClass.dll", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RemoteClass.dll")
                Else
                    File.Copy(Application.StartupPath & "\RemoteClass.dll", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RemoteClass.dll")

                End If
            Catch ex As Exception

            End Try
            Try
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RegisterCOM.exe") Then
                    File.Delete(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RegisterCOM.exe")
                    File.Copy(Application.StartupPath & "\RegisterCOM.exe", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RegisterCOM.exe")
                Else
                    File.Copy(Application.StartupPath & "\RegisterCOM.exe", Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RegisterCOM.exe")

                End If
            Catch ex As Exception

            End Try
            Other = False
        End If
    End Sub

    ''' <summary>
    ''' Every zip in Temp is extracted into the startup folder, overwriting existing files, in
    ''' whatever order GetFiles returns them. Any extraction error propagates to LoadData.
    ''' </summary>
    Private Sub movefile()
        Dim objDir As New IO.DirectoryInfo(Application.StartupPath & "\Temp")
        For Each objFile As FileInfo In objDir.GetFiles("*.zip")
            unpack(objFile.FullName, Application.StartupPath)
        Next
    End Sub

    ''' <summary>
    ''' For each of six files: if both the live file and a backup exist, the live one is replaced.
    ''' If the live file is missing, the backup is copied in, and when that backup is also missing
    ''' the exception is swallowed. If the live file exists but has no backup, it is left as is.
    ''' </summary>
    Private Sub RollBack()

        Try

            If File.Exists(Application.StartupPath & "\DBConnect.dll") Then
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBConnect.dll") Then
                    File.Delete(Application.StartupPath & "\DBConnect.dll")
                    File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBConnect.dll", Application.StartupPath & "\DBConnect.dll")

                End If
            Else
                File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBConnect.dll", Application.StartupPath & "\DBConnect.dll")
            End If
        Catch ex As Exception

        End Try


        Try

            If File.Exists(Application.StartupPath & "\DBServiceSrv.dll") Then
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBServiceSrv.dll") Then
                    File.Delete(Application.StartupPath & "\DBServiceSrv.dll")
                    File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBServiceSrv.dll", Application.StartupPath & "\DBServiceSrv.dll")

                End If
            Else
                File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\DBServiceSrv.dll", Application.StartupPath & "\DBServiceSrv.dll")
            End If

        Catch ex As Exception

        End Try

        Try

            If File.Exists(Application.StartupPath & "\RemoteClass.dll") Then
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RemoteClass.dll") Then
                    File.Delete(Application.StartupPath & "\RemoteClass.dll")
                    File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RemoteClass.dll", Application.StartupPath & "\RemoteClass.dll")

                End If
            Else
                File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RemoteClass.dll", Application.StartupPath & "\RemoteClass.dll")
            End If

        Catch ex As Exception

        End Try


        Try

            ' The main executable was moved out by MoveOriginalFile. If unpacking never wrote a
            ' new one, the Else branch brings back the moved copy.
            If File.Exists(Application.StartupPath & "\WebtelComboPack.exe") Then
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboPack.exe") Then

                    File.Delete(Application.StartupPath & "\WebtelComboPack.exe")
                    File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboPack.exe", Application.StartupPath & "\WebtelComboPack.exe")
                End If
            Else
                File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\WebtelComboPack.exe", Application.StartupPath & "\WebtelComboPack.exe")
            End If
        Catch ex As Exception

        End Try

        Try

            If File.Exists(Application.StartupPath & "\ComboLiveUpdate.exe") Then
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\ComboLiveUpdate.exe") Then

                    File.Delete(Application.StartupPath & "\ComboLiveUpdate.exe")
                    File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\ComboLiveUpdate.exe", Application.StartupPath & "\ComboLiveUpdate.exe")
                End If
            Else
                File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\ComboLiveUpdate.exe", Application.StartupPath & "\ComboLiveUpdate.exe")
            End If
        Catch ex As Exception

        End Try

        Try

            If File.Exists(Application.StartupPath & "\RegisterCOM.exe") Then
                If File.Exists(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RegisterCOM.exe") Then
                    File.Delete(Application.StartupPath & "\RegisterCOM.exe")
                    File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RegisterCOM.exe", Application.StartupPath & "\RegisterCOM.exe")
                End If
            Else
                File.Copy(Application.StartupPath & "\UpdateVer\Ver" & glb_ver & "\RegisterCOM.exe", Application.StartupPath & "\RegisterCOM.exe")

            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' The manifest goes to \\server\Liveupdate and every other Temp file goes to its Webecombo
    ''' subfolder, replacing existing copies.
    ''' </summary>
    Private Sub CopyFilesToserver(ByVal Servername As String)
        Dim cntr As Integer = 0
lblMoveRetry:
        Dim objDir As New IO.DirectoryInfo(Application.StartupPath & "\Temp")
        Try
            For Each objFile As FileInfo In objDir.GetFiles
                If (objFile.Name.ToLower = "WebtelComboLiveUpdate.xml".ToLower) Then
                    If File.Exists("\\" & Servername & "\Liveupdate\" & objFile.Name) Then
                        File.Delete("\\" & Servername & "\Liveupdate\" & objFile.Name)
                    End If

                    File.Move(objFile.FullName, "\\" & Servername & "\Liveupdate\" & objFile.Name)
                Else

                    If File.Exists("\\" & Servername & "\Liveupdate\webecombo\" & objFile.Name) Then
                        File.Delete("\\" & Servername & "\Liveupdate\Webecombo\" & objFile.Name)
                    End If
                    File.Move(objFile.FullName, "\\" & Servername & "\Liveupdate\Webecombo\" & objFile.Name)
                End If
                cntr = 0
            Next
        Catch ex As Exception
            cntr = cntr + 1
            ' On an error, Temp is listed again; files already moved are gone, so the retry
            ' continues with the rest. cntr resets after each success, giving any one file at most
            ' 4 attempts, after which the leftovers stay in Temp and are deleted with it. An empty
            ' server name fails four times, then gives up.
            If cntr < 4 Then GoTo lblMoveRetry
        End Try
    End Sub
#Region "Compare"
    Private Sub compareXML()
        ' Without the Direct.txt marker, no comparison is made and the full-update path below
        ' runs. The marker is deleted once used, so the next run without a fresh marker updates
        ' everything again.
        If File.Exists(Application.StartupPath & "\Direct.txt") Then
            GoTo upupdate
        End If

' Also reached by GoTo when a manifest cannot be loaded or a needed zip is missing on the share.
' Removing local.dll affects only later runs, because CommonPath and LocalUpdate are already fixed
' for this one.
matchfailed:
        Try
            If File.Exists(Application.StartupPath & "\local.dll") Then
                File.Delete(Application.StartupPath & "\local.dll")
            End If
        Catch ex As Exception

        End Try

        ' All three packages are flagged and the versions are forced to 1 and 0, so Timer1_Tick
        ' always starts LoadData. glb_ver is not set on this path, so backups go to
        ' UpdateVer\Ver0.
        boolcomboexe = True 'if matching fails then download all because setting for server will be different for file
        boolwebecomboLiveUpdate = True 'whether boolwebecomboLiveUpdate=webecomboLiveUpdate.dll &  webecomboLiveUpdate.exe
        Other = True
        varserver = 1
        varclient = 0
        'update all downloaded above and do update
        List_status.Items.Clear()
        List_status.Items.Add("WEB-e-Combo Updates")
        List_status.Items.Add("ComboLiveupdate")
        List_status.Items.Add("Others Files Updates")
        Exit Sub

upupdate:
        Try
            File.Delete(Application.StartupPath & "\Direct.txt")
        Catch ex As Exception

        End Try
        Dim confile As String = Application.StartupPath & "\Config\WebtelComboLiveUpdate.xml"
        Dim xmlserver As String = Application.StartupPath & "\Temp\WebtelComboLiveUpdate.xml"

        Dim xmldoc1 As XmlDocument = New XmlDocument   'doc2 var
        Dim xmldoc2 As XmlDocument = New XmlDocument   'doc var
        Dim NL1, NL2 As XmlNodeList   'n1 var
        Dim val1, val2 As Double
        xmldoc1.XmlResolver = Nothing
        xmldoc2.XmlResolver = Nothing

        Try
            ' A server manifest that is missing or malformed gives a full update rather than an
            ' error.
            xmldoc1.Load(xmlserver)
        Catch ex As Exception
            GoTo matchfailed
        End Try

        Try
            xmldoc2.Load(confile)
        Catch ex As Exception
            GoTo matchfailed
        End Try

        'check whether web-e-comboexe is now and also check its existance
        NL1 = xmldoc1.GetElementsByTagName("ComboExeVer")
        ' A missing tag makes NL1(0) Nothing, and the exception reaches the Load handler's Catch.
        ' Parsing uses the current culture's number format.
        val1 = Double.Parse(NL1(0).InnerText)
        NL2 = xmldoc2.GetElementsByTagName("ComboExeVer")
        val2 = Double.Parse(NL2(0).InnerText)
        ' The comparison is strict: server 3.1 against client 3.0 flags the package, while equal
        ' versions leave it alone.
        If val1 > val2 Then
            boolcomboexe = True
            List_status.Items.Add("WEB-e-Combo Updates")
            ' In local mode the zip must exist on the share before the package is committed.
            ' Otherwise the run falls back to a full update from the same share.
            If LocalUpdate Then
                If Not File.Exists(CommonPath & "/LiveUpdate/webecombo/WebtelComboPack.zip") Then
                    GoTo matchfailed
                End If

            End If

        End If


        ''''''''''''''''''Compare Combolive update Version
        'check whether webecomboLiveUpdate is now and also check its existance
        NL1 = xmldoc1.GetElementsByTagName("ComboLiveupdate")
        val1 = Double.Parse(NL1(0).InnerText)
        NL2 = xmldoc2.GetElementsByTagName("ComboLiveupdate")
        val2 = Double.Parse(NL2(0).InnerText)
        If val1 > val2 Then
            boolwebecomboLiveUpdate = True
            List_status.Items.Add("ComboLiveupdate")
            If LocalUpdate Then
                If Not File.Exists(CommonPath & "/LiveUpdate/webecombo/ComboLiveUpdate1.zip") Then
                    GoTo matchfailed
                End If

            End If
        End If

        'check whether other is now and also check its existance
        Try
            NL1 = xmldoc1.GetElementsByTagName("Other")
            val1 = Double.Parse(NL1(0).InnerText)
            NL2 = xmldoc2.GetElementsByTagName("Other")
            val2 = Double.Parse(NL2(0).InnerText)

        Catch ex As Exception
            ' Any failure here sets val2 to 0. A client manifest without an Other tag therefore
            ' gets Other.zip whenever the server value is above zero.
            val2 = 0
        End Try

        If val1 > val2 Then
            Other = True
            List_status.Items.Add("Others Files Updates")
            If LocalUpdate Then
                If Not File.Exists(CommonPath & "/LiveUpdate/webecombo/Other.zip") Then
                    GoTo matchfailed
                End If

            End If
        End If


        'check now whether webecomboversion is now and also check its existance
        NL1 = xmldoc1.GetElementsByTagName("webecomboversion")
        ' The per-package flags decide what is downloaded, but this overall pair decides whether
        ' anything happens at all. Flags can be set while the overall versions are equal, and then
        ' nothing is updated.
        varserver = Double.Parse(NL1(0).InnerText)
        NL2 = xmldoc2.GetElementsByTagName("webecomboversion")
        varclient = Double.Parse(NL2(0).InnerText)
        glb_ver = varclient

        ' Not newer: the marker is removed, the main program is launched and this process ends, so
        ' Timer1 never fires.
        If varserver <= varclient Then
            Try
                If File.Exists(Application.StartupPath & "\local.dll") Then
                    File.Delete(Application.StartupPath & "\local.dll")
                End If
            Catch ex As Exception

            End Try
            Try

                Shell(Application.StartupPath & "\WebtelComboPack.exe", AppWinStyle.NormalFocus, False, -1)
                My.Resources.ResourceManager.ReleaseAllResources()
                For Each obj_Process As Process In Process.GetProcesses()
                    If obj_Process.ProcessName.ToLower = "ComboLiveUpdate" Or obj_Process.ProcessName.ToLower = "ComboLiveUpdate.exe" Then
                        obj_Process.CloseMainWindow()
                        If obj_Process.HasExited = False Then obj_Process.Kill()
                    End If
                Next
                GC.Collect()
                GC.WaitForPendingFinalizers()
                End
            Catch ex As Exception

            End Try


        End If

    End Sub
#End Region

#Region "DownLoad"
    Sub downloadComboExe()
        ' The URL is built from CommonPath. For a share this gives a UNC path with mixed
        ' separators, which Download copies rather than fetches.
        Dim serverzip As String = CommonPath + "/LiveUpdate/webecombo/WebtelComboPack.zip"
        Dim tempzip As String = Application.StartupPath & "\Temp\WebtelComboPack.zip"
        ProgressBar1.Visible = True
        Download(serverzip, tempzip)
    End Sub

    Sub downloadLiveUpdate()
        Dim serverzip As String = CommonPath + "/LiveUpdate/webecombo/ComboLiveUpdate1.zip"
        Dim tempzip As String = Application.StartupPath & "\Temp\ComboLiveUpdate1.zip"
        ProgressBar1.Visible = True
        Download(serverzip, tempzip)
    End Sub
    Sub downloadOthers()
        Dim serverzip As String = CommonPath + "/LiveUpdate/webecombo/Other.zip"
        Dim tempzip As String = Application.StartupPath & "\Temp\Other.zip"
        ProgressBar1.Visible = True
        Download(serverzip, tempzip)
    End Sub
    ''' <summary>
    ''' Segment count passed to the download manager. A missing file or a read error gives 1, but a
    ''' non-numeric seg value goes through Val without an exception and gives 0.
    ''' </summary>
    Private Function GetSegement() As Integer
        If File.Exists(Application.StartupPath & "\settings\segment.xml") Then
            Try
                Dim objXmlDoc As XmlDocument
                objXmlDoc = New XmlDocument
                objXmlDoc.XmlResolver = Nothing
                objXmlDoc.Load(Application.StartupPath & "\settings\segment.xml")
                GetSegement = Val(objXmlDoc.SelectSingleNode("root/seg").InnerText)
            Catch ex As Exception
                GetSegement = 1 ' default value set to 1
            End Try
        Else
            GetSegement = 1
        End If
    End Function
    Private Sub Download(ByVal sUrl As String, ByVal sFilePath As String)
        If sUrl.ToLower.Contains("http://") = False Then
            Try
                File.Copy(sUrl, sFilePath, True)
            Catch ex As Exception
                Throw
            End Try
            Exit Sub
        End If


        Dim name As String = ""
        Dim port As Integer = 0
        Dim uname As String = ""
        Dim pwd As String = ""
        Try
            WriteLog("Fetching Proxy Sttings")
            ' The configured proxy is passed to the download library's LAN proxy object; with no
            ' host or port, ResetProxy is called instead. Errors here are ignored and the download
            ' still proceeds.
            getproxySetting(Application.StartupPath, name, port, uname, pwd)

            Dim proxyLAN As WebtelDownload.Ext.Protocols.ProxyLAN = New WebtelDownload.Ext.Protocols.ProxyLAN()


            If name.Length > 0 And port > 0 Then
                WriteLog("proxy = " + name + vbNewLine + "port = " + port.ToString + vbNewLine + "Uid = " + uname)
                proxyLAN.setProxy(name, port, uname, pwd)

            Else
                proxyLAN.ResetProxy()
            End If
        Catch ex As Exception

        End Try

        ' Stops requests from sending an Expect: 100-continue header and waiting for the server's
        ' interim reply before sending a body.
        System.Net.ServicePointManager.Expect100Continue = False

        Try
            Dim loc As WebtelDownload.ResourceLocation = New WebtelDownload.ResourceLocation()

            loc.URL = sUrl


            Dim mgr As WebtelDownload.DownloadManager = WebtelDownload.DownloadManager.Instance

            ' The download is queued with the segment count from GetSegement. Progress is then
            ' read from the returned Downloader's State, RemoteFileInfo and Transfered.
            Dim d As WebtelDownload.Downloader = mgr.Add_BackGround(loc, Nothing, sFilePath, GetSegement, True)

            System.Threading.Thread.Sleep(1000) ' give chance to start


            ' Waits in one-second steps until the remote file information is available or the
            ' download has already reached Completed or Error.
            Do
                System.Threading.Thread.Sleep(1000) ' give chance to start
            Loop While Not (d.State = WebtelDownload.Core.DownloaderState.Completed Or d.State = WebtelDownload.Core.DownloaderState.Error) AndAlso d.RemoteFileInfo Is Nothing

            ' The bar counts kilobytes: a 5,242,880-byte file gives MaxValue 5120. Without file
            ' information, MaxValue keeps its previous value.
            If d.RemoteFileInfo IsNot Nothing Then ProgressBar1.MaxValue = CInt(d.RemoteFileInfo.FileSize) \ 1024
            ' This loop keeps the form responsive through DoEvents until the state is Completed or
            ' Error. If setting Value throws, MaxValue is set to the transferred kilobytes so the
            ' next pass can assign it.
            While True
                Try

                    ProgressBar1.Value = CInt(d.Transfered) \ 1024

                    Application.DoEvents()
                    Me.Text = "LiveUpdate ( " & ProgressBar1.Value & " Of " & ProgressBar1.MaxValue & " KB Downloaded)"
                    If d.State = WebtelDownload.Core.DownloaderState.Completed Or d.State = WebtelDownload.Core.DownloaderState.Error Then
                        Exit While
                    End If

                Catch ex As Exception
                    'forced End
                    ProgressBar1.MaxValue = CInt(d.Transfered) \ 1024
                End Try
            End While
            ' An Error state becomes a WebException naming the URL. The Catch below logs it and
            ' rethrows it to LoadData.
            If d.State = WebtelDownload.Core.DownloaderState.Error Then Throw New WebException(sUrl & " Download Failed")

            ' Logs only the part after the last "/", for example "Other.zip".
            WriteLog(sUrl.Substring(sUrl.LastIndexOf("/") + 1) + " Download Complete")
        Catch er As Exception
            WriteLog(er.Message + ":Download")
            Throw
        End Try

    End Sub

    'It gets called, when the read is completed
    Private Sub AsynDownload(ByVal ar As IAsyncResult)
        Try
            Dim byteCount As Integer
            byteCount = _oStream.EndRead(ar)
            If (byteCount < 1) Then
                _oStream.Close()
                _oFile.Close()
                _oWebClient.Dispose()
                ProgressBar1.Value = 0
                recived = True
            Else
                _iTotalBytes += byteCount
                _oFile.Write(_DataBuffer, 0, byteCount)
                Invoke(New BarInvoker(AddressOf DisplayBar), _iTotalBytes)
                _oStream.BeginRead(_DataBuffer, 0, _iBUFFER_SIZE, New AsyncCallback(AddressOf AsynDownload), Nothing)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub DisplayBar(ByVal byteCount As Integer)
        If (ProgressBar1.MaxValue > (byteCount \ 1024)) Then
            ProgressBar1.Value = byteCount \ 1024
            Me.Refresh()
            Me.Text = "Live Update ( " & ProgressBar1.Value & " Of " & ProgressBar1.MaxValue & " KB Downloaded)"
        End If

    End Sub
    Private Delegate Sub BarInvoker(ByVal KbCount As Integer)


#End Region

#Region "UnPack & log Write"
    ''' <summary>
    ''' Extracts every entry into InstallDir, keeping the entry's relative folders and silently
    ''' overwriting existing files. The first failing entry is logged and rethrown, which aborts the
    ''' remaining entries.
    ''' </summary>
    Private Sub unpack(ByVal tempFile As String, ByVal InstallDir As String)
        Dim zip As ZipFile = Nothing

        Try
            zip = New ZipFile(tempFile)

            For Each e As ZipEntry In zip.Entries
                Try
                    e.Extract(InstallDir, ExtractExistingFileAction.OverwriteSilently)
                Catch ex As Exception
                    WriteLog("UnPack Extract Exception : " & ex.Message)
                    Throw
                End Try

            Next
        Catch ex As Exception When zip Is Nothing
            WriteLog("UnPack Creating Instance Ionic.Zip.ZipFile Exception : " & ex.Message)
            Throw
        Finally
            If zip IsNot Nothing Then zip.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Appends a timestamped line to LiveUpdateCombo.txt in the startup folder. All errors are
    ''' swallowed so that logging can never interrupt the update.
    ''' </summary>
    Public Sub WriteLog(ByVal MSG As String)
        Try
            Dim serverstatus As System.IO.StreamWriter
            serverstatus = New StreamWriter(Application.StartupPath & "\LiveUpdateCombo.txt", True)
            serverstatus.WriteLine(Date.Now.ToString() + " : " + MSG)
            serverstatus.Close()
            serverstatus.Dispose()
        Catch ex As Exception

        End Try

    End Sub
#End Region

End Class
