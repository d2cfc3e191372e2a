' clsSettings is shared by the settings and the plug-in tests: they must not run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks how clsSettings splits the exception words, and that Save and Load bring back every saved
''' value, with defaults when no file exists.
''' </summary>
Public Class SettingsTests

  <Fact>
  Public Sub GetExceptions_SplitsOnSpacesCommasAndLineBreaks()
    ' Mixed case, a doubled comma, runs of spaces and both CR LF and LF: RemoveEmptyEntries drops
    ' the empty pieces and ToLower leaves four words.
    clsSettings.SetExceptions("The, OF" & vbCrLf & "and,,  A" & vbLf)
    Assert.Equal({"the", "of", "and", "a"}, clsSettings.GetExceptions)
  End Sub

  Private Shared Sub SetAll(Exceptions As String, Switches As Boolean, Address As String)
    clsSettings.SetExceptions(Exceptions)
    clsSettings.ShowCorrected = Switches
    clsSettings.EditOnDbl = Switches
    clsSettings.CopyOnDbl = Switches
    clsSettings.AutoUpdate = Switches
    clsSettings.JolieAddress = Address
  End Sub

  <Fact>
  Public Sub SaveThenLoad_BringsBackEverySavedValue_AndNoFileGivesDefaults()
    ' On Linux the application-data folder follows XDG_CONFIG_HOME, and must exist.
    Dim Folder = IO.Directory.CreateTempSubdirectory.FullName
    Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder)

    ' The new folder has no settings file yet, so Load must replace these values with the
    ' defaults.
    SetAll("x", True, "http://localhost:1/")
    clsSettings.Load()
    Assert.Equal("a, an, and, as, at, but, by, for, from, in, nor, of, on, or, the, to", clsSettings.Exceptions)
    Assert.Equal({False, False, False, False}, {clsSettings.ShowCorrected, clsSettings.EditOnDbl, clsSettings.CopyOnDbl, clsSettings.AutoUpdate})
    Assert.Equal("http://localhost:8765/", clsSettings.JolieAddress)

    ' The CR LF checks that the entitized write keeps line breaks through the file.
    SetAll("von" & vbCrLf & "van der", True, "http://localhost:1234/")
    clsSettings.Save()
    ' Cleared first, so the checks after Load pass only on values read back from the file.
    SetAll("", False, "")

    clsSettings.Load()
    Assert.True(IO.File.Exists(IO.Path.Combine(Folder, "CapitalizationCheck", "Settings.xml")))
    Assert.Equal("von" & vbCrLf & "van der", clsSettings.Exceptions)
    Assert.Equal({True, True, True, True}, {clsSettings.ShowCorrected, clsSettings.EditOnDbl, clsSettings.CopyOnDbl, clsSettings.AutoUpdate})
    Assert.Equal("http://localhost:1234/", clsSettings.JolieAddress)
  End Sub
End Class
