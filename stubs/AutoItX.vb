' A small replacement for the AutoItX library, which no package registry serves: only the members
' that MainWindow calls, doing their work on Windows through user32, for the locator forms that
' MainWindow uses: [CLASS:name], [REGEXPTITLE:pattern] and [ACTIVE] for windows, and
' [CLASS:name; INSTANCE:n] for controls. The window text argument is not matched: every caller
' passes "". Results are 1 for success and 0 for failure, as the callers test them.

Namespace AutoIt
  Public Class AutoItX
    Private Delegate Function EnumProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    Private Const WM_SETTEXT As Integer = &HC

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function FindWindow(ClassName As String, Title As String) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function EnumWindows(Callback As EnumProc, lParam As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function EnumChildWindows(Parent As IntPtr, Callback As EnumProc, lParam As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetWindowText(hWnd As IntPtr, Text As Text.StringBuilder, MaxCount As Integer) As Integer
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetClassName(hWnd As IntPtr, Name As Text.StringBuilder, MaxCount As Integer) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
    End Function

    ''' <summary>The window that a locator names, or IntPtr.Zero.</summary>
    Private Shared Function FindLocator(Title As String) As IntPtr
      If Title = "[ACTIVE]" Then Return GetForegroundWindow()

      Dim Match = Regex.Match(Title, "^\[(CLASS|REGEXPTITLE):(.*)\]$")
      If Not Match.Success Then Return IntPtr.Zero
      If Match.Groups(1).Value = "CLASS" Then Return FindWindow(Match.Groups(2).Value, Nothing)

      Dim Result As IntPtr = IntPtr.Zero
      EnumWindows(Function(hWnd, lParam)
                    Dim Text As New Text.StringBuilder(512)
                    GetWindowText(hWnd, Text, Text.Capacity)
                    If IsWindowVisible(hWnd) AndAlso Regex.IsMatch(Text.ToString, Match.Groups(2).Value) Then
                      Result = hWnd
                      Return False
                    End If
                    Return True
                  End Function, IntPtr.Zero)
      Return Result
    End Function

    Public Shared Function WinExists(Title As String, Text As String) As Integer
      Return If(FindLocator(Title) = IntPtr.Zero, 0, 1)
    End Function

    Public Shared Function WinActivate(Title As String, Text As String) As Integer
      Dim hWnd = FindLocator(Title)
      Return If(hWnd <> IntPtr.Zero AndAlso SetForegroundWindow(hWnd), 1, 0)
    End Function

    ''' <summary>Waits until the window is the active one; a timeout (seconds) of 0 waits with no limit.</summary>
    Public Shared Function WinWaitActive(Title As String, Text As String, Timeout As Integer) As Integer
      Dim Clock = Diagnostics.Stopwatch.StartNew
      Do
        Dim hWnd = FindLocator(Title)
        If hWnd <> IntPtr.Zero AndAlso hWnd = GetForegroundWindow() Then Return 1
        If Timeout > 0 AndAlso Clock.Elapsed.TotalSeconds >= Timeout Then Return 0
        Threading.Thread.Sleep(100)
      Loop
    End Function

    Public Shared Sub Sleep(Milliseconds As Integer)
      Threading.Thread.Sleep(Milliseconds)
    End Sub

    Public Shared Function ClipPut(Value As String) As Integer
      System.Windows.Clipboard.SetText(Value)
      Return 1
    End Function

    ''' <summary>Sets the text of the n-th control (from 1) of that class in the window.</summary>
    Public Shared Function ControlSetText(Title As String, Text As String, Control As String, Value As String) As Integer
      Dim hWnd = FindLocator(Title)
      Dim Match = Regex.Match(Control, "^\[CLASS:([^;\]]+);\s*INSTANCE:(\d+)\]$")
      If hWnd = IntPtr.Zero OrElse Not Match.Success Then Return 0

      Dim Count As Integer = 0
      Dim Target As IntPtr = IntPtr.Zero
      EnumChildWindows(hWnd, Function(Child, lParam)
                               Dim Name As New Text.StringBuilder(256)
                               GetClassName(Child, Name, Name.Capacity)
                               If Name.ToString = Match.Groups(1).Value Then
                                 Count += 1
                                 If Count = CInt(Match.Groups(2).Value) Then
                                   Target = Child
                                   Return False
                                 End If
                               End If
                               Return True
                             End Function, IntPtr.Zero)
      If Target = IntPtr.Zero Then Return 0
      SendMessage(Target, WM_SETTEXT, IntPtr.Zero, Value)
      Return 1
    End Function
  End Class
End Namespace
