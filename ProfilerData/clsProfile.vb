''' <summary>
''' One profile of DVD Profiler's export: the fields that the check reads.
''' </summary>
Public Class clsProfile
  Public Property ID As String
  Public Property Title As String
  Public Property OriginalTitle As String
  Public Property RatingDetails As String
End Class
