' Loads an exported profile collection through ProData in the background, then checks the chosen
' text fields of every profile for capitalization and lists the proposed corrections.
' mnuOpen_Click starts the load, and the progress and completion handlers fill m_Dict and enable
' the field checkboxes and Run check. btnRun_Click resets the shared list and counter and runs
' CheckProfile over every profile on a worker task, where Capitalize and StripWord build the
' corrected text and AddToList stores the changed pairs. BuildDisplayList then turns the sorted
' pairs into highlighted list items on the UI thread. Double-clicking an item can copy the
' correction, open the profile for editing and, through AutoIt, write the text into the external
' edit window.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32
Imports ProfilerData

Public Class MainWindow

  Public Enum eColumns
    ID = 0
    Title = 1
    OriginalTitle = 2
    Details = 3
  End Enum

  ''' <summary>
  ''' One proposed correction: the profile ID, the corrected text (newData) and the text as it was
  ''' (oldData). A profile with several changed fields gets one pair per field.
  ''' </summary>
  Private Structure m_DataPair
    Dim ID As String
    Dim newData As String
    Dim oldData As String
  End Structure

  ''' <summary>
  ''' These three flags are copied from the checkboxes in RadioButton_Click. CheckProfile reads them
  ''' on the worker task, and the double-click handler uses them to pick the target control.
  ''' </summary>
  Private m_CheckTitle As Boolean
  Private m_CheckOrig As Boolean
  Private m_CheckDetails As Boolean
  ''' <summary>
  ''' Running suffix for the keys in m_DataList. btnRun_Click resets it to 0, so the first key of
  ''' each run ends in 0000000001.
  ''' </summary>
  Private m_Count As Integer
  Private ReadOnly m_DataList As New SortedList(Of String, m_DataPair)

  ''' <summary>
  ''' Profiles from the last completed load, keyed by string. btnRun_Click walks its values by
  ''' index.
  ''' </summary>
  Private m_Dict As Dictionary(Of String, clsProfile)
  Private m_List As ProData.TitleID()
  Private m_objData As ProData

  Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
    Try
      Dim Loader As New OpenFileDialog

      Loader.Filter = "Profiler exports (*.xml)|*.xml"
      Loader.FilterIndex = 0
      Loader.Title = "Select exported collection"

      If Loader.ShowDialog Then
        ' The menu and Run check stay disabled until loading completes, so neither a second file
        ' nor a check can start meanwhile.
        mnuMain.IsEnabled = False
        btnRun.IsEnabled = False

        ' Each load gets a fresh ProData with its own handlers, so events from an earlier loader
        ' never reach these handlers.
        m_objData = New ProData
        AddHandler m_objData.ProgressChanged, AddressOf objData_ProgressChanged
        AddHandler m_objData.RunWorkerCompleted, AddressOf objData_RunWorkerCompleted

        mnuShowProcessing.Header = "Loading the xml file"
        pbarLoad.Value = 0

        m_objData.Load(Loader.FileName, "")
      End If

      Loader = Nothing

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub objData_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs)
    Try
      mnuShowProcessing.Header = $"Processing {e.ProgressPercentage}%"
      pbarLoad.Value = e.ProgressPercentage
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub objData_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs)
    Try
      ' The dictionary and list are taken from the loader before the error and cancel checks, so
      ' they hold whatever the loader produced even when it failed or was aborted.
      m_Dict = m_objData.ProfilerDictionary
      m_List = m_objData.TitleList
      If Not IsNothing(e.Error) Then clsError.ShowError(e.Error)

      If e.Cancelled Then
        mnuShowProcessing.Header = "Aborted!"
      Else
        mnuShowProcessing.Header = $"{m_Dict.Count} profiles loaded."
        pbarLoad.Value = 100
      End If

      mnuMain.IsEnabled = True

      ' Re-enables the field choice and Run check only after the menu is back on. The list stays
      ' blocked until a file has loaded.
      DataLoaded()

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub AddToList(newTitle As String, oldTitle As String, ID As String)
    Try
      Dim NewData As New m_DataPair
      NewData.newData = newTitle
      NewData.oldData = oldTitle
      NewData.ID = ID

      'Build the key
      Dim Key As String
      m_Count += 1
      ' The running count, padded to a fixed width, makes every key unique, so two profiles with
      ' the same corrected text both get an entry, and "Alien" plus 12 never meets "Alien1" plus 2.
      ' The SortedList keeps them ordered by corrected text, not by profile.
      Key = $"{NewData.newData}{m_Count:D10}"

      m_DataList.Add(Key, NewData) 'Add it to the collection
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Runs on the UI thread after the worker task, because it creates WPF controls. Entries come out
  ''' in SortedList order, which is by corrected text.
  ''' </summary>
  Private Sub BuildDisplayList()
    Try
      For X As Integer = 0 To m_DataList.Count - 1
        Dim Data As m_DataPair = m_DataList.Values(X)
        Dim OldWords = Data.oldData.Split(" "c)
        Dim NewWords = Data.newData.Split(" "c)

        Dim Doc As New FlowDocument
        Dim Para As New Paragraph
        Dim Rtb As New RichTextBox
        Rtb.IsReadOnly = True
        Rtb.BorderThickness = New Thickness(0)
        Rtb.SelectionBrush = Brushes.Transparent
        AddHandler Rtb.GotFocus, AddressOf Rtb_GotFocus
        AddHandler Rtb.LostFocus, AddressOf Rtb_LostFocus

        ' Capitalize keeps empty words, so the word counts usually match and changed words can be
        ' marked one by one. They differ when the original had leading or trailing spaces: " abc"
        ' splits into 2 words, but its correction "Abc" splits into 1. Such an entry shows the
        ' whole original text in italics, unmarked.
        If OldWords.Count = NewWords.Count Then
          For I As Integer = 0 To OldWords.Count - 1
            ' With ShowCorrected on, the corrected words are shown and changed ones are green.
            ' Otherwise the original words are shown and changed ones are red.
            If clsSettings.ShowCorrected Then
              Dim Run As New Run($"{NewWords(I)} ")
              If Not NewWords(I) = OldWords(I) Then
                Run.FontWeight = FontWeights.Bold
                Run.Foreground = Brushes.ForestGreen
                Run.FontStyle = FontStyles.Italic
              End If
              Para.Inlines.Add(Run)
            Else
              Dim Run As New Run($"{OldWords(I)} ")
              If Not NewWords(I) = OldWords(I) Then
                Run.FontWeight = FontWeights.Bold
                Run.Foreground = Brushes.Red
                Run.FontStyle = FontStyles.Italic
              End If
              Para.Inlines.Add(Run)
            End If
          Next

          Doc.Blocks.Add(Para)
          Rtb.Document = Doc

          Dim NewItem As New ListBoxItem
          ' The width is fixed to the list's width at build time and does not follow later
          ' resizing.
          NewItem.Width = lstCheck.ActualWidth
          NewItem.Content = Rtb
          ' The profile ID in Tag is what the double-click handler uses to find the correction and
          ' the profile.
          NewItem.Tag = Data.ID
          AddHandler NewItem.PreviewMouseDoubleClick, AddressOf Lbi_PreviewMouseDoubleClick
          lstCheck.Items.Add(NewItem)
        Else
          Dim Run As New Run(Data.oldData)
          Run.FontStyle = FontStyles.Italic
          Para.Inlines.Add(Run)

          Doc.Blocks.Add(Para)
          Rtb.Document = Doc

          Dim NewItem As New ListBoxItem
          NewItem.Width = lstCheck.ActualWidth
          NewItem.Content = Rtb
          NewItem.Tag = Data.ID
          AddHandler NewItem.PreviewMouseDoubleClick, AddressOf Lbi_PreviewMouseDoubleClick
          lstCheck.Items.Add(NewItem)
        End If
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Upper-cases the first letter of each space-separated word, using StripWord so that leading and
  ''' trailing punctuation is skipped. The rest of each word is left as it is. Words in the
  ''' settings' exception list are lower-cased unless they are first, last, end with a colon, or
  ''' follow a word ending in : - ! . ? or /. Null or empty input returns an empty string.
  ''' </summary>
  Private Function Capitalize(Input As String) As String
    Dim Result As New StringBuilder

    Try
      If Not IsNothing(Input) AndAlso Not Input = String.Empty Then
        Dim Exceptions = clsSettings.GetExceptions
        Dim PreviousDot As Boolean = False
        Dim Words = Input.Split(" "c)

        For I As Integer = 0 To Words.Count - 1
          Dim Word As String = Words(I)
          Dim BasicWord As String = StripWord(Word, False)

          ' Each hyphen part is capitalized by a recursive call on its own. As a single word it is
          ' both first and last, so the exception rule never applies: "self-made" becomes
          ' "Self-Made".
          If BasicWord.Contains("-") Then
            Dim Hyphened = BasicWord.Split("-"c)
            Dim Capped As New List(Of String)

            For Each Sub_Word In Hyphened
              Capped.Add(Capitalize(Sub_Word))
            Next

            Dim Hyphens As String = String.Join("-", Capped.ToArray)
            Dim NewWord As String = Word.Replace(BasicWord, Hyphens)
            Result.Append(NewWord)
          Else
            If Exceptions.Contains(BasicWord.ToLower) AndAlso
                            Not Word.EndsWith(":"c) AndAlso
                            Not PreviousDot AndAlso
                            I > 0 AndAlso
                            I < Words.Count - 1 Then
              Result.Append(Word.ToLower)
            Else
              ' An empty word, from a double space, appends nothing here, but the space below
              ' still keeps the gap. Only the outer spaces are removed by the final Trim.
              If Word.Length > 0 Then
                Dim CapWord As String = BasicWord.Substring(0, 1).ToUpper
                If BasicWord.Length > 1 Then
                  CapWord &= BasicWord.Substring(1, BasicWord.Length - 1)
                End If
                Word = Word.Replace(BasicWord, CapWord)
                Result.Append(Word)
              End If
            End If
          End If

          Result.Append(" ")
          PreviousDot = Word.EndsWith(":"c) OrElse
                            Word.EndsWith("-"c) OrElse
                            Word.EndsWith("!"c) OrElse
                            Word.EndsWith("."c) OrElse
                            Word.EndsWith("?"c) OrElse
                            Word.EndsWith("/"c)
        Next
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

    Return Result.ToString.Trim
  End Function

  ''' <summary>
  ''' Each checked field that Capitalize changes is added as a separate entry. VB string comparison
  ''' treats Nothing as equal to "", so a missing title or details value produces no entry.
  ''' </summary>
  Private Sub CheckProfile(Profile As clsProfile)
    Try
      Dim Title As String = Profile.Title
      Dim OrigTitle As String = Profile.OriginalTitle
      Dim Details As String = Profile.RatingDetails

      If m_CheckTitle Then
        Dim NewData As String = Capitalize(Title)
        If Not NewData = Title Then
          AddToList(NewData, Title, Profile.ID)
        End If
      End If

      If m_CheckOrig AndAlso Not OrigTitle = String.Empty Then
        Dim NewData As String = Capitalize(OrigTitle)
        If Not NewData = OrigTitle Then
          AddToList(NewData, OrigTitle, Profile.ID)
        End If
      End If

      If m_CheckDetails Then
        Dim NewData As String = Capitalize(Details)

        If Not NewData = Details Then
          AddToList(NewData, Details, Profile.ID)
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub DataLoaded()
    Try
      spSelection.IsEnabled = True
      ' Called with Nothing to clear the list and copy the current checkbox states into the flags
      ' before the first run.
      RadioButton_Click(Nothing, Nothing)
      btnRun.IsEnabled = True
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Treats ASCII digits and letters, plus the code ranges 191–246 and 248–255, as word characters.
  ''' Everything else is punctuation that StripWord peels off.
  ''' </summary>
  Private Function IsCharacter(Character As Char) As Boolean
    Dim Result As Boolean = False

    Try
      Dim Number As Integer = Asc(Character)
      If (Number >= 48 AndAlso Number <= 57) OrElse
                (Number >= 65 AndAlso Number <= 90) OrElse
                (Number >= 97 AndAlso Number <= 122) OrElse
                (Number >= 191 AndAlso Number <= 246) OrElse
                (Number >= 248 AndAlso Number <= 255) Then
        Result = True
      Else
        Result = False
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

    Return Result
  End Function

  ''' <summary>
  ''' Returns True, after warning the user and activating the window, when a window of the edit
  ''' class is open. The double-click action is then skipped, so a second edit never starts over an
  ''' open one.
  ''' </summary>
  Private Function IsEditWindowOpen() As Boolean
    Dim Result As Boolean = False
    Const Locator As String = "[CLASS:TfrmDVDEdit]"

    Try
      If AutoIt.AutoItX.WinExists(Locator, "") Then
        MessageBox.Show("You must close Edit window in DVD Profiler" & ControlChars.NewLine & "before you can continue!", "CapitalizationCheck", MessageBoxButton.OK, MessageBoxImage.Warning)
        AutoIt.AutoItX.WinActivate(Locator, "")
        Result = True
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

    Return Result
  End Function

  Private Sub Lbi_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
    Try
      If Not IsEditWindowOpen() Then
        Dim Lbi As ListBoxItem = sender
        Dim ID As String = Lbi.Tag
        Dim NewData As String = Nothing

        ' The correction comes from the first pair with this ID in sorted order. When several
        ' fields of one profile changed, that may not be the pair that was clicked.
        SelectProfile(ID)

        For I As Integer = 0 To m_DataList.Count - 1
          Dim Data As m_DataPair = m_DataList.Values(I)
          If Data.ID = ID Then
            NewData = Data.newData
            Exit For
          End If
        Next

        If Not IsNothing(NewData) Then
          If clsSettings.CopyOnDbl Then AutoIt.AutoItX.ClipPut(NewData)
        End If

        If Not IsNothing(NewData) AndAlso clsSettings.EditOnDbl Then
          EditProfile(ID)
          If clsSettings.AutoUpdate Then
            ' Waits for a window whose title begins with "Edit Profile", then pauses 200 ms before
            ' writing into it.
            AutoIt.AutoItX.WinWaitActive("[REGEXPTITLE:^Edit Profile]", "", 0)
            AutoIt.AutoItX.Sleep(200)
            ' Only one control is written, chosen in the order title, original title, details.
            ' With several fields checked, the text always goes to the title control.
            If m_CheckTitle Then
              AutoIt.AutoItX.ControlSetText("[ACTIVE]", "", "[CLASS:TcxTextEdit; INSTANCE:7]", NewData)
            ElseIf m_CheckOrig Then
              AutoIt.AutoItX.ControlSetText("[ACTIVE]", "", "[CLASS:TcxTextEdit; INSTANCE:6]", NewData)
            ElseIf m_CheckDetails Then
              AutoIt.AutoItX.ControlSetText("[ACTIVE]", "", "[CLASS:TcxTextEdit; INSTANCE:1]", NewData)
            End If

          End If
        End If
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Runs outside any Try, so an exception from saving settings is not routed to clsError.
  ''' </summary>
  Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
    clsSettings.Save()
  End Sub

  Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Try
      clsSettings.Load()

      'Check for Jolie Plugin
      '============================================================================
      If clsJolie.Ping < New Version(1, 75) Then
        clsSettings.HTTPJolieAvailable = False
      Else
        clsSettings.HTTPJolieAvailable = True
      End If
      '============================================================================
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
    Try
      ' Topmost is switched off while the modal About dialog is open and restored to its earlier
      ' value afterwards. The Settings handler below does the same.
      Dim Top As Boolean = Topmost
      Topmost = False
      Dim Abt As New winAbout
      Abt.Owner = Me
      Abt.ShowDialog()
      Topmost = Top
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
    Close()
  End Sub

  Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
    Try
      Dim FilePath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "CapitalizationCheck.chm")
      ' If the help file is not beside the executable, the click does nothing.
      If IO.File.Exists(FilePath) Then
        Process.Start(FilePath)
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
    Try
      Dim Top As Boolean = Topmost
      Dim Setting As New winSettings
      Setting.Owner = Me
      Topmost = False
      Setting.ShowDialog()
      Topmost = Top
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub mnuTopmost_Click(sender As Object, e As RoutedEventArgs) Handles mnuTopmost.Click
    Topmost = mnuTopmost.IsChecked
  End Sub

  Private Sub RadioButton_Click(sender As Object, e As RoutedEventArgs) Handles chkTitle.Click, chkOrig.Click, chkDetails.Click
    Try
      ' Shown results belong to the previous field choice, so changing a checkbox clears them. A
      ' new run is needed to see results for the new choice.
      lstCheck.Items.Clear()
      m_CheckTitle = chkTitle.IsChecked
      m_CheckOrig = chkOrig.IsChecked
      m_CheckDetails = chkDetails.IsChecked
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub Rtb_GotFocus(sender As Object, e As RoutedEventArgs)
    Try
      Dim Rtb As RichTextBox = sender
      ' Blocks(0) is the single paragraph BuildDisplayList puts in each item. Because the
      ' selection brush is transparent, this background tint is what shows focus.
      Dim Para As Paragraph = Rtb.Document.Blocks(0)

      For Each Inline In Para.Inlines
        Inline.Background = Brushes.PapayaWhip
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub Rtb_LostFocus(sender As Object, e As RoutedEventArgs)
    Try
      Dim Rtb As RichTextBox = sender
      Dim Para As Paragraph = Rtb.Document.Blocks(0)

      For Each Inline In Para.Inlines
        Inline.Background = Brushes.White
      Next

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Dim m_InputWord As String
  ''' <summary>
  ''' Removes one non-word character per call, from the front if the first character is not a word
  ''' character, otherwise from the back. It recurses while the length keeps changing: "(hello),"
  ''' becomes "hello),", then "hello)", then "hello". Words of one character are returned unchanged.
  ''' </summary>
  Private Function StripWord(word As String, Optional Looped As Boolean = False) As String
    Dim Result As String = word

    Try
      If Not Looped Then
        m_InputWord = word
      End If

      If word.Length > 1 Then
        Dim PreChar As String = word.Substring(0, 1)
        Dim PostChar As String = word.Substring(word.Length - 1, 1)

        If Not IsCharacter(PreChar) Then
          If Result.Length > 1 Then
            Result = Result.Substring(1, Result.Length - 1)
          End If
        Else
          If Not IsCharacter(PostChar) AndAlso Result.Length > 1 Then
            Result = Result.Substring(0, Result.Length - 1)
          End If
        End If

        If Not Result.Length = word.Length Then
          Result = StripWord(Result, True)
        End If
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try

    Return Result
  End Function

  Private Async Sub btnRun_Click(sender As Object, e As RoutedEventArgs) Handles btnRun.Click
    Try
      ' The field choice, Run check and Open stay disabled until the check completes, so no second
      ' run, field change or new collection reaches the list and flags that the check uses.
      spSelection.IsEnabled = False
      btnRun.IsEnabled = False
      mnuOpen.IsEnabled = False
      ' The list, the display and the counter are reset together, so keys and items from an
      ' earlier run never mix with this one.
      m_DataList.Clear()
      lstCheck.Items.Clear()
      m_Count = 0

      ' CheckProfile runs off the UI thread and fills m_DataList. BuildDisplayList runs only after
      ' the await returns to the UI thread.
      Await Task.Run(Sub()
                       For I As Integer = 0 To m_Dict.Count - 1
                         Dim Profile As clsProfile = m_Dict.Values(I)
                         CheckProfile(Profile)
                       Next
                     End Sub)

      BuildDisplayList()

    Catch ex As Exception
      clsError.ShowError(ex)
    Finally
      ' These controls are re-enabled even when the check throws, so the window never stays
      ' locked.
      spSelection.IsEnabled = True
      btnRun.IsEnabled = True
      mnuOpen.IsEnabled = True
    End Try
  End Sub

End Class
