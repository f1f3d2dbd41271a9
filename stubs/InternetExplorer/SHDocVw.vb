' Stand-in for Internet Explorer's automation object (SHDocVw), which is Windows only: Navigate2
' fetches the page over HTTP, makes its document and raises DocumentComplete.
Namespace SHDocVw
  Public Enum tagREADYSTATE
    READYSTATE_COMPLETE = 4
  End Enum

  Public Class InternetExplorer
    Public Event DocumentComplete(ByVal pDisp As Object, ByRef URL As Object)
    Private mReadyState As tagREADYSTATE
    Private mDocument As Object

    Public ReadOnly Property ReadyState() As tagREADYSTATE
      Get
        Return mReadyState
      End Get
    End Property

    Public ReadOnly Property Document() As Object
      Get
        Return mDocument
      End Get
    End Property

    ' Throws when the page can't be fetched. WebClient takes the machine's proxy setting.
    Public Sub Navigate2(ByRef URL As Object)
      Using client As New Net.WebClient
        client.Encoding = Text.Encoding.UTF8
        mDocument = New mshtml.HTMLDocument(client.DownloadString(CStr(URL)), CStr(URL))
      End Using
      mReadyState = tagREADYSTATE.READYSTATE_COMPLETE
      RaiseEvent DocumentComplete(Me, URL)
    End Sub
  End Class
End Namespace
