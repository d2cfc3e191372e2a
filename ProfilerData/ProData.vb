''' <summary>
''' Reads DVD Profiler's XML export in the background: one clsProfile a &lt;DVD&gt; element,
''' with progress as a percentage of the profiles read.
''' </summary>
Public Class ProData
  Inherits ComponentModel.BackgroundWorker

  Public Structure TitleID
    Dim Title As String
    Dim ID As String
  End Structure

  Private m_FileName As String

  ''' <summary>Profile ID to profile, holding whatever has been read so far.</summary>
  Public ReadOnly Property ProfilerDictionary As New Dictionary(Of String, clsProfile)

  Public ReadOnly Property TitleList As TitleID()
    Get
      Return ProfilerDictionary.Values.Select(Function(P) New TitleID With {.Title = P.Title, .ID = P.ID}).ToArray
    End Get
  End Property

  Public Sub New()
    WorkerReportsProgress = True
  End Sub

  ''' <summary>
  ''' Starts reading FileName and returns at once. MainWindow passes "" as Unused; nothing reads it.
  ''' </summary>
  Public Sub Load(FileName As String, Unused As String)
    m_FileName = FileName
    RunWorkerAsync()
  End Sub

  Private Sub ProData_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles Me.DoWork
    ' Loaded as XML, so the encoding that the export declares is honoured.
    Dim Profiles = XDocument.Load(m_FileName).Root.Elements("DVD").ToList
    Dim Percent As Integer = -1

    For I As Integer = 0 To Profiles.Count - 1
      Dim DVD As XElement = Profiles(I)
      Dim Profile As New clsProfile With {
        .ID = If(DVD.<ID>.Value, ""),
        .Title = If(DVD.<Title>.Value, ""),
        .OriginalTitle = If(DVD.<OriginalTitle>.Value, ""),
        .RatingDetails = If(DVD.<RatingDetails>.Value, "")}

      ProfilerDictionary.Add(Profile.ID, Profile)

      ' Reported only when the percentage changes, so a large collection doesn't flood the window.
      Dim NewPercent As Integer = (I + 1) * 100 \ Profiles.Count
      If NewPercent > Percent Then
        Percent = NewPercent
        ReportProgress(Percent)
      End If
    Next
  End Sub
End Class
