' Turns a ToolStrip into a browser tab bar in which each CSTabButton carries a CEFView, and an
' AddButton kept as the last item marks where new tabs are inserted. NewTab raises
' BrowserRequested before inserting a tab, and SetActive records the single active tab, brings its
' browser to the front and points a sibling CSNavStrip at it. Adding, removing or resizing items
' re-runs ResizeTabs, whose total tab width the Paint handler uses to place the bottom divider.
' Changing any appearance property raises TabColorChanged.
Imports CefSharp
Partial Public Class CSTabStrip
    Inherits ToolStrip

    ''' <summary>
    ''' Current tab or Nothing; only SetActive writes it.
    ''' </summary>
    Private _ActiveTab As CSTabButton

    Public ReadOnly Property ActiveTab() As CSTabButton
        Get
            Return Me._ActiveTab
        End Get
    End Property

    Private WithEvents AddBtn As New AddButton
    Public ReadOnly Property ActiveIndex() As Integer
        Get
            ' Gives -1 when no tab is active.
            Return Items.IndexOf(_ActiveTab)
        End Get
    End Property


    Public Event TabColorChanged()
    Public Event TabChanged(Tab As CSTabButton)
    Public Event TabClosed(Tab As CSTabButton)
    ''' <summary>
    ''' Handlers get the new tab and can supply its browser through the ByRef argument before the
    ''' tab joins the strip.
    ''' </summary>
    Public Event BrowserRequested(Tab As CSTabButton, ByRef NewBrowser As CEFView)
    Public Event BrowserActivated(Browser As CEFView)
    ''' <summary>
    ''' Handlers may hand back a browser; GetBrowser opens a new tab when it stays Nothing.
    ''' </summary>
    Public Event WindowRequested(ByRef NewBrowser As CEFView)

    Private Sub AddBtn_Click(sender As Object, e As EventArgs) Handles AddBtn.Click
        NewTab(True).Web.Navigate("about:tab")
    End Sub

    Public Sub CloseAllTabs()
        ' Stops at one item so the AddButton survives. The loop relies on disposing a tab removing
        ' it from Items, otherwise Items(0) would never change.
        While Items.Count > 1
            DisposeTab(Items(0))
        End While
        SetActive(Nothing)
        Refresh()
    End Sub

    Public Sub CloseTab(Tab As CSTabButton)
        If Tab.Active Then
            ' Count includes the AddButton, so more than 2 means another tab remains.
            If Items.Count > 2 Then
                ' Set the TAB item to the right to active
                Dim Index = Items.IndexOf(Tab) + 1
                ' With tabs A, B, C and the AddButton (Count 4), closing C gives Index 3, the
                ' AddButton, so it drops to 1 and B becomes active. Closing A picks B at index 1.
                ' TabItems indices match Items because every tab precedes the AddButton.
                If Index = Items.Count - 1 Then
                    Index -= 2
                End If
                TabItems(Index).Active = True
            Else
                SetActive(Nothing)
            End If
        End If
        ' A replacement is activated before TabClosed fires for the closed tab.
        DisposeTab(Tab)
    End Sub

    Public Sub CreateTab(Active As Boolean, ByRef Browser As CEFView)
        Browser = NewTab(Active).Web
    End Sub

    Public Sub CreateTab(Url As String, Active As Boolean)
        NewTab(Active).Web.Navigate(Url)
    End Sub

    Private Sub CSTabStrip_ItemAdded(sender As Object, e As ToolStripItemEventArgs) Handles Me.ItemAdded
        ResizeTabs()
    End Sub

    Private Sub CSTabStrip_ItemRemoved(sender As Object, e As ToolStripItemEventArgs) Handles Me.ItemRemoved
        ResizeTabs()
    End Sub

    Private Sub CSTabStrip_ParentChanged(sender As Object, e As EventArgs) Handles Me.ParentChanged
        Dim Host = Me.FindForm()
        ' 240 is also the widest a tab can get in ResizeTabs.
        If Host IsNot Nothing Then Host.MinimumSize = New Size(240, 0)
    End Sub

    Private Sub CSTabStrip_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ResizeTabs()
    End Sub

    Private Sub DisposeTab(Tab As CSTabButton)
        ' Raised before disposal, so handlers still see the tab and its browser.
        RaiseEvent TabClosed(Tab)
        Tab.Dispose()
    End Sub

    Friend Sub DOMActivated(Browser As CEFView)
        RaiseEvent BrowserActivated(Browser)
    End Sub

    Friend Sub GetBrowser(ByRef Browser As CEFView)
        RaiseEvent WindowRequested(Browser)
        If Browser Is Nothing Then
            CreateTab(True, Browser)
        End If
    End Sub

    Public Sub NavigateTab(Url As String)
        If ActiveTab Is Nothing Then
            CreateTab(Url, True)
        Else
            ActiveTab.Web.Navigate(Url)
        End If
    End Sub

    Private ReadOnly Property NavView() As CSNavStrip
        Get
            Try
                ' First throws when no CSNavStrip is a sibling, and a Nothing Parent throws as
                ' well; both cases end in the Catch.
                Return Me.Parent.Controls.OfType(Of CSNavStrip).First
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.Renderer = ViewRenderer.ViewRender
        AddBtn.Margin = New Padding(4, 4, 0, 4)
        ' The AddButton must stay the last item; NewTab inserts before it and ResizeTabs leaves it
        ' out of the count.
        Items.Add(AddBtn)
    End Sub

    Private Function NewTab(Active As Boolean) As CSTabButton
        Dim Tab = New CSTabButton
        Tab.Text = "New Tab"
        RaiseEvent BrowserRequested(Tab, Tab.Web)
        ' Inserting fires ItemAdded, so the tabs are resized before activation.
        Items.Insert(Items.Count - 1, Tab)
        Tab.Active = Active
        Return Tab
    End Function

    Private Sub ResizeTabs()
        SuspendLayout()
        Dim tabCount As Integer = Me.Items.Count - 1
        ' tabCount leaves out the AddButton. With Width 500 and 3 tabs, 446 / 3 ≈ 148.67, which
        ' becomes 149 when stored in Tab.Width. With Width 800 the 248.67 is capped at 240. With
        ' no tabs the Double division gives infinity and Min returns 240.
        Dim newWidth = Math.Min((Me.Width - 54) / tabCount, 240)
        For Each Tab As CSTabButton In Me.Items.OfType(Of CSTabButton)
            Tab.Width = newWidth
        Next
        ' Uses the unrounded width, so 148.67 × 3 gives 446 although the three tabs are 149 wide
        ' each.
        TabsWidth = newWidth * tabCount
        ResumeLayout()
    End Sub

    Public Sub SetActive(Tab As CSTabButton)
        If Tab IsNot Nothing Then Tab.Web.BringToFront()
        ' Skipped when the same tab is chosen again, so it is not switched off.
        If _ActiveTab IsNot Nothing AndAlso _ActiveTab IsNot Tab Then _ActiveTab.Active = False
        If NavView IsNot Nothing Then
            If Tab Is Nothing Then
                NavView.SetBrowser(Nothing)
            Else
                NavView.SetBrowser(Tab.Web)
            End If
        End If
        _ActiveTab = Tab
        RaiseEvent TabChanged(Tab)
    End Sub

    Private _TabActiveColor As Color = Color.WhiteSmoke
    Public Property TabActiveColor As Color
        Get
            Return _TabActiveColor
        End Get
        Set(value As Color)
            _TabActiveColor = value
            BorderBrush = New SolidBrush(value)
            RaiseEvent TabColorChanged()
        End Set
    End Property

    Private _TabBackColor As Color = Color.Silver
    Public Property TabBackColor As Color
        Get
            Return _TabBackColor
        End Get
        Set(value As Color)
            _TabBackColor = value
            RaiseEvent TabColorChanged()
        End Set
    End Property

    Private _TabBorderColor As Color = Color.Gainsboro
    Public Property TabBorderColor As Color
        Get
            Return _TabBorderColor
        End Get
        Set(value As Color)
            _TabBorderColor = value
            ' Replaces the pen that Paint uses for the divider.
            DividerPen = New Pen(value)
            RaiseEvent TabColorChanged()
        End Set
    End Property

    Private _TabCornerRadius As Integer = 2
    Public Property TabCornerRadius As Integer
        Get
            Return _TabCornerRadius
        End Get
        Set(value As Integer)
            _TabCornerRadius = value
            RaiseEvent TabColorChanged()
        End Set
    End Property

    Private _TabHoverColor As Color = Color.Gainsboro
    Public Property TabHoverColor As Color
        Get
            Return _TabHoverColor
        End Get
        Set(value As Color)
            _TabHoverColor = value
            RaiseEvent TabColorChanged()
        End Set
    End Property

    Public ReadOnly Property TabItems As IEnumerable(Of CSTabButton)
        Get
            Return Me.Items.OfType(Of CSTabButton)
        End Get
    End Property

    Private DividerPen As New Pen(Color.Gainsboro)
    Private BorderBrush As Brush
    Private TabsWidth As Integer
    Private Sub TabStrip_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Dim Divider = Me.Height - 1
        ' The divider is drawn left of the padding and right of the tabs, leaving a gap under the
        ' tab area.
        e.Graphics.DrawLine(DividerPen, 0, Divider, Me.Padding.Left + 1, Divider)
        e.Graphics.DrawLine(DividerPen, TabsWidth, Divider, Me.Width, Divider)
    End Sub
End Class
