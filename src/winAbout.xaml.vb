''' <summary>
''' Shows the running assembly's name and version in the About window, reports any failure in an
''' error box, and closes the window on OK.
''' </summary>
Public Class winAbout

  Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Try
      Dim Name = Reflection.Assembly.GetExecutingAssembly.GetName
      txtName.Text = Name.Name
      txtVersion.Text = $"Version {Name.Version}"
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    Close()
  End Sub
End Class
