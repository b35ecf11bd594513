' Runs as a helper process that either installs an update package or restores a backup for another
' executable, chosen by how many command-line arguments it gets. Update mode ends running copies
' of that executable, zips the working directory into a backup named after the old version,
' unpacks the package over the working directory, deletes the package files and relaunches the
' executable. Restore mode ends running copies and unpacks the given backup over the working
' directory. Each step logs a timestamped line to the form's text box, and a run that does not end
' early waits ten seconds and exits. Text comparison makes every string = here case-insensitive,
' including process paths and file extensions.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip

Public Class frmDecompressor

#Region "properties"

    ''' <summary>
    ''' Used only to name the backup file, so "1.2" gives Bakup\1.2.asmbak under the startup folder.
    ''' </summary>
    Private oldVersion As String

    ''' <summary>
    ''' Its extension also marks which files BackupCurrentVersion leaves out and which files are
    ''' deleted after a successful install.
    ''' </summary>
    Private UpdateFileNameFullPath As String
    Private ExecMainFilePath As String
    ''' <summary>
    ''' Backups carry this extension so that later backups skip the earlier ones.
    ''' </summary>
    Private backupFileExtension As String = ".asmbak"

#End Region

    ''' <summary>
    ''' All work runs on the UI thread after the form is shown, and the DoEvents calls let the log
    ''' repaint between steps.
    ''' </summary>
    Private Sub frmDecompressor_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Three arguments select update mode and two select restore mode. Any other count
            ' exits at once with nothing logged.
            Select Case My.Application.CommandLineArgs.Count
                Case 3
                    'old version | update file name | file path
                    ShowMess("Starting install new update")
                    Application.DoEvents()
                    oldVersion = My.Application.CommandLineArgs(0)
                    UpdateFileNameFullPath = My.Application.CommandLineArgs(1)
                    ExecMainFilePath = My.Application.CommandLineArgs(2)

                    ShowMess("Bắt đầu tìm và tắt các phiên bản đang hoạt động")
                    KillProcess()

                    'backup
                    Dim backupFileFullPath = Path.Combine(Path.Combine(Application.StartupPath, "Bakup"), oldVersion & backupFileExtension)
                    ShowMess("Bắt đầu backup phiên bản hiện tại vào file:" & backupFileFullPath)
                    ' A False result stops before anything is overwritten, and Exit Try goes
                    ' straight to the ten-second wait.
                    If BackupCurrentVersion(backupFileFullPath) Then
                        ShowMess("Đã backup thành công phiên bản hiện tại vào file:" & backupFileFullPath)
                    Else
                        ShowMess("Không backup được version hiện tại. Update chương trình không thành công.")
                        Exit Try
                    End If

                    'Start copy new asm
                    ShowMess("Bắt đầu update phiên bản mới")
                    If ExtractAsm(UpdateFileNameFullPath) Then
                        'del all update file
                        Dim ExceptFile() As String = Directory.GetFiles(Application.StartupPath, "*" & Path.GetExtension(UpdateFileNameFullPath))
                        ' Every file in the startup folder with the package's extension is
                        ' deleted, so a package named update.upv removes all *.upv files there.
                        For Each f As String In ExceptFile
                            File.Delete(f)
                        Next
                        ' End stops the updater right after the launch, so the ten-second wait is
                        ' skipped.
                        Shell(ExecMainFilePath, vbNormalFocus)
                        End
                    Else
                        ShowMess("Bị lỗi khi update chuong trình. Xin hãy tắt hết các phiên bản đang chạy (nếu có). Sau đó mở lại chương trình 1 lần nữa")
                    End If
                ' Restore mode takes the executable path first and the backup file second, in the
                ' order of update mode's last two arguments.
                Case 2
                    'restore mode

                    'file path | filename 
                    ExecMainFilePath = My.Application.CommandLineArgs(0)
                    KillProcess()

                    Dim BackupFileFullPath As String = My.Application.CommandLineArgs(1)
                    ' The backup is unpacked into the current directory, which is the folder the
                    ' message reports only if the executable lives there.
                    If ExtractAsm(BackupFileFullPath) Then
                        MsgBox("Đã hoàn thành restore bản backup vào thư mục: " & Path.GetDirectoryName(ExecMainFilePath))
                        End
                    Else
                        ShowMess("Bị lỗi khi restore chương trình. Xin hãy tắt hết các phiên bản đang chạy (nếu có). Sau đó thử lại 1 lần nữa")
                    End If
                Case Else
                    End
            End Select
        Catch ex As Exception
            ' Any exception not caught per entry inside ExtractAsm lands here, and the run falls
            ' through to the same wait and exit.
            ShowMess(ex.Message)
            ShowMess("Xin hãy chờ trong 10 giây để chương trình update tự động tắt")
        End Try
        Application.DoEvents()
        ' This blocks the window for 10 seconds so the log stays readable, then the updater exits.
        Thread.Sleep(10000)
        End
    End Sub

    Private Sub KillProcess()
        For Each p As Process In Process.GetProcesses
            ' Reading MainModule throws for processes that cannot be inspected, and the empty
            ' Catch skips them and moves to the next process.
            Try
                ' Full paths are compared, case-insensitively under Option Compare Text, so only
                ' copies started from that exact file are ended.
                If p.MainModule.FileName = ExecMainFilePath Then
                    p.Kill()
                    ' Kill only starts the end; the files stay locked until the process has exited.
                    p.WaitForExit()
                    ShowMess("Đã tắt 1 phiên bản đang chạy.")
                    Application.DoEvents()
                    GC.Collect()
                End If
            Catch
            End Try
        Next
    End Sub

    Private Sub ShowMess(ByVal mess As String)
        ' Each call adds a newline before the entry, so the log begins with an empty line.
        txtContext.Text = txtContext.Text & Environment.NewLine & String.Format("{0:HH:mm:ss} - ", DateTime.Now) & mess
        ' The caret goes to the end before scrolling so that the newest line stays in view.
        txtContext.SelectionStart = txtContext.Text.Length - 1
        txtContext.ScrollToCaret()
        Application.DoEvents()
    End Sub

    Private Function BackupCurrentVersion(ByVal BackupFileNameFullPath As String) As Boolean
        ' Files are listed before the zip is created, so the new backup file is not in this list.
        Dim AllFiles() As String = Directory.GetFiles(Environment.CurrentDirectory, "*.*", SearchOption.AllDirectories)

        'Get folder containt version not updated (Bakup + UPV) folder
        Dim zStream As ZipOutputStream = Nothing
        If Not Directory.Exists(Path.GetDirectoryName(BackupFileNameFullPath)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(BackupFileNameFullPath))
        End If

        zStream = New ZipOutputStream(File.Create(BackupFileNameFullPath))
        Try
            zStream.SetLevel(4)

            For Each filePath As String In AllFiles
                If Not Path.GetFileName(filePath) = "Thumbs.db" Then   'skip backup thumb.db
                    'exclude backup file and upv update file
                    If Not Path.GetExtension(filePath) = Path.GetExtension(BackupFileNameFullPath) AndAlso Not Path.GetExtension(filePath) = Path.GetExtension(UpdateFileNameFullPath) Then
                        Dim sourceStream As FileStream = File.OpenRead(filePath)
                        Try
                            ' With current directory C:\App, the file C:\App\lib\a.dll becomes
                            ' \lib\a.dll here and lib\a.dll after the trim.
                            Dim fileRelative As String = filePath.Replace(Environment.CurrentDirectory, String.Empty)
                            fileRelative = fileRelative.TrimStart("\"c).TrimStart("/"c)   'must remove slash(\) or (/) symbol
                            Dim zipEntry As ZipEntry = New ZipEntry(fileRelative)
                            zipEntry.DateTime = Date.Now
                            ' The size is set before PutNextEntry so the entry header can record
                            ' it.
                            zipEntry.Size = sourceStream.Length
                            zStream.PutNextEntry(zipEntry)

                            ' Each file is read whole into a single buffer sized from the stream
                            ' length.
                            Dim buffer(CInt(sourceStream.Length) - 1) As Byte
                            sourceStream.Read(buffer, 0, buffer.Length)
                            zStream.Write(buffer, 0, buffer.Length)
                        Finally
                            sourceStream.Close()
                        End Try
                    End If
                End If
            Next

            ' Finish writes the archive's closing directory. Close in the Finally block releases
            ' the file even if an entry fails, and that exception then reaches the caller's
            ' handler.
            zStream.Finish()
        Finally
            zStream.Close()
        End Try

        Return True
    End Function

    Private Function ExtractAsm(ByVal compressedFile As String) As Boolean
        Try
            ' Entries go under the current directory, the same base BackupCurrentVersion zips
            ' from, so a backup restores into the layout it came from.
            Dim oFolder As String = Environment.CurrentDirectory
            Dim allExtracted As Boolean = True
            Using s As ZipInputStream = New ZipInputStream(File.OpenRead(compressedFile))
                Dim theEntry As ZipEntry = s.GetNextEntry()
                While Not (theEntry Is Nothing)
                    ' A failed entry is logged and skipped, and the result is then False, as it is
                    ' for errors opening or walking the archive.
                    Try
                        If Not String.IsNullOrEmpty(theEntry.Name) Then
                            ' GetEntryTargetPath throws for names that lead outside the folder.
                            ' The Catch below counts that as a failed entry.
                            Dim targetPath As String = GetEntryTargetPath(oFolder, theEntry.Name)
                            If (theEntry.IsDirectory) Then
                                If Not Directory.Exists(targetPath) Then
                                    Directory.CreateDirectory(targetPath)
                                End If
                            Else
                                Dim size As Integer
                                ' Zips often hold files in subfolders with no entry for the folder.
                                Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
                                ' The second argument sets a 16 KB FileStream buffer, and
                                ' File.Create overwrites any existing file.
                                Using streamWriter As FileStream = File.Create(targetPath, &H4000)
                                    size = CInt(theEntry.Size)
                                    ' The buffer holds Size + 1 bytes, or 16 KB where the size is
                                    ' written after the data and reads as -1. The loop reads until
                                    ' the entry stream returns 0.
                                    Dim data(If(size < 0, &H4000, size)) As Byte
                                    Do
                                        size = s.Read(data, 0, data.Length)
                                        If size > 0 Then
                                            streamWriter.Write(data, 0, size)
                                        Else
                                            Exit Do
                                        End If
                                    Loop
                                End Using
                            End If
                        End If
                    Catch
                        ShowMess("File: " & theEntry.Name & " bị lỗi không truy xuất được khi thực hiện update")
                        allExtracted = False
                    End Try

                    theEntry = s.GetNextEntry()
                End While
            End Using
            ' This is True only if no entry failed.
            Return allExtracted
        Catch ex As Exception
            ShowMess(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resolves an entry name against the base folder and rejects any result outside it. The base
    ''' gets a trailing separator so that C:\App does not accept C:\AppOld\x, and an entry such as
    ''' ..\x.dll resolves to the parent folder and throws. Case is ignored, matching Windows paths.
    ''' </summary>
    Private Shared Function GetEntryTargetPath(ByVal baseFolder As String, ByVal entryName As String) As String
        Dim fullBase As String = Path.GetFullPath(baseFolder)
        If Not fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            fullBase &= Path.DirectorySeparatorChar
        End If
        Dim target As String = Path.GetFullPath(Path.Combine(fullBase, entryName))
        If Not target.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Entry is outside the target folder: " & entryName)
        End If
        Return target
    End Function

End Class
