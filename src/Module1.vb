Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net
Imports System.Data.Sql
Imports System.Data.SQLite
Imports System.Threading

Module Module1


    Dim ws As String = String.Empty
    Dim file1 As String = String.Empty
    Dim file2 As String = String.Empty
    Function lite() As String
        Dim reg = GetSetting("Prendario", "keys", "lite", "")
        reg = My.Computer.FileSystem.CombinePath(reg, "settings.sqlite3")
        Return "Data Source=" & reg & ";"
    End Function
    Sub Main()
        Console.WriteLine("CARGANDO USUARIOS")
        Console.Title = "USUARIOS"

        file1 = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        file1 = My.Computer.FileSystem.CombinePath(file1, "usr")

        If Not Directory.Exists(file1) Then
            Directory.CreateDirectory(file1)
        End If


        file2 = My.Computer.FileSystem.CombinePath(file1, "users_tmp.xml")
        file1 = My.Computer.FileSystem.CombinePath(file1, "users.xml")

        Dim cn As New SQLiteConnection(lite)
        Dim cmd As New SQLiteCommand("select * from acceso", cn)
        cn.Open()
        Dim dr = cmd.ExecuteReader
        ' Only the first row of acceso supplies the service address; with no row there is none.
        If dr.Read() Then
            ws = CStr(dr.GetValue(dr.GetOrdinal("url_ws")))
        End If
        dr.Close()
        cn.Close()


        If isOnline() Then

            get_users()

        Else
            MsgBox("No hay Conexion")
        End If



        Dim prend As String = GetSetting("Prendario", "keys", "prend", "")
        ' The main application starts whether or not the download succeeded.
        Process.Start(prend)
    End Sub


    ''' <summary>
    ''' Any exception while requesting the address, a missing or malformed one included, counts as offline.
    ''' </summary>
    Function isOnline() As Boolean
        Dim webRequest As WebRequest
        Try
            Dim uri As New Uri(ws)
            webRequest = WebRequest.Create(uri)
            Dim webResponse As WebResponse = webRequest.GetResponse()
            webResponse.Close()
            webRequest = Nothing
            Return True
        Catch ex As Exception
            webRequest = Nothing
            Return False
        End Try

    End Function


    Private Sub get_users()


        ' Moving the current file aside empties its path so the download below runs, and leaves a
        ' backup to restore if it fails. A backup left by an interrupted run stays the backup, and
        ' the file beside it, which may be partial, is dropped.
        If File.Exists(file1) Then
            If File.Exists(file2) Then
                File.Delete(file1)
            Else
                File.Move(file1, file2)
            End If
        End If

        System.Threading.Thread.Sleep(1000)

        Try
            Dim web As New WebClient()
            If Not File.Exists(file1) Then
                web.DownloadFile(ws, file1)
            End If
        Catch ex As Exception
            ' Any download failure deletes the partial file and puts the backup back, then leaves
            ' before the stored hash is changed.
            If File.Exists(file1) Then
                File.Delete(file1)
            End If
            If File.Exists(file2) Then
                File.Move(file2, file1)
            End If

            Exit Sub
        End Try
        If File.Exists(file2) Then
            File.Delete(file2)
        End If

        Dim dat() As Byte = IO.File.ReadAllBytes(file1)

        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        Dim hash As Byte() = md5.ComputeHash(dat)
        ' creamos una cadena para almacenar el hash 
        Dim sb As New StringBuilder()
        ' recorremos el array de bytes y lo formateamos en hexadecimal, 
        ' de ese modo se forma el hash md5 
        For Each b As Byte In hash
            ' Each byte becomes two lowercase hex digits, so the 16-byte MD5 gives a 32-character
            ' string.
            sb.Append(b.ToString("x2"))


        Next

        Dim cn As New SQLiteConnection(lite)
        ' With no WHERE clause, every row of acceso gets the same key.
        Dim cmd As New SQLiteCommand("update acceso set key = @key", cn)
        cmd.Parameters.AddWithValue("@key", sb.ToString)
        cn.Open()
        cmd.ExecuteNonQuery()
        cn.Close()

    End Sub

End Module
