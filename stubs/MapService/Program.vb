' Stand-in for the map service's place suggestion: GET /place/v2/suggestion?query=..&ak=.. answers
' with one result for each gazetteer entry whose place name the query contains, the longest name
' first. Started as: MapService.exe http://127.0.0.1:8078/
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

Module Program
    Sub Main(ByVal args As String())
        ' Each line: place name,province,city,district
        Dim places = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "gazetteer.txt")).
            Where(Function(line) line <> "").Select(Function(line) line.Split(","c)).ToList()
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Dim serializer As New JavaScriptSerializer()
        While True
            Dim context = listener.GetContext()
            Dim query As New Dictionary(Of String, String)
            For Each pair In context.Request.Url.Query.TrimStart("?"c).Split("&"c).Select(Function(p) p.Split("="c))
                query(WebUtility.UrlDecode(pair(0))) = If(pair.Length > 1, WebUtility.UrlDecode(pair(1)), "")
            Next
            Dim reply As New Dictionary(Of String, Object)
            If context.Request.Url.AbsolutePath <> "/place/v2/suggestion" Then
                context.Response.StatusCode = 404
            ElseIf Not query.ContainsKey("ak") OrElse query("ak") = "" Then
                reply("status") = 1
                reply("message") = "ak missing"
            Else
                Dim text = If(query.ContainsKey("query"), query("query"), "")
                reply("status") = 0
                reply("message") = "ok"
                reply("result") = places.Where(Function(p) text.Contains(p(0))).OrderByDescending(Function(p) p(0).Length).
                    Select(Function(p) New Dictionary(Of String, String) From {{"name", p(0)}, {"province", p(1)}, {"city", p(2)}, {"district", p(3)}}).ToList()
            End If
            Dim body = Encoding.UTF8.GetBytes(serializer.Serialize(reply))
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        End While
    End Sub
End Module
