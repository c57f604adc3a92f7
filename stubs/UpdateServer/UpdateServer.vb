' Stand-in for the update server: answers the launcher's request for a resource with the
' bytes of that file under a root folder. Arguments: the URL prefix to listen on and the root.
Imports System.Net

Public Module UpdateServer
    Public Sub Main(ByVal args() As String)
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim query As Specialized.NameValueCollection = context.Request.QueryString
            Dim file As String = IO.Path.Combine(args(1), If(query("src"), ""))
            If context.Request.HttpMethod = "POST" AndAlso query("action") = "jplus.web.actions.res" AndAlso IO.File.Exists(file) Then
                Dim bytes() As Byte = IO.File.ReadAllBytes(file)
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
