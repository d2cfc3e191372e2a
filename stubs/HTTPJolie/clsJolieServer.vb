' A stand-in for DVD Profiler's HTTPJolie plug-in, which runs only inside DVD Profiler on Windows.
' It listens on the address it is given and serves the requests that clsJolie sends:
' "version" answers its own version, "select?id=ID" and "edit?id=ID" keep the profile ID that was
' selected or opened for editing. It prints each request.
Public Class clsJolieServer
  ' The default of clsSettings.JolieAddress.
  Public Const DefaultAddress As String = "http://localhost:8765/"
  Public Const Version As String = "1.75"

  Private ReadOnly m_Listener As New Net.HttpListener

  Public Property SelectedID As String
  Public Property EditedID As String

  Public Sub New(Address As String)
    m_Listener.Prefixes.Add(Address)
  End Sub

  Public Sub Start()
    m_Listener.Start()
    Task.Run(AddressOf Serve)
  End Sub

  Public Sub [Stop]()
    m_Listener.Close()
  End Sub

  Private Sub Serve()
    While m_Listener.IsListening
      Dim Context As Net.HttpListenerContext
      Try
        Context = m_Listener.GetContext
      Catch ex As Exception
        ' Stop ends the wait for the next request.
        Exit While
      End Try

      Console.WriteLine(Context.Request.Url)
      Dim Answer As String = "OK"
      Select Case Context.Request.Url.AbsolutePath.Trim("/"c)
        Case "version"
          Answer = Version
        Case "select"
          SelectedID = Context.Request.QueryString("id")
        Case "edit"
          EditedID = Context.Request.QueryString("id")
        Case Else
          Context.Response.StatusCode = 404
          Answer = "Unknown request"
      End Select

      Dim Bytes = Text.Encoding.UTF8.GetBytes(Answer)
      Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
      Context.Response.Close()
    End While
  End Sub

  ''' <summary>Starts the stand-in on the address given, or the settings' default, until Enter.</summary>
  Public Shared Sub Main(Args As String())
    Dim Address As String = If(Args.Length > 0, Args(0), DefaultAddress)
    Dim Server As New clsJolieServer(Address)
    Server.Start()
    Console.WriteLine($"HTTPJolie stand-in {Version} listening on {Address}; Enter stops it.")
    Console.ReadLine()
    Server.Stop()
  End Sub
End Class
