Public Class JolieTests

  Private Shared Function FreeAddress() As String
    Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Listener.Start()
    Dim Port = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
    Listener.Stop()
    Return $"http://localhost:{Port}/"
  End Function

  <Fact>
  Public Sub PluginAnswering_PingGivesItsVersion_AndRequestsCarryTheID_OnlyWhileAvailable()
    clsSettings.JolieAddress = FreeAddress()
    Dim Server As New HTTPJolie.clsJolieServer(clsSettings.JolieAddress)
    Server.Start()
    Try
      Assert.True(clsJolie.Ping >= New Version(1, 75))

      clsSettings.HTTPJolieAvailable = True
      SelectProfile("025192012345.1")
      EditProfile("025192054321.1")
      Assert.Equal("025192012345.1", Server.SelectedID)
      Assert.Equal("025192054321.1", Server.EditedID)

      clsSettings.HTTPJolieAvailable = False
      SelectProfile("3259130236122.4")
      EditProfile("3259130236122.4")
      Assert.Equal("025192012345.1", Server.SelectedID)
      Assert.Equal("025192054321.1", Server.EditedID)
    Finally
      Server.Stop()
    End Try
  End Sub

  <Fact>
  Public Sub NothingListening_PingGivesVersionBelow175()
    ' Nothing listens on the fresh port, so Ping's request fails and it returns 0.0.
    clsSettings.JolieAddress = FreeAddress()
    Assert.True(clsJolie.Ping < New Version(1, 75))
  End Sub
End Class
