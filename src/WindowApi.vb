''' <summary>
''' Declares user32 functions for finding, moving and measuring windows, and RECT holds the edge
''' coordinates that GetWindowRect fills in. FindWindowA is the ANSI variant, so the names are
''' passed as ANSI strings.
''' </summary>
Module M_ウィンドウ関連
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function MoveWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Integer) As Integer

    Public Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Public Structure RECT
        Public Left As Integer      '四角の左座標
        Public Top As Integer       '四角の上座標
        Public Right As Integer     '四角の右座標
        Public Bottom As Integer    '四角の下座標
    End Structure
End Module
