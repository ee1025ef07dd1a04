' Gives direct control over a combo box's drop-down list window: the constructor asks
' GetComboBoxInfo for that window's handle, and Show and Hide open or close that window.
Imports System.Runtime.InteropServices

Friend Class ComboList
    Inherits ComboBox

    Private Info As COMBOBOXINFO
    Sub New
        Info.cbSize = Marshal.SizeOf(Info)
        GetComboBoxInfo(Me.Handle, Info)
    End Sub

    Public Shadows Sub Show()
        ShowWindow(Info.hwndList, ShowWindowCommands.Normal)
        Focus()
    End Sub

    Public Shadows Sub Hide()
        ShowWindow(Info.hwndList, ShowWindowCommands.Hide)
    End Sub


    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Return MyBase.CreateParams
        End Get
    End Property
End Class
