' Stand-in for the download hosts https://dl1.example/ .. https://dl5.example/, which this machine cannot reach.
' A small HTTP server on 127.0.0.1: GET /<host>/<path> answers with the file <folder>/<host>/<path>, 404 where there is none.
' Usage: VersionMgtStubs.exe <port> <folder>
Imports System.IO
Imports System.Net
Imports System.Threading

Public Module HostsServer
    Sub Main(ByVal args As String())
        Start(CInt(args(0)), args(1))
        Console.WriteLine("hosts stand-in on http://127.0.0.1:" & args(0) & "/ serving " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Start(ByVal iPort As Integer, ByVal sFolder As String) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & iPort.ToString & "/")
        listener.Start()
        Dim worker As New Thread(Sub() Serve(listener, sFolder))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal listener As HttpListener, ByVal sFolder As String)
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Exit Sub
            End Try
            Dim sFile As String = Path.Combine(sFolder, Uri.UnescapeDataString(context.Request.Url.AbsolutePath.TrimStart("/"c)))
            Try
                If File.Exists(sFile) Then
                    Dim bytes As Byte() = File.ReadAllBytes(sFile)
                    context.Response.ContentLength64 = bytes.Length
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                Else
                    context.Response.StatusCode = 404
                End If
                context.Response.Close()
            Catch ex As Exception
            End Try
        End While
    End Sub
End Module
