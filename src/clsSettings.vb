''' <summary>
''' The program's settings, kept in CapitalizationCheck\Settings.xml in the user's application-data
''' folder.
''' </summary>
Public Class clsSettings
  ' The short English words that title case keeps lower.
  Private Const DefaultExceptions As String = "a, an, and, as, at, but, by, for, from, in, nor, of, on, or, the, to"
  Private Const DefaultJolieAddress As String = "http://localhost:8765/"

  Private Shared m_Exceptions As String = DefaultExceptions

  Public Shared Property ShowCorrected As Boolean
  Public Shared Property EditOnDbl As Boolean
  Public Shared Property CopyOnDbl As Boolean
  Public Shared Property AutoUpdate As Boolean
  ' Set at start from the plug-in's version; not saved.
  Public Shared Property HTTPJolieAvailable As Boolean
  ' The address of DVD Profiler's HTTPJolie plug-in.
  Public Shared Property JolieAddress As String = DefaultJolieAddress

  ''' <summary>The exception words as the text that the Settings box shows.</summary>
  Public Shared ReadOnly Property Exceptions As String
    Get
      Return m_Exceptions
    End Get
  End Property

  Public Shared Sub SetExceptions(Text As String)
    m_Exceptions = Text
  End Sub

  ''' <summary>
  ''' The exception words, lower case. Built anew at each call, so the check's background thread
  ''' never sees a list half changed.
  ''' </summary>
  Public Shared Function GetExceptions() As String()
    Return m_Exceptions.ToLower.Split({" "c, ","c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
  End Function

  Private Shared Function FilePath() As String
    Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CapitalizationCheck", "Settings.xml")
  End Function

  ''' <summary>Reads the settings file; what it lacks, or all with no file, takes the defaults.</summary>
  Public Shared Sub Load()
    Dim Doc As XElement = If(IO.File.Exists(FilePath), XElement.Load(FilePath), <Settings/>)

    m_Exceptions = If(Doc.<Exceptions>.Value, DefaultExceptions)
    ShowCorrected = Doc.<ShowCorrected>.Value = "true"
    EditOnDbl = Doc.<EditOnDbl>.Value = "true"
    CopyOnDbl = Doc.<CopyOnDbl>.Value = "true"
    AutoUpdate = Doc.<AutoUpdate>.Value = "true"
    JolieAddress = If(Doc.<JolieAddress>.Value, DefaultJolieAddress)
  End Sub

  Public Shared Sub Save()
    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FilePath))
    Dim Doc = <Settings>
                <Exceptions><%= m_Exceptions %></Exceptions>
                <ShowCorrected><%= ShowCorrected %></ShowCorrected>
                <EditOnDbl><%= EditOnDbl %></EditOnDbl>
                <CopyOnDbl><%= CopyOnDbl %></CopyOnDbl>
                <AutoUpdate><%= AutoUpdate %></AutoUpdate>
                <JolieAddress><%= JolieAddress %></JolieAddress>
              </Settings>
    ' Entitized, so the line breaks typed in the Settings box come back as CR LF.
    Using Writer = Xml.XmlWriter.Create(FilePath, New Xml.XmlWriterSettings With {.Indent = True, .NewLineHandling = Xml.NewLineHandling.Entitize})
      Doc.Save(Writer)
    End Using
  End Sub
End Class
