' Shared by the HTTP stand-ins (stubs/AzureDirectory, stubs/BlobStorage, stubs/FormRecognizer; linked into each project): their request loop.
Imports System.Net

Module HttpStandIn
    ''' <summary>Serves the requests to 127.0.0.1:port one by one with handle; one that throws gets fail's answer, and when that answer fails too (begun, or the client left) the request is dropped and the next ones are served.</summary>
    Sub Serve(port As String, handle As Action(Of HttpListenerContext), fail As Action(Of HttpListenerContext, Exception))
        Dim l As New HttpListener()
        l.Prefixes.Add("http://127.0.0.1:" & port & "/")
        l.Start()
        Do
            Dim c = l.GetContext()
            Try
                handle(c)
            Catch ex As Exception
                Try
                    fail(c, ex)
                Catch
                    c.Response.Abort()
                End Try
            End Try
        Loop
    End Sub
End Module
