''' <summary>
''' Runs the built DropboxPath.exe under Mono as a user would. One class, so no test runs while
''' another's Dropbox.exe stand-in is up.
''' </summary>
Public Class DropboxPathTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "dbp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Settings As String = Path.Combine(Root, "appdata", "Dropbox", "dropbox.db")
    Private ReadOnly OldFolder As String = Path.Combine(Root, "home", "My Documents", "My Dropbox")

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(Settings))
        Directory.CreateDirectory(OldFolder)
        File.WriteAllText(Path.Combine(OldFolder, "f.txt"), "data")
        Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & Settings & ";")
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dropbox-config.sql"))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Function Start(ByVal args As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DropboxPath.exe") & """ " & args)
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("APPDATA") = Path.Combine(Root, "appdata")
        psi.EnvironmentVariables("HOMEDRIVE") = ""
        psi.EnvironmentVariables("HOMEPATH") = Path.Combine(Root, "home")
        Return Process.Start(psi)
    End Function

    Private Sub Move(ByVal args As String, ByVal newFolder As String)
        Dim p = Start(args)
        Assert.True(p.WaitForExit(60000))
        Assert.True(File.Exists(Path.Combine(newFolder, "f.txt")))
        Assert.Equal(newFolder, GetDbPath(Settings))
    End Sub

    ''' <summary>
    ''' Starts the program, closes the box titled <paramref name="title"/> and checks that it then
    ''' exits with the old folder and the settings as they were.
    ''' </summary>
    Private Sub CloseBox(ByVal args As String, ByVal title As String)
        Dim before = File.ReadAllBytes(Settings)
        Dim p = Start(args)
        Dim search As New ProcessStartInfo("timeout", "60 xdotool search --sync --name """ & title & """")
        search.UseShellExecute = False
        search.RedirectStandardOutput = True
        Dim s = Process.Start(search)
        Dim window = s.StandardOutput.ReadLine()
        s.WaitForExit()
        Assert.False(String.IsNullOrEmpty(window), "no box titled " & title)
        Process.Start("xdotool", "key --window " & window & " Return").WaitForExit()
        Assert.True(p.WaitForExit(30000))
        Assert.True(File.Exists(Path.Combine(OldFolder, "f.txt")))
        Assert.Equal(before, File.ReadAllBytes(Settings))
    End Sub

    <Fact>
    Public Sub MovesWithDefaultThenGivenSettings()
        Dim first = Path.Combine(Root, "first")
        Move(first, first)
        Assert.False(Directory.Exists(OldFolder))

        Dim second = Path.Combine(Root, "deeper", "second")
        ' Mono splits the command line as a POSIX shell does, so the trailing backslash goes in single quotes.
        Move("'" & second & "\' " & Settings, second)
        Assert.False(Directory.Exists(first))

        ' A name outside ASCII is stored so that it reads back.
        Dim third = Path.Combine(Root, "Dröpbox")
        Move(third, third)

        ' /dev/shm is another file system, so the folder is copied and deleted.
        Dim other = Path.Combine("/dev/shm", Path.GetFileName(Root))
        Move(other, other)
        Assert.False(Directory.Exists(third))
        Directory.Delete(other, True)
    End Sub

    <Fact>
    Public Sub StoredFolderThatIsGoneReadsAsEmpty()
        Dim gone = Path.Combine(Root, "gone")
        Directory.CreateDirectory(gone)
        UpdateDbPath(Settings, gone)
        Directory.Delete(gone)
        Assert.Equal("", GetDbPath(Settings))
    End Sub

    <Fact>
    Public Sub UsageBoxWithoutFolder()
        CloseBox("", "Command Line Parameter Required")
    End Sub

    <Fact>
    Public Sub RefusesWhileDropboxRuns()
        Assert.False(IsDropboxRunning())
        Dim standIn = Path.Combine(Root, "Dropbox.exe")
        File.Copy("/bin/sleep", standIn)
        Process.Start("chmod", "+x """ & standIn & """").WaitForExit()
        Dim dropbox = Process.Start(standIn, "120")
        Try
            Assert.True(IsDropboxRunning())
            Dim target = Path.Combine(Root, "new")
            CloseBox(target, "DropboxPath Error")
            Assert.False(Directory.Exists(target))
        Finally
            dropbox.Kill()
            dropbox.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub RestoresFolderWhenSettingsAreLocked()
        ' Another process holds the write lock: one of this process's own would be released when
        ' CloseBox reads the file.
        Dim psi As New ProcessStartInfo("sqlite3", """" & Settings & """")
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        Dim holder = Process.Start(psi)
        Try
            holder.StandardInput.WriteLine("BEGIN IMMEDIATE; SELECT 'locked';")
            Assert.Equal("locked", holder.StandardOutput.ReadLine())
            Dim target = Path.Combine(Root, "new")
            CloseBox(target, "DropboxPath Error")
            Assert.False(Directory.Exists(target))
        Finally
            holder.StandardInput.Close()
            holder.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub AbortsWhenNewFolderExists()
        Dim target = Path.Combine(Root, "taken")
        Directory.CreateDirectory(target)
        CloseBox(target, "DropboxPath Error")
        Assert.Empty(Directory.GetFileSystemEntries(target))
    End Sub
End Class
