' Stand-in for the site's audio-described A to Z pages, which can't be reached from here. It answers
' any host, so with http_proxy pointed at it a request for BBC_URL & N reaches it: page N holds the
' next few titles as episode links, and a page past the last title holds none.
' Usage: Site TITLES-FILE PORT (titles one a line).
Public Module Site
  Const PAGE_SIZE As Integer = 3

  Sub Main(ByVal args() As String)
    Start(IO.File.ReadAllLines(args(0)), CInt(args(1)))
    Threading.Thread.Sleep(Threading.Timeout.Infinite)
  End Sub

  Public Function Start(ByVal titles() As String, ByVal port As Integer) As Net.HttpListener
    Dim sorted As New List(Of String)
    For Each title As String In titles
      If title.Trim <> "" Then sorted.Add(title.Trim)
    Next
    sorted.Sort()
    Dim listener As New Net.HttpListener
    listener.Prefixes.Add("http://*:" & port & "/")
    listener.Start()
    Dim serve As New Threading.Thread(
      Sub()
        Try
          Do
            Answer(listener.GetContext, sorted)
          Loop
        Catch x As Exception When Not listener.IsListening
          ' Stopping the listener ends the loop.
        End Try
      End Sub)
    serve.IsBackground = True
    serve.Start()
    Return listener
  End Function

  Private Sub Answer(ByVal context As Net.HttpListenerContext, ByVal titles As List(Of String))
    Dim response As Net.HttpListenerResponse = context.Response
    Dim page As Integer
    If context.Request.Url.AbsolutePath <> "/iplayer/categories/audio-described/all" OrElse
       Not Integer.TryParse(context.Request.QueryString("page"), page) OrElse page < 1 Then
      response.StatusCode = 404
      response.Close()
      Return
    End If
    Dim html As New Text.StringBuilder("<html><body><a href=""/iplayer"">iPlayer</a>")
    For i As Integer = (page - 1) * PAGE_SIZE To Math.Min(page * PAGE_SIZE, titles.Count) - 1
      html.AppendFormat("<a href=""/iplayer/episode/{0}/"" title=""{1}"">{1}</a>",
                        Uri.EscapeDataString(titles(i)), Net.WebUtility.HtmlEncode(titles(i)))
    Next
    Dim body() As Byte = Text.Encoding.UTF8.GetBytes(html.Append("</body></html>").ToString)
    response.ContentType = "text/html; charset=utf-8"
    response.OutputStream.Write(body, 0, body.Length)
    response.Close()
  End Sub
End Module
