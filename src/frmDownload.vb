Imports System.Data.SqlClient
Imports System.IO
Imports ICSharpCode  ' FreeSoftware for uncompress files


''' <summary>
''' Form that runs the whole update cycle from its Load event. It asks the update service whether
''' the main program and the agent package need updating, and if either does it kills the running
''' main program. Each package then goes through download, unzip, copy into the startup folder and
''' temp cleanup, one package after the other. Finally the main program is started and this
''' application exits.
''' </summary>
Public Class frmDownload

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Global Variables"

    Private Const ConnStrTable As String = "Mapping"
    Private Const UpdateTable As String = "Update"
    ''' <summary>
    ''' Root folder for both the copied update files and the launched main program.
    ''' </summary>
    Private ApplicationPath As String = Application.StartupPath
    Private strConn, strDat, strUid, strPwd As String
    Private ds As New DataSet
    Private dr As DataRow

    ' Variables for updating new version
    Private CurrentVersion As String = "0"
    ''' <summary>
    ''' Receives the second part of the same reply and gates DOWNLOAD_UPDATE_AGENT_v2 the same way.
    ''' </summary>
    Private CurrentAgentVersion As String = "0"
    ''' <summary>
    ''' Also used without its extension as the process name that KILL_PARENT looks up, and as the
    ''' file StartMainProg launches.
    ''' </summary>
    Private AppFileName As String = "QLHANGHOA.exe"
    Private AgentCode As String = "XANGDAUHH"
    Private IATACode As String = ""
    ''' <summary>
    ''' Path of the downloaded archive: the TEMP folder plus the current tick count, e.g. a tick
    ''' count of 123456 gives "%TEMP%\123456".
    ''' </summary>
    Private TempFile As String
    ''' <summary>
    ''' Changes meaning during a download: first the TEMP folder itself, then, once the download
    ''' succeeds, the extraction folder beside TempFile.
    ''' </summary>
    Private TempDir As String
    Private UpdateFileName As String
    ''' <summary>
    ''' Set only after a download finishes without error; PROCESS_UPDATE and DELETE_TEMPFILES act on
    ''' TempDir only when it is True.
    ''' </summary>
    Private isDownloadOK As Boolean = False

#End Region

#Region "Download Update 17/08/06"

    ''' <summary>
    ''' The Finally block ends the application whether or not the launch succeeded, so any code
    ''' after a call to this method does not get to run.
    ''' </summary>
    Private Sub StartMainProg()
        ' Procedure: StartMainProg
        ' Purpose  : Starts the main prog.

        Try
            Process.Start(ApplicationPath & "\" & AppFileName)
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        Finally
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Closes every running copy of the main program so its files are not in use while the new
    ''' versions are copied over them.
    ''' </summary>
    Private Sub KILL_PARENT()
        ' Close the running main program
        Label1.Text = "Đang đóng các chương trình " & AppFileName & " hiện tại..."
        Me.Refresh()

        Dim myProcesses() As Process
        Dim myProcess As Process
        Dim i As Integer

        myProcesses = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(AppFileName))
        If myProcesses.Length = 0 Then Exit Sub
        ' The loop runs from 1 to Length and indexes with i - 1, so it visits each element of the
        ' zero-based array once.
        For i = 1 To myProcesses.Length
            myProcess = myProcesses(i - 1)
            If Not myProcess.HasExited Then myProcess.Kill()

        Next

        ProgressBar1.Value = 100
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Does nothing beyond updating the progress display unless CurrentVersion is "NeedUpdate" and
    ''' the service returns a non-empty token.
    ''' </summary>
    Private Sub DOWNLOAD_UPDATE_v2()
        Label1.Text = "Đang download các file chương trình mới..."
        ProgressBar1.Value = 150
        Me.Refresh()

        Dim sClient As String = System.Net.Dns.GetHostName
        Dim disk = New HardDisk

        TempDir = System.Environment.GetEnvironmentVariable("TEMP")
        TempFile = TempDir & "\" & Environment.TickCount

        Dim objASU As New ObveZoService.AutoUpdate_Service

        ' General Update
        If CurrentVersion = "NeedUpdate" Then
            Dim retToken As Object

            retToken = objASU.GetUpdateToken(AgentCode, IATACode, "XANGDAUHH", "GeneralUpdate")
            If retToken <> "" Then
                Dim bError As Boolean = False
                Try
                    '' Download file from server
                    _Downloader = New WebFileDownloader()
                    ' While this call runs, the handlers at the end of the class rescale the
                    ' progress bar to the file size and advance it.
                    _Downloader.DownloadFileWithProgress("http://updates.example/XANGDAUHH/" & retToken & "/" & sClient & "?clientID=" & disk.GetSerial(AgentCode, sClient), TempFile)
                Catch ex As Exception
                    bError = True
                    MessageBox.Show("Error: " & ex.Message)
                End Try
                ' Resets the scale after the download handlers changed it, so the later fixed
                ' steps from 250 to 700 fit the bar.
                ProgressBar1.Maximum = 700

                If Not bError Then
                    isDownloadOK = True

                    ' Unzip the downloaded file
                    Label1.Text = "Đang giải nén các file chương trình mới..."
                    ProgressBar1.Value = 250
                    Me.Refresh()

                    Dim bufferSize As Integer = 2048
                    Dim buffer(bufferSize) As Byte
                    Dim bytesRead As Integer
                    Dim inStream As Stream
                    Dim outStream As FileStream

                    ' Builds a fresh extraction folder next to the archive, e.g. "C:\Temp\123456"
                    ' becomes "C:\Temp\dir123456".
                    TempDir = Path.GetDirectoryName(TempFile) & "\dir" & Path.GetFileNameWithoutExtension(TempFile)
                    Directory.CreateDirectory(TempDir)

                    Dim zip As New SharpZipLib.Zip.ZipFile(TempFile)
                    For Each entry As SharpZipLib.Zip.ZipEntry In zip
                        If Not entry.IsDirectory Then
                            ' Rejects any entry whose resolved path falls outside TempDir, such as
                            ' "..\a.dll". The IOException is not caught here, so it reaches the
                            ' Catch in UpdateClientv2.
                            If Not Path.GetFullPath(TempDir & "\" & entry.Name).StartsWith(Path.GetFullPath(TempDir & "\")) Then Throw New IOException("Invalid entry name: " & entry.Name)
                            ' Zip entry names use forward slashes, so the parent folders must
                            ' exist before writing; e.g. "lib/sub/a.dll" creates TempDir\lib\sub.
                            If entry.Name.IndexOf("/") >= 0 Then
                                Directory.CreateDirectory(TempDir & "\" & entry.Name.Substring(0, entry.Name.LastIndexOf("/")).Replace("/", "\"))
                            End If
                            inStream = zip.GetInputStream(entry)
                            outStream = File.OpenWrite(TempDir & "\" & entry.Name)
                            ' Copies in chunks of at most bufferSize bytes until Read reports that
                            ' nothing is left.
                            Do
                                bytesRead = inStream.Read(buffer, 0, bufferSize)
                                If bytesRead <= 0 Then Exit Do
                                outStream.Write(buffer, 0, bytesRead)
                            Loop
                            outStream.Close()
                            inStream.Close()
                        End If
                    Next
                    zip.Close()
                    zip = Nothing
                End If
            End If
        End If

        ProgressBar1.Value = 350
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Same steps as DOWNLOAD_UPDATE_v2, but gated by CurrentAgentVersion and requesting the
    ''' "AgentUpdate" token. It reuses TempFile, TempDir and isDownloadOK, so it must run only after
    ''' the previous package has been copied and cleaned up.
    ''' </summary>
    Private Sub DOWNLOAD_UPDATE_AGENT_v2()
        Label1.Text = "Đang download các file chương trình mới..."
        ProgressBar1.Value = 150
        Me.Refresh()

        Dim sClient As String = System.Net.Dns.GetHostName
        Dim disk = New HardDisk

        TempDir = System.Environment.GetEnvironmentVariable("TEMP")
        TempFile = TempDir & "\" & Environment.TickCount

        Dim objASU As New ObveZoService.AutoUpdate_Service

        ' Agent Update
        If CurrentAgentVersion = "NeedUpdate" Then
            Dim retToken As Object

            retToken = objASU.GetUpdateToken(AgentCode, IATACode, "XANGDAUHH", "AgentUpdate")
            If retToken <> "" Then
                Dim bError As Boolean = False
                Try
                    '' Download file from server
                    _Downloader = New WebFileDownloader()
                    _Downloader.DownloadFileWithProgress("http://updates.example/XANGDAUHH/" & retToken + "/" + sClient + "?clientID=" + disk.GetSerial(AgentCode, sClient), TempFile)
                Catch ex As Exception
                    bError = True
                    MessageBox.Show("Error: " & ex.Message)
                End Try
                ProgressBar1.Maximum = 700

                If Not bError Then
                    isDownloadOK = True

                    ' Unzip the downloaded file
                    Label1.Text = "Đang giải nén các file chương trình mới..."
                    ProgressBar1.Value = 250
                    Me.Refresh()

                    Dim bufferSize As Integer = 2048
                    Dim buffer(bufferSize) As Byte
                    Dim bytesRead As Integer
                    Dim inStream As Stream
                    Dim outStream As FileStream

                    TempDir = Path.GetDirectoryName(TempFile) & "\dir" & Path.GetFileNameWithoutExtension(TempFile)
                    Directory.CreateDirectory(TempDir)

                    Dim zip As New SharpZipLib.Zip.ZipFile(TempFile)
                    For Each entry As SharpZipLib.Zip.ZipEntry In zip
                        If Not entry.IsDirectory Then
                            If Not Path.GetFullPath(TempDir & "\" & entry.Name).StartsWith(Path.GetFullPath(TempDir & "\")) Then Throw New IOException("Invalid entry name: " & entry.Name)
                            If entry.Name.IndexOf("/") >= 0 Then
                                Directory.CreateDirectory(TempDir & "\" & entry.Name.Substring(0, entry.Name.LastIndexOf("/")).Replace("/", "\"))
                            End If
                            inStream = zip.GetInputStream(entry)
                            outStream = File.OpenWrite(TempDir & "\" & entry.Name)
                            Do
                                bytesRead = inStream.Read(buffer, 0, bufferSize)
                                If bytesRead <= 0 Then Exit Do
                                outStream.Write(buffer, 0, bytesRead)
                            Loop
                            outStream.Close()
                            inStream.Close()
                        End If
                    Next
                    zip.Close()
                    zip = Nothing
                End If
            End If
        End If

        ProgressBar1.Value = 350
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets any failing statement be skipped, so the progress steps still run.
    ''' Passing "\" as updateDir makes the targets resolve to ApplicationPath &amp; "\" &amp; name.
    ''' </summary>
    Private Sub PROCESS_UPDATE()
        On Error Resume Next

        ' Copy files to current directory
        Label1.Text = "Đang copy các file chương trình mới về máy..."
        ProgressBar1.Value = 400
        Me.Refresh()

        ' Uses TempDir only after a successful download, because until then it still points at the
        ' TEMP folder rather than the extracted files.
        If isDownloadOK Then SAVE_FILES(TempDir, "\")


        ProgressBar1.Value = 550
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Mirrors the tree under curDir into the application folder, copying files first and then
    ''' recursing into each subfolder. E.g. curDir = TempDir\lib with updateDir "\lib\" copies files
    ''' to ApplicationPath\lib\. Files that already exist are overwritten, and a failed copy shows a
    ''' message and moves on to the next file.
    ''' </summary>
    Private Sub SAVE_FILES(ByVal curDir As String, ByVal updateDir As String)
        Dim DirList() As String
        Dim FileList() As String
        Dim Element As Integer
        Dim Element2 As Integer
        Dim CurFileName As String

        ' Get list of Directories within the current directory
        DirList = Directory.GetDirectories(curDir)
        ' Get list of Files within the current directory
        FileList = Directory.GetFiles(curDir)

        For Element = 0 To FileList.Length - 1

            ' Copy the file
            Try
                File.Copy(FileList(Element), ApplicationPath & updateDir & Path.GetFileName(FileList(Element)), True)
            Catch ex As Exception
                MessageBox.Show("Error: " & ex.Message)
            End Try
        Next
        For Element2 = 0 To DirList.Length - 1

            CurFileName = Path.GetFileName(DirList(Element2))

            ' Check exist
            If Not Directory.Exists(ApplicationPath & updateDir & CurFileName) Then
                Directory.CreateDirectory(ApplicationPath & updateDir & CurFileName)
            End If

            ' Extends both paths by one level so that the nested call targets the matching
            ' subfolder.
            SAVE_FILES(curDir & "\" & CurFileName, updateDir & CurFileName & "\")
        Next
    End Sub

    ''' <summary>
    ''' Removes the archive every time, even when the download failed.
    ''' </summary>
    Private Sub DELETE_TEMPFILES()
        Label1.Text = "Đang xóa các file tạm..."
        ProgressBar1.Value = 600
        Me.Refresh()

        On Error Resume Next
        ' Delete temp updating file
        File.Delete(TempFile)

        ' Delete temp file
        If isDownloadOK Then Directory.Delete(TempDir, True)

        ProgressBar1.Value = 700
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Expects the reply to have the form "&lt;main&gt;-&lt;agent&gt;", e.g. "NeedUpdate-1.2"
    ''' updates only the main program. A reply with no dash makes retS(1) throw, and the Catch then
    ''' shows the failure text. In every case the Finally still launches the main program.
    ''' </summary>
    Public Sub UpdateClientv2()
        Dim ds As New DataSet
        Dim disk = New HardDisk

        Label1.Text = "Kiểm tra phiên bản mới..." : Me.Refresh()
        Try
            Dim retVer As Object
            Dim retS As String()
            Dim sClient As String = System.Net.Dns.GetHostName
            Dim update As New ObveZoService.AutoUpdate_Service
            retVer = update.CheckUpdatev2(AgentCode, "XANGDAUHH", sClient, disk.GetSerial(AgentCode, sClient))
            retS = Split(retVer, "-")

            CurrentVersion = retS(0)
            CurrentAgentVersion = retS(1)

            If CurrentVersion = "NeedUpdate" Or CurrentAgentVersion = "NeedUpdate" Then
                Me.Hide() : Me.Show()
                ProgressBar1.Value = 0
                Label1.Text = "Có phiên bản mới. Bắt đầu quá trình cập nhật..." : ProgressBar1.Value = 10 : Me.Refresh()

                ' Runs before any download so that the copy step can overwrite the program files.
                KILL_PARENT()

                ' Update for the main program
                isDownloadOK = False
                DOWNLOAD_UPDATE_v2()

                PROCESS_UPDATE()

                DELETE_TEMPFILES()

                ' Update for the agent
                isDownloadOK = False
                DOWNLOAD_UPDATE_AGENT_v2()

                PROCESS_UPDATE()

                DELETE_TEMPFILES()
            Else
                Label1.Text = "Không có phiên bản mới. Bắt đầu chạy chương trình " & AppFileName & "..."
            End If
            Me.Refresh()
        Catch ex As Exception
            Label1.Text = "Cập nhật chương trinh mới không thành công."
            Application.DoEvents()
        Finally
            StartMainProg()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The whole update runs synchronously on the UI thread during Load, which is why the code
    ''' calls Refresh and DoEvents to keep the form repainted.
    ''' </summary>
    Private Sub frmDownload_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UpdateClientv2()
    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Try
            ' The process list includes this process, so an upper bound above 0 means at least one
            ' other copy of the updater is already running.
            If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
                MsgBox("Chương trình tự động cập nhật phiên bản mới đang chạy." & vbNewLine & _
                       "Hãy đợi đến khi chương trình chạy xong!", _
                        MsgBoxStyle.Exclamation, "Tự động cập nhật")

                Application.Exit()
                Exit Sub
            End If

            ' if the software is installed in a folder within Program Files,
            'in order to increase security, Windows will prevent it from
            'modifying the program by creating a virtual directory, where
            'it will assign readonly attributes to files, unless you
            'allow full permissions to the Users group!
            'the following code will reset the readonly attributes of
            'any files in the folder the program is installed in:
            Dim d As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            ' Only files directly in the base folder are cleared; files in subfolders keep their
            ' ReadOnly attribute.
            For Each f As IO.FileInfo In d.GetFiles()
                Dim fn As String = f.DirectoryName + "\" + f.Name
                Dim attr As String = f.Attributes.ToString()
                ' The attribute string lists flag names, e.g. "ReadOnly, Archive"; InStr returns a
                ' non-zero position when the flag is present.
                If InStr(attr, "ReadOnly") Then
                    System.IO.File.SetAttributes(fn, IO.FileAttributes.Normal)
                End If
            Next
            Application.Run(New frmDownload)
        Catch e As Exception
            Try
                ' Fallback when the form cannot run; any failure of this launch is ignored.
                Process.Start(Application.StartupPath + "\QLHANGHOA.exe")
            Catch ex As Exception
            End Try
        Finally
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its events; a new instance is
    ''' assigned before each download.
    ''' </summary>
    Private WithEvents _Downloader As WebFileDownloader

    ''' <summary>
    ''' Rescales the bar to the byte count; Convert.ToInt32 throws for sizes above Int32.MaxValue.
    ''' </summary>
    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles _Downloader.FileDownloadSizeObtained
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = Convert.ToInt32(iFileSize)
    End Sub

    ''' <summary>
    ''' DoEvents lets the label and bar repaint while the download is still running inside the
    ''' calling method.
    ''' </summary>
    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles _Downloader.AmountDownloadedChanged
        ProgressBar1.Value = Convert.ToInt32(iNewProgress)
        Label1.Text = "Đã tải được " & WebFileDownloader.FormatFileSize(iNewProgress) & " trong số " & _
            WebFileDownloader.FormatFileSize(ProgressBar1.Maximum)
        Application.DoEvents()
    End Sub

End Class
