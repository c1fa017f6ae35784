' Declares Win32 functions from user32 and kernel32. They end dialogs, read and write INI-style
' profile strings, find windows and post messages to them, move the cursor and simulate left
' clicks, and read or set window rectangles. Most declarations type window handles as Integer,
' while EndDialog takes IntPtr.
Imports System.Runtime.InteropServices
Public Module ModuAPI
    Public Declare Auto Function EndDialog Lib "user32" Alias "EndDialog" (ByVal hDlg As IntPtr, _
                       ByVal nResult As IntPtr) As Boolean

    'VB.NET GetPrivateProfileString
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" ( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As String, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) _
        As Integer

    ''' <summary>
    ''' Uses the ANSI entry point. Passing Nothing as KeyName removes the whole section from the
    ''' file.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal Appname As String, _
                                              ByVal KeyName As String, _
                                              ByVal NewString As String, _
                                              ByVal Filename As String) As Integer

    Public Declare Auto Function PostMessage Lib "user32" Alias "PostMessage" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer

    Public Declare Auto Function FindWindow Lib "user32" Alias "FindWindow" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer

    ''' <summary>
    ''' Without a move flag, dx and dy are ignored, so a click lands wherever the cursor is. Call
    ''' SetCursorPos first, then send LEFTDOWN before LEFTUP.
    ''' </summary>
    Public Declare Sub mouse_event Lib "user32" Alias "mouse_event" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
    Public Const MOUSEEVENTF_LEFTDOWN = &H2 '  left button down   
    Public Const MOUSEEVENTF_LEFTUP = &H4 '  left button up  

    Public Declare Function SetCursorPos Lib "user32" Alias "SetCursorPos" (ByVal x As Integer, ByVal y As Integer) As Integer
    Public Declare Function GetWindowRect Lib "user32" Alias "GetWindowRect" (ByVal hwnd As Integer, ByRef lpRect As myRECT) As Integer
    ''' <summary>
    ''' The field order must match the Win32 RECT layout that GetWindowRect fills in. Values are
    ''' screen coordinates, so width is Right minus Left.
    ''' </summary>
    Public Structure myRECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    Public Declare Function SetWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    ''' <summary>
    ''' Used with SWP_SHOWWINDOW, this puts the window at the top of the Z order and shows it at the
    ''' new position and size.
    ''' </summary>
    Public Const HWND_TOP = 0
    Public Const SWP_SHOWWINDOW = &H40

End Module
'------------
