Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Xunit

' Each test runs the built program as a user does, in its own folder and HOME, against a users
' service played here on 127.0.0.1.
Public Class JobsTests
    ''' <summary>
    ''' The list already on disk before each run; it lacks the second user that Served adds, so the
    ''' file's content shows whether a download replaced it.
    ''' </summary>
    Const Older As String = "<users><user name=""ana""/></users>"
    Const Served As String = "<users><user name=""ana""/><user name=""luis""/></users>"
    ''' <summary>
    ''' A fresh random temp folder per test instance; Start also makes it the program's HOME.
    ''' </summary>
    ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly app As String = Path.Combine(dir, "app")
    ReadOnly usr As String = Path.Combine(app, "usr")
    ReadOnly db As String = Path.Combine(dir, "settings.sqlite3")
    ''' <summary>
    ''' Touched by the prend script, so its existence proves the program launched prend.
    ''' </summary>
    ReadOnly mark As String = Path.Combine(dir, "started")

    Sub New()
        Directory.CreateDirectory(usr)
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        File.WriteAllText(Path.Combine(usr, "users.xml"), Older)
        Dim prend = Path.Combine(dir, "prend")
        ' A shell script whose only effect is creating the mark file.
        File.WriteAllText(prend, "#!/bin/sh" & vbLf & "touch '" & mark & "'" & vbLf)
        ' Waiting for chmod matters because the program cannot run the script until it is
        ' executable.
        Process.Start("chmod", "+x " & prend).WaitForExit()
        ' Under Mono, VB program settings live under HOME/.mono/registry, so with HOME set to dir
        ' the program reads these values: lite names dir, where settings.sqlite3 sits, and prend
        ' names the script.
        Dim keys = Path.Combine(dir, ".mono/registry/CurrentUser/software/vb and vba program settings/prendario/keys")
        Directory.CreateDirectory(keys)
        Dim values = <values>
                         <value name="lite" type="string"><%= dir %></value>
                         <value name="prend" type="string"><%= prend %></value>
                     </values>
        values.Save(Path.Combine(keys, "values.xml"))
    End Sub

    ' Fills acceso with two rows, the first naming the service, or leaves it empty when there is no
    ' url, and starts the program.
    Function Start(url As String) As Process
        Using cn As New SQLiteConnection("Data Source=" & db)
            cn.Open()
            ' Creates the schema from the settings.sql shipped with the program.
            Call New SQLiteCommand(File.ReadAllText(Path.Combine(app, "settings.sql")), cn).ExecuteNonQuery()
            If url IsNot Nothing Then
                ' Both rows start with key 'old'; AssertEnded expects every row to end with the
                ' same key.
                Dim cmd As New SQLiteCommand("insert into acceso (url_ws, key) values (@url, 'old'), ('second', 'old')", cn)
                cmd.Parameters.AddWithValue("@url", url)
                cmd.ExecuteNonQuery()
            End If
        End Using
        Dim info As New ProcessStartInfo("mono", "prendariousuarios.exe") With {.UseShellExecute = False, .WorkingDirectory = app}
        info.EnvironmentVariables("HOME") = dir
        Return Process.Start(info)
    End Function

    ' Answers one request for each status given, then stops.
    Function Serve(ParamArray statuses() As Integer) As String
        ' Port 0 lets the OS choose a free port, which is read back for the returned URL.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim t As New Thread(
            Sub()
                ' One accepted connection per status, in order: Serve(200, 500) answers the first
                ' request with 200 and the second with 500.
                For Each status In statuses
                    Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                        Dim reader As New StreamReader(stream)
                        ' Skips the request headers up to the blank line; a closed stream gives
                        ' Nothing, which VB's <> treats as equal to "", so the loop also ends
                        ' then.
                        While reader.ReadLine() <> "" : End While
                        ' Every reply carries the full Served body, even with status 500; Served
                        ' is ASCII, so its Length equals the byte count.
                        Dim reply = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & " X" & vbCrLf & "Connection: close" & vbCrLf &
                            "Content-Length: " & Served.Length & vbCrLf & vbCrLf & Served)
                        stream.Write(reply, 0, reply.Length)
                    End Using
                Next
                listener.Stop()
            End Sub)
        ' A background thread cannot keep the test process alive if the program never connects.
        t.IsBackground = True
        t.Start()
        Return "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/users.xml"
    End Function

    Function Keys() As String()
        Using cn As New SQLiteConnection("Data Source=" & db)
            cn.Open()
            Dim dr = New SQLiteCommand("select key from acceso", cn).ExecuteReader()
            Dim result As New List(Of String)
            While dr.Read() : result.Add(CStr(dr(0))) : End While
            dr.Close()
            Return result.ToArray()
        End Using
    End Function

    Sub AssertEnded(p As Process, users As String, key As String)
        Assert.True(p.WaitForExit(60000))
        Assert.Equal(0, p.ExitCode)
        Assert.Equal(users, File.ReadAllText(Path.Combine(usr, "users.xml")))
        Assert.False(File.Exists(Path.Combine(usr, "users_tmp.xml")))
        ' A Nothing key means the acceso table must be empty; otherwise both rows must hold that
        ' key.
        Assert.Equal(If(key Is Nothing, New String() {}, {key, key}), Keys())
        ' Polls for up to 5 seconds (50 × 100 ms) for the mark file.
        For i = 1 To 50
            If File.Exists(mark) Then Exit For
            Thread.Sleep(100)
        Next
        Assert.True(File.Exists(mark), "prend was not started")
    End Sub

    <Fact>
    Sub RefreshesTheUsersList()
        Dim p = Start(Serve(200, 200))
        ' BitConverter gives uppercase hex pairs such as "AB-CD"; removing dashes and lowercasing
        ' yields the expected MD5 key.
        Dim hash = BitConverter.ToString(MD5.Create().ComputeHash(Encoding.ASCII.GetBytes(Served)))
        AssertEnded(p, Served, hash.Replace("-", "").ToLowerInvariant())
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Sub KeepsThePreviousListWhenTheDownloadFails(interrupted As Boolean)
        ' An interrupted run leaves its backup beside a partial list.
        If interrupted Then
            ' The original list becomes the backup and a truncated file takes its place; the run
            ' must still end with Older restored and no backup left.
            File.Move(Path.Combine(usr, "users.xml"), Path.Combine(usr, "users_tmp.xml"))
            File.WriteAllText(Path.Combine(usr, "users.xml"), "<users>")
        End If
        AssertEnded(Start(Serve(200, 500)), Older, "old")
    End Sub

    ' With no settings row there is no address to reach either.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Sub WarnsWhenThereIsNoConnection(noSettings As Boolean)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Stopping at once leaves a port with nothing listening, so connecting to it fails.
        listener.Stop()
        Dim p = Start(If(noSettings, Nothing, "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/users.xml"))
        ' With --sync, xdotool waits until a window with this name appears, the message box.
        Dim xdotool = Process.Start("xdotool", "search --sync --name prendariousuarios")
        Assert.True(xdotool.WaitForExit(60000), "no message box")
        ' Gives the program half a second in which a premature prend launch would show up.
        Thread.Sleep(500)
        Assert.False(File.Exists(mark), "prend started while the box was open")
        For i = 1 To 30
            ' Focuses the box and presses Return, retrying up to 30 times until the program exits.
            Process.Start("xdotool", "search --name prendariousuarios windowfocus --sync %1 key Return").WaitForExit(5000)
            If p.WaitForExit(1000) Then Exit For
        Next
        AssertEnded(p, Older, If(noSettings, Nothing, "old"))
    End Sub
End Class
