Public Class ProgrammeTests
  <Fact>
  Public Sub NameDropsALeadingTheAndSortsByName()
    Dim wire As New BBCAudioDescribed.Programme With {.Name = "The Wire"}
    Dim apprentice As New BBCAudioDescribed.Programme With {.Name = "tHE Apprentice"}
    ' "Theatre" keeps its whole name because only a separate word "The" is dropped, not the same
    ' letters at the start of a longer word.
    Dim theatre As New BBCAudioDescribed.Programme With {.Name = "Theatre"}
    Assert.Equal("Wire", wire.Name)
    Assert.Equal("Apprentice", apprentice.Name)
    Assert.Equal("Theatre", theatre.Name)
    Dim list As New ArrayList From {wire, theatre, apprentice}
    list.Sort()
    Assert.Equal(New Object() {apprentice, theatre, wire}, list.ToArray)
    Assert.Equal(1, wire.CompareTo(Nothing))
    Assert.Throws(Of ArgumentException)(Function() wire.CompareTo("Wire"))
  End Sub
End Class

' One class, as the proxy is process-wide and xunit runs classes in parallel.
Public Class GettingProgrammesTests
  Private mGotAll As Integer
  Private mFailure As String

  Private Shared Function FreePort() As Integer
    Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    listener.Start()
    ' Binding port 0 makes the system choose an unused port, and the listener is stopped so the
    ' test's site can take that port.
    FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
    listener.Stop()
  End Function

  ' Gets the programmes through a proxy at the port, as http_proxy does for the example. GotAll is
  ' counted unless another handler is given.
  Private Function GetProgrammes(ByVal port As Integer, Optional ByVal gotAll As Action = Nothing) As BBCAudioDescribed.BBCAudioDescribed
    Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://localhost:" & port)
    Dim bbc As New BBCAudioDescribed.BBCAudioDescribed
    AddHandler bbc.GotAll, Sub() If gotAll Is Nothing Then mGotAll += 1 Else gotAll()
    AddHandler bbc.GettingProgrammesException, Sub(message) mFailure = message
    bbc.GetProgrammes()
    Return bbc
  End Function

  <Fact>
  Public Sub GetsEveryEpisodeOnceSorted()
    Dim titles() As String = {"The Wire", "Casualty", "the Apprentice", "Tom & Jerry", "Doctor Who", "Theatre Night", "EastEnders"}
    Dim port As Integer = FreePort()
    Dim site As Net.HttpListener = Global.Site.Start(titles, port)
    Try
      Dim bbc As BBCAudioDescribed.BBCAudioDescribed = GetProgrammes(port)
      Assert.Null(mFailure)
      Assert.Equal(BBCAudioDescribed.GotStatusEnum.AllGot, bbc.Status)
      Assert.Equal(1, mGotAll)
      Dim got As New List(Of String)
      For Each p As BBCAudioDescribed.Programme In bbc.Programmes
        got.Add(p.Name & " " & p.Url)
      Next
      ' With PAGE_SIZE 3, the seven titles fill pages 1 to 3 and page 4 holds none. The order
      ' follows the name without "The", while Url keeps the escaped original title, so "The Wire"
      ' comes last as "Wire" with the path /The%20Wire/.
      Assert.Equal({"Apprentice /iplayer/episode/the%20Apprentice/", "Casualty /iplayer/episode/Casualty/",
                    "Doctor Who /iplayer/episode/Doctor%20Who/", "EastEnders /iplayer/episode/EastEnders/",
                    "Theatre Night /iplayer/episode/Theatre%20Night/", "Tom & Jerry /iplayer/episode/Tom%20%26%20Jerry/",
                    "Wire /iplayer/episode/The%20Wire/"}, got)
    Finally
      site.Stop()
    End Try
  End Sub

  <Fact>
  Public Sub ReportsAPageThatCantBeFetched()
    Dim bbc As BBCAudioDescribed.BBCAudioDescribed = GetProgrammes(FreePort())
    Assert.StartsWith("GetNext ", mFailure)
    Assert.Equal(BBCAudioDescribed.GotStatusEnum.FailedToGet, bbc.Status)
    Assert.Equal(0, mGotAll)
  End Sub

  <Fact>
  Public Sub KeepsAnEpisodeWithNoTitle()
    Dim port As Integer = FreePort()
    Dim site As New Net.HttpListener
    site.Prefixes.Add("http://*:" & port & "/")
    site.Start()
    Threading.Tasks.Task.Run(
      Sub()
        ' The two requests are answered in turn, whatever they ask for: first an episode link with
        ' no title attribute, then an empty page, after which the fetch is expected to end with
        ' AllGot.
        For Each page As String In {"<a href=""/iplayer/episode/p1/"">p1</a>", ""}
          Dim response As Net.HttpListenerResponse = site.GetContext.Response
          Dim body() As Byte = Text.Encoding.UTF8.GetBytes(page)
          response.OutputStream.Write(body, 0, body.Length)
          response.Close()
        Next
      End Sub)
    Dim bbc As BBCAudioDescribed.BBCAudioDescribed = GetProgrammes(port)
    site.Stop()
    Assert.Null(mFailure)
    Assert.Equal(BBCAudioDescribed.GotStatusEnum.AllGot, bbc.Status)
    Dim p As BBCAudioDescribed.Programme = Assert.Single(bbc.Programmes.ToArray)
    Assert.Equal("", p.Name)
  End Sub

  <Fact>
  Public Sub ReportsAFailureInDocumentComplete()
    Dim port As Integer = FreePort()
    Dim site As Net.HttpListener = Global.Site.Start({"Casualty"}, port)
    Dim bbc As BBCAudioDescribed.BBCAudioDescribed =
      GetProgrammes(port, Sub() Throw New InvalidOperationException("GotAll handler failed"))
    site.Stop()
    Assert.Equal("DC GotAll handler failed", mFailure)
    Assert.Equal(BBCAudioDescribed.GotStatusEnum.FailedToGet, bbc.Status)
  End Sub
End Class
