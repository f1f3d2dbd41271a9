' Gets the audio-described programmes and prints each one's name and link.
Module Program
  Private WithEvents mBBC As New BBCAudioDescribed.BBCAudioDescribed

  Sub Main()
    mBBC.GetProgrammes()
    Do While mBBC.Status = BBCAudioDescribed.GotStatusEnum.StillGetting
      Threading.Thread.Sleep(100)
    Loop
    For Each p As BBCAudioDescribed.Programme In mBBC.Programmes
      Console.WriteLine(p.Name & "  " & p.Url)
    Next
  End Sub

  Private Sub Failed(ByVal message As String) Handles mBBC.GettingProgrammesException
    Console.WriteLine(message)
  End Sub
End Module
