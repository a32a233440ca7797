' Runs the built RunPatch.exe under mono, as a user does, from its own copy of the exe folder and
' against the SQL Server stand-in on a free port. The failure cases need an X display (DISPLAY).
Public Class RunPatchTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp folder, which holds the copied exe files, both .db
    ''' files and connection.dat; Dispose deletes it.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("runpatch").FullName
    Private ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        ' This finds the built exe folder by swapping tests/bin for src/bin and net10.0 for net48
        ' in the test output path, so the rest of both paths must match.
        Dim exeFolder = AppContext.BaseDirectory.Replace("tests/bin", "src/bin").Replace("net10.0", "net48")
        For Each name In Directory.GetFiles(exeFolder)
            File.Copy(name, Path.Combine(Folder, Path.GetFileName(name)))
        Next
        ' RunPatch gets the schema and two rows; Bare has no miscDict table, so a patch run
        ' against it must fail.
        MakeDatabase("RunPatch", True)
        MakeDatabase("Bare", False)
        ' Binding port 0 lets the OS pick a free port, which is read and released so the server
        ' process can bind it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = Process.Start("dotnet", {Path.Combine(AppContext.BaseDirectory, "SqlServer.dll"), Folder, Port.ToString()})
        ' This polls up to 100 times, 200 ms apart (about 20 s), until the server accepts a
        ' connection; if it never does, the constructor still returns.
        For tries = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is killed and awaited before the folder is deleted, so it no longer holds the
        ' .db files.
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub

    ' A database from src/schema.sql; with rows, one cf_FTPAddress row and one other; without the
    ' schema, only a table that the patch doesn't use.
    Private Sub MakeDatabase(name As String, withSchema As Boolean)
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Folder, name & ".db"))
            db.Open()
            Dim sql = If(withSchema, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")) &
                         "insert into miscDict values ('cf_FTPAddress', 'ftp.old.example'), ('cf_User', 'kept');",
                         "create table other (a);")
            Using cmd As New SqliteCommand(sql, db)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This joins every miscDict row as key=value with spaces between them, e.g.
    ''' "cf_FTPAddress=ftp.old.example cf_User=kept" before any patch.
    ''' </summary>
    Private Function Values() As String
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Folder, "RunPatch.db"))
            db.Open()
            Using cmd As New SqliteCommand("select group_concat([key] || '=' || keyvalue, ' ') from miscDict", db)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Function Start(settings As String) As Process
        ' {0} becomes the server's port, e.g. "Server:localhost,{0}" gives
        ' "Server:localhost,54321".
        File.WriteAllText(Path.Combine(Folder, "connection.dat"), String.Format(settings, Port))
        Return Process.Start("mono", Path.Combine(Folder, "RunPatch.exe"))
    End Function

    Private Shared Function Xdotool(ParamArray args As String()) As String
        ' Standard output is redirected so that a search returns the window id, which Trim frees
        ' of its newline.
        Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True})
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    <Fact>
    Public Sub Patch_SetsFtpAddressAndLeavesOtherRows()
        Using run = Start("Server:localhost,{0};User:sa;Password:pw;Database:RunPatch;IntegratedSecurity:False;Station:1")
            Assert.True(run.WaitForExit(60000))
            Assert.Equal(0, run.ExitCode)
        End Using
        Assert.Equal("cf_FTPAddress=data.carfax.com cf_User=kept", Values())
    End Sub

    <Theory>
    <InlineData("Server:localhost,{0};User:sa;Password:pw;Database:RunPatch")>
    <InlineData("Server:localhost,{0};User:sa;Password:pw;Database:Bare;IntegratedSecurity:False;Station:1")>
    Public Sub Failure_ShowsMessageBoxAndChangesNoRow(settings As String)
        Using run = Start(settings)
            Dim window = ""
            ' This waits up to 150 × 200 ms = 30 s for a visible window titled exactly "RunSQL
            ' patch failed!", stopping early if RunPatch exits first.
            For tries = 1 To 150
                window = Xdotool("search", "--onlyvisible", "--name", "^RunSQL patch failed!$")
                If window <> "" OrElse run.HasExited Then Exit For
                Threading.Thread.Sleep(200)
            Next
            Assert.NotEqual("", window)
            ' Return dismisses the message box; only then can RunPatch exit.
            Xdotool("windowfocus", "--sync", window, "key", "--window", window, "Return")
            Assert.True(run.WaitForExit(30000))
            Assert.Equal(0, run.ExitCode)
        End Using
        ' The rows are still as MakeDatabase wrote them.
        Assert.Equal("cf_FTPAddress=ftp.old.example cf_User=kept", Values())
    End Sub
End Class
