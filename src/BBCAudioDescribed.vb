' Builds a sorted list of programmes by driving an Internet Explorer instance through numbered
' listing pages, one page per navigation. GetProgrammes starts the chain. Each completed page is
' scanned for episode links, and if any were found the next page is requested. Otherwise the list
' is sorted, Status becomes AllGot and GotAll is raised. An exception sets FailedToGet and raises
' GettingProgrammesException, with a prefix naming where it happened.
Imports SHDocVw
Imports mshtml
Public Enum GotStatusEnum
  NotGot
  StillGetting
  AllGot
  FailedToGet
End Enum
Public Class BBCAudioDescribed

  Private WithEvents IE As InternetExplorer
  ''' <summary>
  ''' Number of the page last requested. It starts at 0, so the first request is page 1, and it is
  ''' not reset between GetProgrammes calls.
  ''' </summary>
  Private mIndex As Integer
  Const BBC_URL As String = "http://www.bbc.co.uk/iplayer/categories/audio-described/all?sort=atoz&page="

  Private mProgrammes As ArrayList
  Private mStatus As GotStatusEnum = GotStatusEnum.NotGot

  Public Event GotAll()
  Public Event GettingProgrammesException(ByVal message As String)

  Public ReadOnly Property Status() As GotStatusEnum
    Get
      Return mStatus
    End Get
  End Property

  Public ReadOnly Property Programmes() As ArrayList
    Get
      On Error Resume Next
      Return mProgrammes
    End Get
  End Property

  Private Sub DocumentComplete(ByVal pDisp As Object, ByRef URL As Object) Handles IE.DocumentComplete
    Try
      If IE.ReadyState = tagREADYSTATE.READYSTATE_COMPLETE Then
        ' Only the load of the exact page last requested (compared case-insensitively) is
        ' processed, so frames and other URLs are ignored. For example, with mIndex 3 the URL must
        ' end in "page=3".
        If CStr(URL).ToUpperInvariant = (BBC_URL & mIndex).ToUpperInvariant Then
          Dim gotsomething As Boolean = False
          Dim doc As IHTMLDocument3 = TryCast(IE.Document, IHTMLDocument3)
          If doc IsNot Nothing Then
            For Each i As IHTMLElement In doc.getElementsByTagName("A")
              Dim anchor As IHTMLAnchorElement = TryCast(i, IHTMLAnchorElement)
              If anchor Is Nothing Then Continue For
              If anchor.href Is Nothing Then Continue For

              If anchor.href.Contains("/episode/") Then
                gotsomething = True
                Dim p As New Programme
                p.Url = i.getAttribute("href")
                p.Name = i.getAttribute("title")
                mProgrammes.Add(p)
              End If
            Next i
          End If
          ' A page with no episode links marks the end. If pages 1 to n have links, the list is
          ' finished only after page n+1 comes back empty.
          If gotsomething Then
            GetNext()
          Else
            ' Sorts by stored Name through Programme.CompareTo.
            mProgrammes.Sort()
            mStatus = GotStatusEnum.AllGot
            RaiseEvent GotAll()
          End If
        End If
      End If
    Catch x As Exception
      mStatus = GotStatusEnum.FailedToGet
      RaiseEvent GettingProgrammesException("DC " & x.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Results arrive later through the events, not on return.
  ''' </summary>
  Public Sub GetProgrammes()
    mStatus = GotStatusEnum.StillGetting
    IE = New InternetExplorer
    GetNext()
  End Sub

  Private Sub GetNext()
    Try
      mIndex += 1
      IE.Navigate2(BBC_URL & mIndex)
    Catch x As Exception
      mStatus = GotStatusEnum.FailedToGet
      RaiseEvent GettingProgrammesException("GetNext " & x.Message)
    End Try
  End Sub

  Public Sub New()
    mProgrammes = New ArrayList
  End Sub

End Class
Public Class Programme
  Implements IComparable

  Private mName As String = ""
  Public Url As String
  Public Overrides Function ToString() As String
    On Error Resume Next
    Return Name
  End Function
  Property Name() As String
    Get
      Return mName
    End Get
    Set(ByVal value As String)
      ' A leading "The " (any case) is dropped from the stored name, so sorting ignores it. For
      ' example, "The Wire" is stored and sorted as "Wire". No name (a link with no title) is stored as "".
      If value Is Nothing Then value = ""
      If value.ToUpperInvariant.StartsWith("THE ") Then
        value = value.Substring(4)
      End If
      mName = value
    End Set
  End Property

  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    ' Returning 1 places Nothing before any Programme.
    If obj Is Nothing Then Return 1
    Dim that As Programme = TryCast(obj, Programme)
    If that IsNot Nothing Then
      ' Uses the culture-sensitive string comparison.
      Return Name.CompareTo(that.Name)
    Else
      Throw New ArgumentException("Object is not a Programme in CompareTo - failure when sorting, perhaps?")
    End If
  End Function

End Class
