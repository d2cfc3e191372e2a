''' <summary>
''' Talks to DVD Profiler's HTTPJolie plug-in over HTTP, at the address kept in clsSettings.
''' A Module, so MainWindow calls SelectProfile and EditProfile unqualified.
''' </summary>
Public Module clsJolie
  ' A short timeout: at start nothing answers while DVD Profiler isn't running.
  Private ReadOnly m_Client As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(3)}

  ''' <summary>The plug-in's version, or 0.0 when nothing answers.</summary>
  Public Function Ping() As Version
    Try
      Return New Version(Send("version").Trim)
    Catch ex As Exception
      ' No error box: the start goes on without the plug-in.
      Return New Version(0, 0)
    End Try
  End Function

  Public Sub SelectProfile(ID As String)
    If clsSettings.HTTPJolieAvailable Then Send($"select?id={Uri.EscapeDataString(ID)}")
  End Sub

  Public Sub EditProfile(ID As String)
    If clsSettings.HTTPJolieAvailable Then Send($"edit?id={Uri.EscapeDataString(ID)}")
  End Sub

  Private Function Send(Request As String) As String
    Return m_Client.GetStringAsync(clsSettings.JolieAddress & Request).GetAwaiter.GetResult
  End Function
End Module
