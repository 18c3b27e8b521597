' Stand-in for the update server at phttpAdd (src/frmUpdate.vb): serves the files of one folder.
' GET exam/updatelist.aspx: Chr(16), "name yyyy-MM-dd-HHmmss" lines (last write time), Chr(16);
' Chr(15), a message, Chr(15) when the folder holds no file. GET update/<name>: that file's bytes.
' Run: mono UpdateServer.exe PORT FOLDER
Imports System.IO
Imports System.Net
Imports System.Text

Public Class UpdateServer
    Private ReadOnly listener As New HttpListener
    Private ReadOnly folder As String

    Public Sub New(ByVal port As Integer, ByVal folder As String)
        Me.folder = folder
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Dim serving As New Threading.Thread(AddressOf Serve)
        serving.IsBackground = True
        serving.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Dim body As Byte() = Answer(context.Request.Url.AbsolutePath)
            If body Is Nothing Then
                context.Response.StatusCode = 404
            Else
                context.Response.OutputStream.Write(body, 0, body.Length)
            End If
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal path As String) As Byte()
        Dim files As String() = Directory.GetFiles(folder)
        Array.Sort(files)
        If path.EndsWith("/exam/updatelist.aspx") Then
            If files.Length = 0 Then Return Encoding.UTF8.GetBytes(Chr(15) & "no files to update" & Chr(15))
            Dim list As New StringBuilder
            For Each f As String In files
                list.Append(IO.Path.GetFileName(f) & " " & File.GetLastWriteTime(f).ToString("yyyy-MM-dd-HHmmss") & vbNewLine)
            Next
            Return Encoding.UTF8.GetBytes(Chr(16) & list.ToString() & Chr(16))
        End If
        If path.StartsWith("/update/") Then
            Dim name As String = Uri.UnescapeDataString(path.Substring(8))
            For Each f As String In files
                If String.Equals(IO.Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase) Then Return File.ReadAllBytes(f)
            Next
        End If
        Return Nothing
    End Function

    Public Shared Sub Main(ByVal args As String())
        Dim server As New UpdateServer(CInt(args(0)), args(1))
        Console.WriteLine("serving " & args(1) & " on port " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
