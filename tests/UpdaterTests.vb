' Starts the built updater as the main application does: mono on a copy of the build output in a
' temporary app folder, which is also its working folder. Needs an X display (xvfb-run).
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary root, because xUnit builds a new instance for every test.
    ''' The app folder sits one level below it, so root can hold files outside the app folder: the
    ''' backup in the restore test, and the place an entry named "../outside.txt" would reach.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateTempSubdirectory("updater-").FullName
    Private ReadOnly app As String = Path.Combine(root, "app")

    Public Sub New()
        ' tests/bin/<configuration>/net10.0/ -> src/bin/<configuration>/net48/
        Dim configuration = Path.GetFileName(Path.GetDirectoryName(Path.TrimEndingDirectorySeparator(AppContext.BaseDirectory)))
        ' Four steps up from net10.0 pass Debug, bin and tests and reach the folder that holds
        ' both tests and src.
        Dim build = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", configuration, "net48")
        Directory.CreateDirectory(app)
        ' Only top-level files are copied; subfolders of the build output are not.
        For Each f In Directory.GetFiles(build)
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        ' These files give the updater something to back up. a.txt is the file the update
        ' replaces, empty.txt is a zero-length file, Thumbs.db must stay out of the backup, and
        ' sub/b.txt is a nested path.
        File.WriteAllText(Path.Combine(app, "a.txt"), "old")
        File.WriteAllText(Path.Combine(app, "empty.txt"), "")
        File.WriteAllText(Path.Combine(app, "Thumbs.db"), "thumbs")
        Directory.CreateDirectory(Path.Combine(app, "sub"))
        File.WriteAllText(Path.Combine(app, "sub", "b.txt"), "old sub")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete of root also removes anything a test placed beside the app folder.
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub UpdateBacksUpExtractsDeletesUpdateFilesAndStartsMainProgram()
        Dim mainProgram = MarkingScript()
        Dim update = Path.Combine(app, "update.upv")
        ' lib/d.txt names a folder that does not exist in app, so extraction has to create it.
        MakeZip(New StreamedFile(update), "a.txt", "new", "sub/c.txt", "new c", "lib/d.txt", "new d")

        ' The arguments are the version, the update file and the main program to start afterwards.
        RunToExit(StartUpdater("1.0", update, mainProgram))

        Assert.Equal("new", Read("a.txt"))
        Assert.Equal("new c", Read("sub/c.txt"))
        Assert.Equal("new d", Read("lib/d.txt"))
        Assert.False(File.Exists(update))
        ' The backup is named after the version argument and holds the app folder as it was before
        ' extraction.
        Using backup = ZipFile.OpenRead(Path.Combine(app, "Bakup", "1.0.asmbak"))
            Dim names = backup.Entries.Select(Function(entry) entry.FullName).ToList()
            Assert.Contains("sub/b.txt", names)
            Assert.Contains("empty.txt", names)
            Assert.DoesNotContain("Thumbs.db", names)
            Assert.DoesNotContain("update.upv", names)
            Using reader As New StreamReader(backup.GetEntry("a.txt").Open())
                Assert.Equal("old", reader.ReadToEnd())
            End Using
        End Using
        ' The main program can start after the updater exits, so the mark file is polled for up to
        ' ten seconds.
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(mainProgram & ".mark"), 10000), "main program not started")
    End Sub

    <Fact>
    Public Sub BrokenUpdateKeepsOldFilesAndUpdateFileAndDoesNotStartMainProgram()
        Dim mainProgram = MarkingScript()
        Dim update = Path.Combine(app, "update.upv")
        File.WriteAllText(update, "not a zip")

        Using updater = StartUpdater("1.0", update, mainProgram)
            Try
                ' Once the backup exists, the updater has reached the step where it reads the
                ' broken update.
                Assert.True(SpinWait.SpinUntil(Function() File.Exists(Path.Combine(app, "Bakup", "1.0.asmbak")), 30000))
                ' The window is held after a failure.
                Assert.False(updater.WaitForExit(3000))
            Finally
                ' Killing the updater inside Finally stops the held window from outliving the test
                ' and from keeping files open when Dispose deletes root.
                updater.Kill()
            End Try
        End Using

        Assert.Equal("old", Read("a.txt"))
        Assert.True(File.Exists(update))
        Assert.False(File.Exists(mainProgram & ".mark"))
    End Sub

    <Fact>
    Public Sub UpdateWithEntriesThatCannotBeWrittenKeepsUpdateFileAndDoesNotStartMainProgram()
        Dim mainProgram = MarkingScript()
        ' A program file in use, and an entry outside the folder.
        Dim helper = Path.Combine(app, "helper")
        ' A copy of sleep running from app stands in for a program file that is in use.
        File.Copy("/bin/sleep", helper)
        Dim update = Path.Combine(app, "update.upv")
        ' File.Create gives a seekable stream, unlike the StreamedFile in the first test.
        MakeZip(File.Create(update), "helper", "new", "../outside.txt", "outside")

        Using running = Process.Start(helper, "60")
            Try
                RunToExit(StartUpdater("1.0", update, mainProgram))
            Finally
                running.Kill()
            End Try
        End Using

        ' If the entry were written as named, it would land directly in root.
        Assert.False(File.Exists(Path.Combine(root, "outside.txt")))
        Assert.True(File.Exists(update))
        Assert.False(File.Exists(mainProgram & ".mark"))
    End Sub

    <Fact>
    Public Sub RestoreEndsMainProgramAndExtractsBackup()
        ' KillProcess matches a process's main module, so the main program is a native one.
        Dim mainProgram = Path.Combine(app, "main")
        File.Copy("/bin/sleep", mainProgram)
        ' The backup lies outside app, so restoring it cannot depend on files inside the folder.
        Dim backup = Path.Combine(root, "1.0.asmbak")
        MakeZip(File.Create(backup), "a.txt", "old", "sub/b.txt", "old sub")
        ' Changing a.txt and removing sub means only the restore can bring back the old contents.
        File.WriteAllText(Path.Combine(app, "a.txt"), "changed")
        Directory.Delete(Path.Combine(app, "sub"), True)

        ' With two arguments, the main program path and a backup, the updater restores instead of
        ' updating.
        Using running = Process.Start(mainProgram, "60"), updater = StartUpdater(mainProgram, backup)
            Assert.True(running.WaitForExit(30000), "running copy not ended")
            ' Answers the message box that reports the restore.
            For i = 1 To 30
                If updater.WaitForExit(1000) Then Exit For
                ' Return is sent to the focused window once a second, for at most 30 seconds.
                Process.Start("xdotool", "key Return").WaitForExit()
            Next
            Assert.True(updater.HasExited, "updater still open")
        End Using

        Assert.Equal("old", Read("a.txt"))
        Assert.Equal("old sub", Read("sub/b.txt"))
    End Sub

    <Fact>
    Public Sub NoArgumentsExitsAtOnceLeavingFolderUntouched()
        ' The listing covers root, including every copied build file, and compares paths only, not
        ' contents.
        Dim before = Directory.GetFileSystemEntries(root, "*", SearchOption.AllDirectories)

        RunToExit(StartUpdater())

        Assert.Equal(before, Directory.GetFileSystemEntries(root, "*", SearchOption.AllDirectories))
    End Sub

    Private Function StartUpdater(ParamArray args() As String) As Process
        ' mono runs the net48 build, and the working folder matches the app folder, as the class
        ' comment describes.
        Dim info As New ProcessStartInfo("mono") With {.WorkingDirectory = app}
        info.ArgumentList.Add(Path.Combine(app, "MELREMEXLiveUpdateUpdater.exe"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Return Process.Start(info)
    End Function

    Private Shared Sub RunToExit(updater As Process)
        Using updater
            Assert.True(updater.WaitForExit(60000), "updater did not exit")
        End Using
    End Sub

    ' A main program that leaves <its path>.mark when started.
    Private Function MarkingScript() As String
        Dim script = Path.Combine(app, "main.sh")
        ' Example: app/main.sh writes app/main.sh.mark. The path is quoted so spaces in the
        ' temporary folder do not split it.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & script & ".mark'" & vbLf)
        ' Without the execute bit, the script could not be started as a program.
        File.SetUnixFileMode(script, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)
        Return script
    End Function

    ' Name and content pairs.
    Private Shared Sub MakeZip(zip As Stream, ParamArray entries() As String)
        Using archive As New ZipArchive(zip, ZipArchiveMode.Create)
            ' Arguments pair up as name then content, so an odd count would index past the end.
            For i = 0 To entries.Length - 1 Step 2
                ' Disposing the writer closes each entry before the next one is created, and
                ' disposing the archive closes the underlying stream.
                Using writer As New StreamWriter(archive.CreateEntry(entries(i)).Open())
                    writer.Write(entries(i + 1))
                End Using
            Next
        End Using
    End Sub

    ' A file written as a download streams it, with no seeking back: each zip entry's size comes
    ' after its data.
    Private Class StreamedFile
        Inherits FileStream

        Public Sub New(filePath As String)
            MyBase.New(filePath, FileMode.Create)
        End Sub

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                ' The base FileStream can still seek; only this property reports that it cannot.
                Return False
            End Get
        End Property
    End Class

    Private Function Read(relativePath As String) As String
        ' Paths are relative to app, and forward slashes work as separators on Linux.
        Return File.ReadAllText(Path.Combine(app, relativePath))
    End Function

End Class
