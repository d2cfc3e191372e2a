''' <summary>
''' Loads small files through ProData as the program does and checks what the background read leaves
''' in ProfilerDictionary: for a windows-1252 export and for a file that isn't XML.
''' </summary>
Public Class ProDataTests

  ''' <summary>
  ''' Loads FileName as mnuOpen_Click does and waits for RunWorkerCompleted. Progress (when asked
  ''' for) is also waited for: with no synchronisation context both events come on pool threads.
  ''' </summary>
  Private Shared Function LoadAndWait(Data As ProData, FileName As String, Optional WaitFor100 As Boolean = False) As ComponentModel.RunWorkerCompletedEventArgs
    Dim Completed As ComponentModel.RunWorkerCompletedEventArgs = Nothing
    ' One signal comes from completion, plus one from the 100 percent report when WaitFor100 is
    ' set, so Wait returns only after both.
    Dim Done As New Threading.CountdownEvent(If(WaitFor100, 2, 1))
    AddHandler Data.ProgressChanged, Sub(s, e) If e.ProgressPercentage = 100 AndAlso WaitFor100 Then Done.Signal()
    AddHandler Data.RunWorkerCompleted, Sub(s, e)
                                          Completed = e
                                          Done.Signal()
                                        End Sub
    Data.Load(FileName, "")
    ' A ten-second limit makes a stuck load fail the test instead of hanging it.
    Assert.True(Done.Wait(10000), "loading did not finish")
    Return Completed
  End Function

  <Fact>
  Public Sub Load_ReadsEveryFieldInTheDeclaredEncoding()
    ' Registers the code-page encodings, so that GetEncoding(1252) here and XDocument.Load reading
    ' the declaration can both find windows-1252.
    Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
    Dim FileName = IO.Path.GetTempFileName
    IO.File.WriteAllText(FileName, "<?xml version=""1.0"" encoding=""windows-1252""?>
<Collection>
  <DVD><ID>025192012345.1</ID><Title>alien</Title><OriginalTitle></OriginalTitle><RatingDetails /></DVD>
  <DVD><ID>025192054321.1</ID><Title>the matrix</Title><OriginalTitle>the matrix</OriginalTitle><RatingDetails>for sci-fi violence and brief language</RatingDetails></DVD>
  <DVD><ID>3259130236122.4</ID><Title>le fabuleux destin d'amélie poulain</Title></DVD>
</Collection>", Text.Encoding.GetEncoding(1252))

    Dim Data As New ProData
    Dim Completed = LoadAndWait(Data, FileName, True)

    Assert.Null(Completed.Error)
    ' The third profile lacks OriginalTitle and RatingDetails, so both read back as "", like the
    ' first profile's empty elements; the é shows that the declared encoding was honoured.
    Assert.Equal({"025192012345.1|alien||",
                  "025192054321.1|the matrix|the matrix|for sci-fi violence and brief language",
                  "3259130236122.4|le fabuleux destin d'amélie poulain||"},
                 Data.ProfilerDictionary.Select(Function(P) $"{P.Key}|{P.Value.Title}|{P.Value.OriginalTitle}|{P.Value.RatingDetails}"))
    Assert.All(Data.ProfilerDictionary, Sub(P) Assert.Equal(P.Key, P.Value.ID))
    Assert.Equal(3, Data.TitleList.Length)
  End Sub

  <Fact>
  Public Sub Load_FileThatIsNotXml_EndsWithErrorAndNoProfiles()
    Dim FileName = IO.Path.GetTempFileName
    IO.File.WriteAllText(FileName, "not an export")

    Dim Data As New ProData
    Dim Completed = LoadAndWait(Data, FileName)

    ' XDocument.Load throws before any profile is added, so the error reaches RunWorkerCompleted
    ' and the dictionary stays empty.
    Assert.NotNull(Completed.Error)
    Assert.Empty(Data.ProfilerDictionary)
  End Sub
End Class
