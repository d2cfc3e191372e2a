Public Class clsError

  ''' <summary>
  ''' Shows the exception's message in an error box, so a failing handler leaves the program running.
  ''' </summary>
  Public Shared Sub ShowError(ex As Exception)
    MessageBox.Show(ex.Message, "CapitalizationCheck", MessageBoxButton.OK, MessageBoxImage.Error)
  End Sub
End Class
