' Stand-in for user32/gdi32: the window calls the library makes (ShowWindow, SetWindowPos, SetClassLong, CreateRoundRectRgn),
' done through WinForms and System.Drawing, since user32 and gdi32 don't exist under Mono. Compiled into CSBrowser.
Imports System.Drawing.Drawing2D

Friend Module Win32

    ''' <summary>The values of user32's SW_ constants.</summary>
    Friend Enum ShowWindowCommands
        Hide = 0
        Normal = 1
        ShowNoActivate = 4
        Show = 5
        ShowNA = 8
    End Enum

    ''' <summary>Shows or hides the control that owns the handle; returns whether it was visible before.</summary>
    Friend Function ShowWindow(hWnd As IntPtr, nCmdShow As ShowWindowCommands) As Boolean
        Dim Window = Control.FromHandle(hWnd)
        ShowWindow = Window.Visible
        Window.Visible = nCmdShow <> ShowWindowCommands.Hide
    End Function

    ''' <summary>
    ''' Moves (unless SWP_NOMOVE, 2) and sizes (unless SWP_NOSIZE, 1, or a negative size, which callers use to keep it) the
    ''' control; hWndInsertAfter -1 (HWND_TOPMOST) makes a form topmost. Activation flags have no effect here.
    ''' </summary>
    Friend Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As Integer, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As Integer) As Boolean
        Dim Window = Control.FromHandle(hWnd)
        If (uFlags And 2) = 0 Then Window.Location = New Point(X, Y)
        If (uFlags And 1) = 0 And cx >= 0 And cy >= 0 Then Window.Size = New Size(cx, cy)
        If hWndInsertAfter = -1 AndAlso TypeOf Window Is Form Then CType(Window, Form).TopMost = True
        Return True
    End Function

    ''' <summary>
    ''' The callers set the CS_DROPSHADOW class style; X11 windows have no class styles and WinForms no drop shadow, so
    ''' this changes nothing and returns 0 (no previous value).
    ''' </summary>
    Friend Function SetClassLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' A rectangle from (x1, y1) to (x2, y2) with corners of cx by cy ellipses, as a region handle that Region.FromHrgn
    ''' takes (under Mono, GetHrgn hands over a copy of the region, so disposing this one leaves the handle valid).
    ''' </summary>
    Friend Function CreateRoundRectRgn(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, cx As Integer, cy As Integer) As IntPtr
        Dim Path As New GraphicsPath
        Path.AddArc(x1, y1, cx, cy, 180, 90)
        Path.AddArc(x2 - cx, y1, cx, cy, 270, 90)
        Path.AddArc(x2 - cx, y2 - cy, cx, cy, 0, 90)
        Path.AddArc(x1, y2 - cy, cx, cy, 90, 90)
        Using Rgn As New Region(Path), Canvas As New Bitmap(1, 1), G = Graphics.FromImage(Canvas)
            Return Rgn.GetHrgn(G)
        End Using
    End Function
End Module
