''' <summary>
''' Application class of the WPF program; it adds no members here.
''' </summary>
Class Application

End Class
