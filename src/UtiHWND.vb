' Changes and activates existing windows through user32 calls. SetStyle reads a window's style,
' clears the minimize and maximize box bits with SetBit, and writes the style back. It then
' removes Close from that window's system menu, redraws its menu bar and gives it focus.
' SetActiveW hands focus, activation and foreground status to one window.
Imports System.Runtime.InteropServices

Public Class UtiHWND

    <DllImport("user32.dll", EntryPoint:="FindWindow")> _
    Public Shared Function FindWindow(ByVal strClassName As String, ByVal strWindowName As String) As Integer
    End Function

    Public Declare Auto Function FindWindowEx Lib "user32.dll" (ByVal parentHandle As IntPtr, ByVal childAfter As IntPtr, ByVal lclassName As String, ByVal windowTitle As String) As IntPtr

    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" ( _
              ByVal hWnd As IntPtr, _
              ByVal nIndex As IntPtr _
    ) As Integer

    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" ( _
              ByVal hWnd As IntPtr, _
              ByVal nIndex As IntPtr, _
              ByVal dwNewLong As IntPtr _
    ) As Long

    Private Declare Function GetSystemMenu Lib "user32" ( _
              ByVal hWnd As IntPtr, _
              ByVal bRevert As IntPtr _
    ) As IntPtr

    Private Declare Function DeleteMenu Lib "user32" ( _
              ByVal hMenu As IntPtr, _
              ByVal nPosition As IntPtr, _
              ByVal wFlags As IntPtr _
    ) As Long

    Private Declare Function DrawMenuBar Lib "user32" ( _
              ByVal hWnd As IntPtr _
    ) As Long

    Private Declare Function SetFocus Lib "user32" ( _
              ByVal hWnd As IntPtr _
    ) As Long

    Private Declare Function LockWindowUpdate Lib "user32" ( _
              ByVal hWndLock As IntPtr _
    ) As Long

    ''' <summary>
    ''' Negative indexes that select the style word or the extended-style word in GetWindowLong and
    ''' SetWindowLong.
    ''' </summary>
    Const GWL_STYLE As Long = (-16)
    Const GWL_EXSTYLE As Long = (-20)

    Const WS_CAPTION As Long = &HC00000
    Const WS_SYSMENU As Long = &H80000
    Const WS_THICKFRAME As Long = &H40000
    Const WS_MINIMIZEBOX As Long = &H20000
    Const WS_MAXIMIZEBOX As Long = &H10000

    Const WS_EX_TOOLWINDOW As Long = &H80

    ''' <summary>
    ''' Command ID of the Close item. DeleteMenu with flags 0 looks the item up by this ID, not by
    ''' its position.
    ''' </summary>
    Const SC_CLOSE As Long = &HF060&

    Private Declare Function SetForegroundWindow Lib "user32" ( _
          ByVal hWnd As IntPtr _
    ) As Boolean

    Private Declare Function SetActiveWindow Lib "user32" ( _
          ByVal hWnd As IntPtr _
    ) As Long

    ''' <summary>
    ''' Focus, then active window, then foreground, in that order; the return values are ignored.
    ''' </summary>
    Public Shared Sub SetActiveW(ByVal lngHwnd As Long)
        SetFocus(lngHwnd)
        SetActiveWindow(lngHwnd)
        SetForegroundWindow(lngHwnd)
    End Sub

    Public Shared Sub SetStyle(ByVal lngHWnd As Long)
        Dim lngStyle As Long
        Dim lngSysMenu As Long

        lngStyle = GetWindowLong(lngHWnd, GWL_STYLE)

        ' A zero style means the read failed or the window has no style bits, so the window is
        ' left untouched.
        If (lngStyle = 0) Then
            'No style
        Else
            ' Example: style &HCF0000 minus &H20000 and &H10000 gives &HCC0000.
            SetBit(lngStyle, WS_MINIMIZEBOX, False)
            SetBit(lngStyle, WS_MAXIMIZEBOX, False)
            SetWindowLong(lngHWnd, GWL_STYLE, lngStyle)

            lngStyle = GetWindowLong(lngHWnd, GWL_EXSTYLE)
            ' With bRevert 0, the window's own copy of its system menu is returned, so the
            ' deletion affects only this window.
            lngSysMenu = GetSystemMenu(lngHWnd, 0)

            ' The menu bar is redrawn afterwards so the removed item disappears on screen.
            DeleteMenu(lngSysMenu, SC_CLOSE, 0)

            'Redraw the whole thingy
            DrawMenuBar(lngHWnd)

            SetFocus(lngHWnd)

        End If
    End Sub

    ''' <summary>
    ''' Takes lStyle by reference: sets the bits in lBit when bOn is True and clears them otherwise.
    ''' </summary>
    Private Shared Sub SetBit(ByRef lStyle As Long, _
                       ByVal lBit As Long, _
                       ByVal bOn As Boolean)

        If bOn Then
            lStyle = lStyle Or lBit
        Else
            lStyle = lStyle And Not (lBit)
        End If

    End Sub

End Class
