' Fills the controls from clsSettings on load and writes them back only when OK is pressed, ending
' with DialogResult True; Cancel ends with False and leaves clsSettings untouched.
Imports System.Windows

Public Class winSettings

  Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Try
      txtExceptions.Text = clsSettings.Exceptions

      chkShowCorrected.IsChecked = clsSettings.ShowCorrected
      chkEdit.IsChecked = clsSettings.EditOnDbl
      chkCopy.IsChecked = clsSettings.CopyOnDbl

      ' Auto-update can only be chosen while edit-on-double-click is on.
      chkAuto.IsEnabled = chkEdit.IsChecked.Value
      chkAuto.IsChecked = clsSettings.AutoUpdate
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    Try
      clsSettings.SetExceptions(txtExceptions.Text)

      clsSettings.ShowCorrected = chkShowCorrected.IsChecked.Value
      clsSettings.EditOnDbl = chkEdit.IsChecked.Value
      clsSettings.CopyOnDbl = chkCopy.IsChecked.Value

      ' AutoUpdate is saved as True only when both boxes are checked.
      If chkEdit.IsChecked AndAlso chkAuto.IsChecked Then
        clsSettings.AutoUpdate = True
      Else
        clsSettings.AutoUpdate = False
      End If

      DialogResult = True
    Catch ex As Exception
      ' Error is shown and DialogResult stays unset.
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
    DialogResult = False
  End Sub

  Private Sub chkEdit_Click(sender As Object, e As RoutedEventArgs) Handles chkEdit.Click
    chkAuto.IsEnabled = chkEdit.IsChecked.Value
    ' Every toggle of chkEdit clears chkAuto, so it must be checked again after edit is
    ' re-enabled.
    chkAuto.IsChecked = False
  End Sub
End Class
