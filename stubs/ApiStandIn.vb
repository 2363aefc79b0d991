' Stand-in for the missing-children API's JSONDataServlet, serving the made-up children of
' children.json on 127.0.0.1. It is not the real service.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Module ApiStandIn
    ''' <summary>
    ''' Serves the stand-in on http://127.0.0.1:port/ until the process ends. The port is the first
    ''' argument, 8089 without one.
    ''' </summary>
    Public Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8089)
        Start(port)
        Console.WriteLine($"API stand-in listening on http://127.0.0.1:{port}/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts answering requests on http://127.0.0.1:port/ in the background.
    ''' </summary>
    Public Sub Start(port As Integer)
        Dim children As JArray = JArray.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "children.json")))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim serving As New Thread(Sub()
                                      While listener.IsListening
                                          Dim context As HttpListenerContext
                                          Try
                                              context = listener.GetContext()
                                          Catch ex As Exception
                                              Exit While
                                          End Try
                                          Dim body As Byte() = Encoding.UTF8.GetBytes(Answer(children, context.Request.QueryString).ToString())
                                          context.Response.ContentType = "application/json; charset=utf-8"
                                          context.Response.OutputStream.Write(body, 0, body.Length)
                                          context.Response.Close()
                                      End While
                                  End Sub) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Function Answer(children As JArray, query As Specialized.NameValueCollection) As JObject
        Select Case query("action")
            Case "publicSearch"
                Dim persons As New JArray(children.Where(Function(c) CStr(c("missingState")) = query("missState")))
                Return New JObject From {{"status", "success"}, {"totalRecords", persons.Count}, {"totalPages", 1}, {"thisPage", 1}, {"persons", persons}}
            Case "childDetail"
                Dim child As JToken = children.FirstOrDefault(Function(c) CStr(c("orgPrefix")) = query("orgPrefix") AndAlso CStr(c("caseNumber")) = query("caseNum"))
                If child IsNot Nothing Then Return New JObject From {{"status", "success"}, {"childBean", child}}
        End Select
        Return New JObject From {{"status", "error"}, {"msg", "No such case"}}
    End Function
End Module
