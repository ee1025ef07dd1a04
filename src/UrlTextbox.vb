' An address bar for a tool strip: a Panel hosts an image Label and a borderless TextBox inside a
' painted rounded border. Typing in the focused box calls GetSuggestions, which either collects
' matching history entries at once or starts a WebClient request whose completion handler mixes
' history with search terms. ShowSuggestions lists the results in a ContextMenuStrip below the
' bar. Up/Down store the chosen URL in Men.Text, and Enter, Tab and Escape read or clear it.
' Navigate is raised on Enter or on a menu click. FindText, FindList and Revert tie the typing,
' downloading and display steps together.
Imports System.Drawing.Drawing2D
Imports CSBrowser.Utilities
Imports System.Net

Class UrlTextbox : Inherits ToolStripControlHost
    Event Navigate(Url As String)
    Event ImageClicked()
    ''' <summary>
    ''' Each search-term suggestion's Url is this string with "{0}" replaced by the escaped term, so
    ''' it must be set before any web reply is handled.
    ''' </summary>
    Friend SearchUrl As String         '   搜索地址(不带%s)
    Friend SuggestVisited As Boolean = True  '   自动建议访问历史
    Friend SuggestSearch As Boolean = True  '   自动建议搜索建议
    Dim Path As GraphicsPath
    ''' <summary>
    ''' Fills the border path in Pnl_Paint, and is replaced each time BackColor is set.
    ''' </summary>
    Dim BackBrush As SolidBrush = Brushes.White
    Dim Focusing As Boolean         '   指示地址栏是否ReadFocus
    ''' <summary>
    ''' Escape restores this text, and GetSuggestions shows nothing while the box still holds it.
    ''' </summary>
    Dim Revert As String            '   用于恢复地址栏的原始文本
    Dim FindText As String          '   指示之前输入的文本
    ''' <summary>
    ''' Rebuilt on every GetSuggestions call, then filled by GetUrlSuggestions and the download
    ''' handler before ShowSuggestions reads it.
    ''' </summary>
    Dim FindList As List(Of AutoUrlItem)    '   指示建议列表
    ''' <summary>
    ''' VB field initializers run after MyBase.New, so Control here is the Panel passed to the base
    ''' constructor.
    ''' </summary>
    Private WithEvents Pnl As Panel = Control
    Private WithEvents Lbl As New Label
    Private WithEvents Txt As New TextBox
    Private WithEvents Men As New ContextMenuStrip
    Private WithEvents Web As New WebClient
    Overrides Property Text As String
        Get
            Return Txt.Text
        End Get
        Set
            Txt.Text = Value
            Revert = Value
            Men.Hide()
        End Set
    End Property
    Shadows Property BackColor As Color
        Get
            Return Txt.BackColor
        End Get
        Set
            Txt.BackColor = Value
            BackBrush = New SolidBrush(Value)
            Pnl.Invalidate()
        End Set
    End Property
    Private Sub GetSuggestions()
        ' The string comparison is true for any non-empty text, so empty text or the original text
        ' hides the menu.
        If Txt.Text > "" And Txt.Text <> Revert Then
            FindText = Txt.Text.ToLower
            FindList = New List(Of AutoUrlItem)
            If SuggestSearch Then
                ' When a request is already running, none is started. The running request's
                ' completion asks again for the current FindText when it was made for other text.
                If Not Web.IsBusy Then Web.DownloadStringAsync(
                    New Uri(String.Format(CSNavStrip.SuggestUrl, Instance.SuggestLanguage) & Uri.EscapeDataString(FindText)), FindText)
            Else
                ' Without web terms, history alone may fill all 8 slots.
                GetUrlSuggestions(8)
                ShowSuggestions()
            End If
        Else
            Men.Hide()
        End If
    End Sub     '   获取建议
    ''' <summary>
    ''' Entries already in FindList count toward Count, and matching is a substring test against the
    ''' lower-cased FindText.
    ''' </summary>
    Private Sub GetUrlSuggestions(Count As Integer)
        If SuggestVisited Then
            For Each Item In AutoUrlList
                If Item.Search.Contains(FindText) Then
                    If FindList.Count = Count Then Exit Sub
                    FindList.Add(Item)
                End If
            Next
        End If
    End Sub
    Property Image As Image
        Get
            Return Lbl.Image
        End Get
        Set
            Lbl.Image = Value
        End Set
    End Property
    Private Sub Lbl_Click(sender As Object, e As EventArgs) Handles Lbl.Click
        RaiseEvent ImageClicked()
    End Sub
    Private Sub Men_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles Men.ItemClicked
        ' The last line of the item text is the URL, with its "&" doubled for the menu.
        Txt.Text = e.ClickedItem.Text.Split(vbLf).Last.Replace("&&", "&")
        RaiseEvent Navigate(Txt.Text)
    End Sub     '   激活建议
    Sub New()
        MyBase.New(New Panel)
        ' With AutoSize off, the owner sets the size, and Pnl_Resize lays out the children from
        ' it.
        AutoSize = False
        Pnl.Dock = DockStyle.Fill
        Pnl.Padding = New Padding(2)
        Lbl.Size = New Size(24, 24)
        Lbl.Dock = DockStyle.Left
        Lbl.BackColor = Color.Transparent
        Txt.BorderStyle = BorderStyle.None
        Txt.TabStop = False
        Txt.AcceptsTab = True
        Men.Renderer = AutoRender
        Men.ImageScalingSize = New Size(24, 24)
        Men.AutoSize = True
        Pnl.SuspendLayout()
        Pnl.Controls.Add(Txt)
        Pnl.Controls.Add(Lbl)
        Pnl.ResumeLayout()
    End Sub
    Private Sub Pnl_Paint(sender As Object, e As PaintEventArgs) Handles Pnl.Paint
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        e.Graphics.FillPath(BackBrush, Path)
        e.Graphics.DrawPath(Pens.Gainsboro, Path)
    End Sub
    Private Sub Pnl_Resize(sender As Object, e As EventArgs) Handles Pnl.Resize
        ' With the panel 300 wide and the label 24 wide, the box is 260 wide and starts at x 32,
        ' leaving 8 pixels on each side.
        Txt.Size = New Size(Pnl.Size.Width - Lbl.Width - 16, Txt.Height)
        Txt.Location = New Point(Lbl.Width + 8, (Pnl.Size.Height - Txt.Height) / 2)
        ' The border path is rebuilt to the new size, because Pnl_Paint both fills and strokes it.
        Path = BorderPath(Pnl.Size)
        ' Equal minimum and maximum fix the menu's width to the bar, less 2 pixels.
        Men.MinimumSize = New Size(Pnl.Width - 2, 0)
        Men.MaximumSize = Men.MinimumSize
        ' An open menu would now sit at a stale position, so it is hidden.
        Men.Hide()
        Pnl.Invalidate()
    End Sub
    Private Sub SelectMenu(key As Keys)
        If Men.Visible Then
            Dim Index, Last As Integer
            ' With 3 items and item 2 selected, Down wraps to 0, and Up from item 0 goes to 2.
            Last = Men.Items.Count - 1
            ' When no item is selected, the loop leaves Index one past the end. Down then wraps to the
            ' first item and Up goes to the last.
            For Index = 0 To Last
                If Men.Items(Index).Selected Then Exit For
            Next
            If key = Keys.Down Then
                If Index >= Last Then
                    Index = 0
                Else
                    Index += 1
                End If
            ElseIf key = Keys.Up Then
                If Index > 0 Then
                    Index -= 1
                Else
                    Index = Last
                End If
            End If
            Men.Items(Index).Select()
            ' Men.Text holds the plain URL of the highlighted item, and Enter and Tab copy it into
            ' the box.
            Men.Text = Men.Items(Index).Text.Split(vbLf).Last.Replace("&&", "&")
        End If
    End Sub     '   切换自动完成
    Private Sub ShowSuggestions()
        If FindList.Count Then
            Men.SuspendLayout()
            Men.Items.Clear()
            For Each Item In FindList
                ' The title and URL sit on two lines, and "&" is doubled so the menu shows it
                ' rather than treating it as a mnemonic.
                Dim MenuItem As New ToolStripMenuItem($"{Item.Title}{vbLf}{Item.Url}".Replace("&", "&&"), Item.Icon)
                With MenuItem
                    .AutoSize = False
                    ' A height of 48 leaves room for both text lines beside the 24-pixel icon.
                    .Size = New Size(Men.Width - 1, 48)
                    Men.Items.Add(MenuItem)
                End With
            Next
            ' Cleared so Enter and Tab use the typed text until an arrow key picks an item.
            Men.Text = ""
            Men.ResumeLayout()
            ' The menu is shown without activation, so the TextBox keeps focus and keeps receiving
            ' keystrokes. It is then moved just below the panel.
            ShowWindow(Men.Handle, ShowWindowCommands.ShowNA)
            Men.Location = Pnl.PointToScreen(New Point(0, Pnl.Height))
        Else
            Men.Hide()
        End If
    End Sub     '   显示自动完成
    Private Sub Txt_FontChanged(sender As Object, e As EventArgs) Handles Txt.FontChanged
        Men.Font = Txt.Font
    End Sub     '   同步菜单字体
    Private Sub Txt_GotFocus(sender As Object, e As EventArgs) Handles Txt.GotFocus
        Txt.SelectAll()
        ' The flag lets the next mouse down reselect everything, because that click would
        ' otherwise place the caret.
        Focusing = True
    End Sub     '   激活文本框后全选
    Private Sub Txt_KeyDown(sender As Object, e As KeyEventArgs) Handles Txt.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                ' A suggestion highlighted with the arrows replaces the typed text before Navigate
                ' is raised.
                If Men.Text > "" Then
                    Txt.Text = Men.Text
                    Men.Hide()
                End If
                RaiseEvent Navigate(Txt.Text)
                e.SuppressKeyPress = True
            Case Keys.Escape
                Txt.Text = Revert
                Txt.SelectAll()
                Men.Hide()
                e.SuppressKeyPress = True
            Case Keys.Tab
                ' Tab completes the text from the highlighted suggestion but does not navigate.
                If Men.Text > "" Then
                    Txt.Text = Men.Text
                    Txt.SelectAll()
                    Men.Hide()
                End If
                e.SuppressKeyPress = True
            Case Keys.Up, Keys.Down
                SelectMenu(e.KeyCode)
                e.SuppressKeyPress = True
        End Select
    End Sub
    Private Sub Txt_LostFocus(sender As Object, e As EventArgs) Handles Txt.LostFocus
        Men.Hide()
    End Sub
    Private Sub Txt_MouseDown(sender As Object, e As MouseEventArgs) Handles Txt.MouseDown
        If Focusing Then
            Focusing = False
            Txt.SelectAll()
        End If
    End Sub     '   解决点击文本框时取消全选的问题
    Private Sub Txt_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles Txt.PreviewKeyDown
        ' Tab and Escape are marked as input keys so Txt_KeyDown receives them instead of the form
        ' handling them.
        e.IsInputKey = e.KeyCode = Keys.Tab Or e.KeyCode = Keys.Escape
    End Sub
    Private Sub Txt_TextChanged(sender As Object, e As EventArgs) Handles Txt.TextChanged
        ' Only edits made while the box has focus fetch suggestions, so text set through the Text
        ' property does not.
        If Txt.Focused Then GetSuggestions()
    End Sub     '   获取自动完成建议
    ''' <summary>
    ''' A download that failed or was cancelled gives no terms, so history alone fills the list. The
    ''' empty Catch lets ShowSuggestions run with whatever FindList already holds.
    ''' </summary>
    Private Sub Web_DownloadStringCompleted(sender As Object, e As DownloadStringCompletedEventArgs) Handles Web.DownloadStringCompleted
        ' UserState holds the FindText the request was made for. A reply for older text is
        ' dropped, and a new request is started for the current text.
        If CStr(e.UserState) <> FindText Then GetSuggestions() : Return
        Try
            ' The reply is wrapped in an object under "words". In a reply such as
            ' ["ab",["abc","abd"]], element 1 is the list of terms.
            Dim Reply = If(e.Error Is Nothing AndAlso Not e.Cancelled, FromJson($"{{words:{e.Result}}}"), Nothing)
            If Reply Is Nothing Then
                GetUrlSuggestions(8)
            Else
                ' History is capped at 5 here, so terms fill the rest up to 8. With 2 history
                ' matches, up to 6 terms are added.
                GetUrlSuggestions(5)
                For Each Item As String In Reply("words")(1)
                    If FindList.Count = 8 Then Exit For
                    Dim Suggestion As New AutoUrlItem
                    With Suggestion
                        .Title = Item
                        .Url = SearchUrl.Replace("{0}", Uri.EscapeDataString(Item))
                        .Icon = My.Resources.search_24
                    End With
                    FindList.Add(Suggestion)
                Next
            End If
        Catch
        End Try
        ShowSuggestions()
    End Sub
End Class
