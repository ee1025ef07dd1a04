''' <summary>
''' A tab for a custom tool strip: a flat button with a close label docked at its right, tied to one
''' browser view. Browser events set the caption and icon, button mouse events activate the tab and
''' start a drag, and a click on the label asks the owning strip to close it. Colours, corner radius
''' and pens are copied from the strip by TabColorChanged, which runs when the owner changes and
''' whenever the strip raises TabColorChanged. Btn_Resize rebuilds the paths and region that
''' Btn_Paint draws, so painting needs both pens and paths in place.
''' </summary>
Public Class CSTabButton
	Inherits ToolStripControlHost

	Private Property ActiveColor As Color
	Private Property HoverColor As Color
	Private Property BackColor As Color
	Private Property BorderColor As Color
	Private Property BorderRadius As Integer = 5
	Private BorderPath As Drawing2D.GraphicsPath
	Private SmoothPath As Drawing2D.GraphicsPath
	Private BorderPen As Pen
	Private SmoothPen As Pen

	''' <summary>
	''' Button-relative X where the mouse went down; Btn_MouseMove compares against it to tell a
	''' click from a drag.
	''' </summary>
	Private DragX As Integer
	Private _Text As String
	Private _Active As Boolean
	Friend WithEvents Web As CEFView
	Private WithEvents Btn As ButtonEx
	Private WithEvents Lbl As Label

	''' <summary>
	''' Setting True tells the owning strip and closes the auto dialog even if the tab was already
	''' active; setting False only recolours.
	''' </summary>
	Public Property Active As Boolean
		Get
			Return _Active
		End Get
		Set(value As Boolean)
			_Active = value
			If value Then
				Owner.SetActive(Me)
				Instance.InstanceAuto.CloseAutoDlg()
			End If
			SetBackColor()
		End Set
	End Property
	''' <summary>
	''' Subscribes to the strip's colour changes and applies the current values at once.
	''' </summary>
	Private Sub CSTabButton_OwnerChanged(sender As Object, e As EventArgs) Handles Me.OwnerChanged
		If Owner IsNot Nothing Then
			AddHandler Owner.TabColorChanged, AddressOf TabColorChanged
			TabColorChanged()
		End If
	End Sub
	Public ReadOnly Property Browser As CEFView
		Get
			Return Web
		End Get
	End Property
	Private Sub Btn_MouseDown(sender As Object, e As MouseEventArgs) Handles Btn.MouseDown
		' An inactive tab is activated on mouse down, before the drag start is recorded.
		If Not _Active Then
			Active = True
		End If
		DragX = e.X
	End Sub
	Private Sub Btn_MouseMove(sender As Object, e As MouseEventArgs) Handles Btn.MouseMove
		' The drag starts only with the left button held and more than 5 pixels of sideways
		' movement: with DragX 100, X 106 starts it, while 95 to 105 does not.
		If e.Button = MouseButtons.Left And ((DragX - 5) > e.X Or (DragX + 5) < e.X) Then
			Drag.Offset = e.X
			Drag.Owner = Btn.FindForm
			Drag.TabStrip = Owner
			Drag.Size = Btn.Size
			' The button is drawn into Drag's background so the floating window looks like the
			' tab, and Offset keeps the cursor at the same point on it.
			Drag.BackgroundImage = New Bitmap(Btn.Width, Btn.Height)
			Btn.DrawToBitmap(Drag.BackgroundImage, Btn.ClientRectangle)
			Drag.Location = Btn.PointToScreen(New Point(0, 0))
			Drag.Show()
			Dim obj As New DataObject
			' The drag data carries this tab object itself.
			obj.SetData(Me)
			Btn.DoDragDrop(obj, DragDropEffects.Move)
		End If
	End Sub
	Private Sub Btn_Paint(sender As Object, e As PaintEventArgs) Handles Btn.Paint
		e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
		e.Graphics.DrawPath(SmoothPen, SmoothPath)
		e.Graphics.DrawPath(BorderPen, BorderPath)
	End Sub
	''' <summary>
	''' Paths are rebuilt from the host's Size, and the old ones are disposed first because this
	''' runs on every resize.
	''' </summary>
	Private Sub Btn_Resize(sender As Object, e As EventArgs) Handles Btn.Resize
		TruncateText()
		BorderPath?.Dispose()
		SmoothPath?.Dispose()
		BorderPath = Utilities.TabPath(Size, BorderRadius + 1)
		' The clip region is one pixel larger with a tighter radius than the border path. Paint
		' draws it in the strip's back colour first, then the border over it, to soften the
		' clipped edge. The radius stays at least 1: an arc of size 0 is invalid.
		SmoothPath = Utilities.TabPath(New Size(Size.Width + 1, Size.Height + 1), Math.Max(BorderRadius - 2, 1))
		' The region is made from a closed copy: Mono's GDI+ fills no area for an open figure.
		Dim Shape = CType(SmoothPath.Clone(), Drawing2D.GraphicsPath)
		Shape.CloseFigure()
		' The old region is disposed only after the new one is assigned, so the button never holds
		' a disposed region.
		Dim OldRegion = Btn.Region
		Btn.Region = New Region(Shape)
		OldRegion?.Dispose()
		Shape.Dispose()
	End Sub
	Private Sub Lbl_Click(sender As Object, e As EventArgs) Handles Lbl.Click
		Owner.CloseTab(Me)
		Instance.InstanceAuto.CloseAutoDlg()
	End Sub
	Private Sub Lbl_MouseEnter(sender As Object, e As EventArgs) Handles Lbl.MouseEnter
		' The label is a child control, so the button's own hover colour no longer applies; the
		' back colour is set by hand instead.
		Lbl.Image = My.Resources.cross_b
		If Active Then
			Btn.BackColor = ActiveColor
		Else
			Btn.BackColor = HoverColor
		End If
	End Sub
	Private Sub Lbl_MouseLeave(sender As Object, e As EventArgs) Handles Lbl.MouseLeave
		Lbl.Image = My.Resources.cross_g
		If Active Then
			Btn.BackColor = ActiveColor
		Else
			Btn.BackColor = BackColor
		End If
	End Sub

	Friend Sub New()
		MyBase.New(New ButtonEx)
		' Control is the ButtonEx passed to the base constructor.
		Btn = Control
		Lbl = New Label

		Padding = New Padding(0)
		' The negative right margin makes neighbouring tabs overlap slightly.
		Margin = New Padding(2, 2, -3, 0)
		Size = New Size(240, 32)

		Btn.FlatStyle = FlatStyle.Flat
		Btn.FlatAppearance.BorderSize = 0
		' The wide right padding keeps the caption clear of the docked close label.
		Btn.Padding = New Padding(2, 2, 16, 2)
		Btn.Image = My.Resources.Internet
		Btn.ImageAlign = ContentAlignment.MiddleLeft
		Btn.TextAlign = ContentAlignment.MiddleLeft
		Btn.TextImageRelation = TextImageRelation.ImageBeforeText
		Btn.AllowDrop = True
		Text = ""

		Lbl.Width = 20
		Lbl.Padding = New Padding(0, 2, 0, 2)
		Lbl.FlatStyle = FlatStyle.Flat
		Lbl.Image = My.Resources.cross_g
		Lbl.ImageAlign = ContentAlignment.MiddleRight
		Lbl.BackColor = Color.Transparent
		Lbl.Dock = DockStyle.Right
		Btn.Controls.Add(Lbl)
	End Sub

	''' <summary>
	''' Shadows the base Owner as a CSTabStrip; it is Nothing while the tab is on no strip.
	''' </summary>
	Private ReadOnly Property Owner As CSTabStrip
		Get
			Return MyBase.Owner
		End Get
	End Property
	Private Sub SetBackColor()
		If _Active Then
			Btn.ForeColor = Owner.ForeColor
			Btn.BackColor = ActiveColor
			Btn.FlatAppearance.MouseOverBackColor = ActiveColor
			Btn.FlatAppearance.MouseDownBackColor = ActiveColor
		Else
			' Inactive tabs get gray text, but pressing any tab shows the active colour.
			Btn.ForeColor = Color.Gray
			Btn.BackColor = BackColor
			Btn.FlatAppearance.MouseOverBackColor = HoverColor
			Btn.FlatAppearance.MouseDownBackColor = ActiveColor
		End If
	End Sub
	Private Sub TabButton_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
		' The browser is taken out of its container before being disposed.
		If Web.Parent IsNot Nothing Then Web.Parent.Controls.Remove(Web)
		Web.Dispose()
		Lbl.Dispose()
	End Sub

	Private Sub TabColorChanged()
		' A closed tab has no owner but keeps its handler on the strip.
		If Owner Is Nothing Then Return
		BackColor = Owner.TabBackColor
		HoverColor = Owner.TabHoverColor
		ActiveColor = Owner.TabActiveColor
		BorderRadius = Owner.TabCornerRadius
		' The old pens are disposed because this runs on every colour change.
		BorderPen?.Dispose()
		SmoothPen?.Dispose()
		BorderPen = New Pen(Owner.TabBorderColor, 1)
		SmoothPen = New Pen(Owner.BackColor, 1)
		SetBackColor()
	End Sub
	Public Overrides Property Text As String
		Get
			Return _Text
		End Get
		Set(value As String)
			_Text = value
			TruncateText()
		End Set
	End Property
	Private Sub TruncateText()
		' An empty or Nothing caption leaves the button text untouched. Characters are added to a
		' leading space until the measured width passes the button width minus 60; at 240 wide the
		' limit is 180 pixels. The width is checked before each character is added, so the last
		' character added can push the text past the limit.
		If Not Btn.IsDisposed And _Text > "" Then
			Dim dispw = Btn.Width - 60
			Dim temp As String = " "
			Using G = Btn.CreateGraphics
				For Each c In _Text
					If G.MeasureString(temp, Btn.Font).Width > dispw Then Exit For
					temp &= c
				Next
				Btn.Text = temp
			End Using
		End If
	End Sub

	Private Sub Web_Activated() Handles Web.Activated
		Active = True
	End Sub
	Private Sub Web_AddressChanged(sender As Object, Address As String) Handles Web.AddressChanged
		Text = Address
	End Sub
	Private Sub Web_BeforeNavigate(sender As DOMBase, ByVal Url As String, ByRef Cancel As Boolean) Handles Web.BeforeNavigate
		' The loader icon stays until a favicon arrives, and "Loading..." stays until a title or
		' the loading URL replaces it.
		Btn.Image = My.Resources.loader
		Text = "Loading..."
	End Sub
	Private Sub Web_DocumentLoading(sender As DOMBase, e As Utilities.WindowLoadingArgs) Handles Web.DocumentLoading
		' The URL is shown only if no title has replaced the placeholder yet.
		If Text = "Loading..." Then Text = e.Url
	End Sub
	Private Sub Web_DOMActivated(Browser As CEFView) Handles Web.DOMActivated
		Owner.DOMActivated(Browser)
	End Sub
	Private Sub Web_FaviconChanged() Handles Web.FaviconChanged
		Btn.Image = Web.Favicon
	End Sub
	Private Sub Web_NewWindowRequested(Url As String, Target As String, ByRef NewBrowser As CEFView, ByRef Cancel As Boolean) Handles Web.NewWindowRequested
		' The strip supplies the new browser through the ByRef argument; Cancel is left as it is.
		Owner.GetBrowser(NewBrowser)
	End Sub
	Private Sub Web_TitleChanged(Browser As CEFView, Title As String) Handles Web.TitleChanged
		Text = Title
	End Sub
End Class
''' <summary>
''' A button that never draws focus cues and never shows itself as the default button.
''' </summary>
Class ButtonEx
	Inherits Button
	Protected Overrides ReadOnly Property ShowFocusCues As Boolean
		Get
			Return False
		End Get
	End Property
	Public Overrides Sub NotifyDefault(value As Boolean)
		MyBase.NotifyDefault(False)
	End Sub
End Class
