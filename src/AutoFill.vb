''' <summary>
''' Offers saved logins for the page or for an authentication dialog, and learns new ones. Focus
''' events on the browser's document hook each qualifying input, gather the entries for its domain
''' and field name, and list them in AutoMenu filtered by what is typed. Hovering or arrowing
''' previews an entry in the focused field, a click fills both fields, and Escape or leaving the
''' menu puts back the values saved in Revert. The login being typed collects in Current; when the
''' next document completes at another address, a dialog offers to save it, or to update the stored
''' entry if only its password differs. In auth mode the same menu serves the dialog's user and
''' password boxes, keyed by Host, with Box in place of Elm.
''' </summary>
Public Class AutoFill

  Public AutoList As New List(Of AutoFillItem)
  Public WithEvents AutoMenu As New ContextMenuStrip
  Private Matching As New List(Of AutoFillItem)
  ''' <summary>
  ''' Current collects the login being entered on this document; Revert holds the form's values from
  ''' before a preview so they can be put back.
  ''' </summary>
  Private Current, Revert As AutoFillItem
  ''' <summary>
  ''' Set before a value is written from code so that the resulting input or TextChanged event does
  ''' not refilter the menu; each of those handlers clears it again.
  ''' </summary>
  Private IgnoreInput As Boolean
  Private LastAddress As String
  Private WithEvents Web As CEFView
  Private WithEvents Doc As CSDocument
  Private WithEvents Elm As CSInput
  Private Host As String, AuthMode As Boolean, KeyDown As Boolean
  Private Detaching, Reattach, Filling As Boolean, Refill As Object()
  Private WithEvents Box As TextBox

  Private ReadOnly Property AutoDlg() As AutoFillDlg
    Get
      ' Static makes one dialog per AutoFill instance, created on first use and then reused; it
      ' is made again once disposed, as it is when the form that owned it closes.
      Static adlg As New AutoFillDlg
      If adlg.IsDisposed Then adlg = New AutoFillDlg
      Return adlg
    End Get
  End Property

  ''' <summary>
  ''' Type and name are cached on the element when it is hooked, and later reads go to Cache instead
  ''' of asking the page.
  ''' </summary>
  Private Sub AddElementHandler(Target As CSHTMLElement)
    If Target IsNot Nothing Then
      Elm = Target
      Elm.Cache.Clear()
      Elm.Cache.Add("Type", Elm.type)
      Elm.Cache.Add("Name", Elm.name)
      Elm.AddEventHandler("input", False)
      Elm.AddEventHandler("mousedown", False)
      Elm.AddEventHandler("keydown", False)
    End If
  End Sub

  ''' <summary>
  ''' Tag carries the entry so that a click, a hover or an arrow key can fill from it; the text-only
  ''' overload leaves Tag empty, which the click handler ignores.
  ''' </summary>
  Private Sub AddMenu(Item As AutoFillItem)
    Dim menu = AutoMenu.Items.Add(ToMenu(Item))
    menu.Tag = Item
    AddHandler menu.MouseHover, AddressOf MouseHover
  End Sub

  Private Sub AddMenu(Text As String)
    Dim menu = AutoMenu.Items.Add(Text)
    AddHandler menu.MouseHover, AddressOf MouseHover
  End Sub

  Friend Sub AttachActiveDocument()
    ' While a detach waits on its scripts, messages pump: an attach that comes then is made once
    ' the detach is done, which would otherwise remove the handlers of the same keys again.
    If Detaching Then Reattach = True : Return
    If Web.document IsNot Nothing Then
      Doc = Web.document
      Doc.AddEventHandler("focusin", False)
      Doc.AddEventHandler("focusout", False)
      Current = Nothing
      ' Each document starts a fresh Current with only its domain set, and LastAddress lets
      ' DocumentComplete tell whether the page changed.
      Current.Domain = Locals.Domain(Web.Address)
      LastAddress = Web.Address
      AttachElement(Doc.activeElement)
    End If
  End Sub

  Friend Sub AttachAuthDlg(Dlg As AuthDlg)
    AuthMode = True
    Host = Dlg.Host
    AddHandler Dlg.TxtUser.GotFocus, AddressOf Box_GotFocus
    AddHandler Dlg.TxtPass.GotFocus, AddressOf Box_GotFocus
  End Sub

  Public Sub AttachBrowser(Browser As DOMBase)
    ' Web is kept while the page loads too, so that its DocumentComplete attaches the document.
    Web = Browser
    If Not Browser.IsLoading AndAlso Browser.window IsNot Nothing Then AttachActiveDocument()
  End Sub

  Friend Sub AttachElement(Elem As CSHTMLElement)
    ' For a login field, record what it holds and gather its entries; if it is empty, snapshot the
    ' form's values and show every entry.
    If GetValidElement(Elem) Then
      GetCurrentInput()
      GetMatchingItems()
      If Elm.value = "" Then
        GetRevertInput()
        FilterAutoList("")
      End If
    End If
  End Sub

  Private Sub AutoMenu_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles AutoMenu.ItemClicked
    If e.ClickedItem.Tag IsNot Nothing Then
      SetInputValues(CType(e.ClickedItem.Tag, AutoFillItem), True)
    End If
  End Sub

  Private Sub AutoMenu_MouseLeave(sender As Object, e As EventArgs) Handles AutoMenu.MouseLeave
    If Not AuthMode And AutoMenu.Visible Then RevertInputValues()
  End Sub

  Private Sub AutoMenu_MouseMove(sender As Object, e As MouseEventArgs) Handles AutoMenu.MouseMove
    ' With the mouse captured (see Box_MouseUp), moves outside the menu still arrive here; while a
    ' key is held they are ignored so an arrow choice is not undone.
    If AuthMode And Not KeyDown Then
      If Not AutoMenu.ClientRectangle.Contains(e.Location) Then
        RevertInputValues()
      End If
    End If
  End Sub

  Private Sub Box_GotFocus(sender As Object, e As EventArgs)
    ' Box is declared WithEvents, so assigning the focused box binds its key, mouse and text
    ' handlers to it.
    Box = sender
    GetMatchingItems()
  End Sub

  Private Sub Box_KeyDown(sender As Object, e As KeyEventArgs) Handles Box.KeyDown
    Select Case e.KeyCode
      Case Keys.Escape : RevertInputValues() : AutoMenu.Hide()
      Case Keys.Tab : AutoMenu.Hide()
      Case Keys.Return : GetCurrentInput()
      Case Keys.Down, Keys.Up
        SelectAutoMenu(e.KeyCode) : e.Handled = True
    End Select
    KeyDown = True
  End Sub

  Private Sub Box_KeyUp(sender As Object, e As KeyEventArgs) Handles Box.KeyUp
    KeyDown = False
  End Sub

  Private Sub Box_MouseDown(sender As Object, e As MouseEventArgs) Handles Box.MouseDown
    If Box.Focused Then FilterAuthList("")
  End Sub

  Private Sub Box_MouseUp(sender As Object, e As MouseEventArgs) Handles Box.MouseUp
    If AutoMenu.Visible Then AutoMenu.Capture = True
  End Sub

  Private Sub Box_TextChanged(sender As Object, e As EventArgs) Handles Box.TextChanged
    ' Text set by a fill or a revert skips filtering; typed text filters the menu and is kept in
    ' Tag.
    If Not IgnoreInput Then
      FilterAuthList(Box.Text)
      Box.Tag = Box.Text
    End If
    IgnoreInput = False
  End Sub

  Private Sub CheckPreviousDocument()
    ' Acts only after navigating elsewhere with both halves of a login seen. ListIndex returns
    ' Count when no stored entry matches, giving a save: with three entries and no match, idx is
    ' 3. A match whose password differs gives an update.
    If LastAddress <> Web.Address Then
      If Current.UserValue > "" And Current.PassValue > "" Then
        Dim idx = ListIndex(Current)
        If idx = AutoList.Count Then
          QueryCreateAuto()
        ElseIf GetPassword(AutoList(idx)) <> GetPassword(Current) Then
          QueryUpdateAuto()
        End If
      End If
    End If
  End Sub

  Private Sub ClearDocumentHandler()
    ' Errors from a document that is already gone are skipped, so the reference is still cleared.
    On Error Resume Next
    If Doc IsNot Nothing Then
      Doc.RemoveEventHandler("focusin")
      Doc.RemoveEventHandler("focusout")
      Doc = Nothing
    End If
  End Sub

  Private Sub ClearElementHandler()
    On Error Resume Next
    If Elm IsNot Nothing Then
      Elm.RemoveEventHandler("input")
      Elm.RemoveEventHandler("mousedown")
      Elm.RemoveEventHandler("keydown")
      Elm = Nothing
    End If
  End Sub

  Friend Sub CloseAutoDlg()
    Me.AutoDlg.Hide()
  End Sub

  Private Sub DetachActiveDocument()
    AutoMenu.Close()
    Detaching = True
    ClearElementHandler()
    ClearDocumentHandler()
    Detaching = False
    If Reattach Then Reattach = False : AttachActiveDocument()
  End Sub

  Friend Sub DetachAuthDlg(Dlg As AuthDlg)
    AutoMenu.Hide()
    AuthMode = False
    Box = Nothing
    RemoveHandler Dlg.TxtUser.GotFocus, AddressOf Box_GotFocus
    RemoveHandler Dlg.TxtPass.GotFocus, AddressOf Box_GotFocus
  End Sub

  Private Sub DetachElement()
    If Elm IsNot Nothing Then
      ' The field's value is recorded before its handlers go, so a login typed just before focus
      ' moves is kept in Current.
      GetCurrentInput()
      ClearElementHandler()
    End If
    AutoMenu.Hide()
  End Sub

  Private Sub Doc_DOMEventAsync(Type As String, e As CSEvent) Handles Doc.DOMEventAsync
    Select Case Type
      Case "focusin" : AttachElement(e.target)
      Case "focusout" : DetachElement()
    End Select
  End Sub

  Private Sub Elm_DOMEventAsync(Type As String, e As CSEvent) Handles Elm.DOMEventAsync
    Select Case Type
      Case "input"
        If Not IgnoreInput Then GetRevertInput() : FilterAutoList(Elm.value)
        IgnoreInput = False
        ' The login is captured as it is typed: a read on Enter comes after the page has gone.
        GetCurrentInput()
      Case "mousedown"
        ' A click in the field toggles the menu: it hides the menu if shown, and otherwise shows
        ' every entry.
        If AutoMenu.Visible Then AutoMenu.Hide() Else FilterAutoList("")
      Case "keydown"
        Select Case e.keyCode
          Case Keys.Tab : AutoMenu.Hide()
          Case Keys.Escape : RevertInputValues() : AutoMenu.Hide()
          Case Keys.Down, Keys.Up : SelectAutoMenu(e.keyCode)
        End Select
    End Select
  End Sub

  Private Sub FilterAuthList(Text As String)
    AutoMenu.SuspendLayout()
    AutoMenu.Items.Clear()
    For Each Item In Me.Matching
      ' The password box filters on the password and the other box on the user name; Contains with
      ' empty text matches every entry.
      If Box.Name = "TxtPass" And GetPassword(Item).Contains(Text) Then
        AddMenu(Item)
      ElseIf Box.Name <> "TxtPass" And Item.UserValue.Contains(Text) Then
        AddMenu(Item)
      End If
    Next
    AutoMenu.ResumeLayout()
    If AutoMenu.Items.Count Then
      SizeAutoMenu(Box.Width)
      Dim pt As Point = Box.PointToScreen(New Point(0, Box.Height + 2))
      ' The menu is shown without activation so the dialog's box keeps focus and typing goes on.
      ShowWindow(AutoMenu.Handle, ShowWindowCommands.ShowNoActivate)
      SetWindowPos(AutoMenu.Handle, -1, pt.X, pt.Y, -1, -1, 16)
    Else
      AutoMenu.Hide()
    End If
  End Sub

  Private Sub FilterAutoList(Text As String)
    AutoMenu.SuspendLayout()
    AutoMenu.Items.Clear()
    For Each Item In Me.Matching
      If Elm.Cache("Type") = "password" Then
        If GetPassword(Item).Contains(Text) Then AddMenu(Item)
      Else
        If Item.UserValue.Contains(Text) Then AddMenu(Item)
      End If
    Next
    AutoMenu.ResumeLayout()
    If AutoMenu.Items.Count Then
      Dim R As Rectangle = Elm.getBoundingClientRect
      SizeAutoMenu(R.Width)
      ' The field's bounding rectangle gives offsets within Web, so the menu opens two pixels
      ' below the field and as wide as it.
      AutoMenu.Show(Web, R.Left, R.Bottom + 2)
    Else
      AutoMenu.Hide()
    End If
  End Sub

  Private Sub GetCurrentInput()
    On Error Resume Next
    If Elm.Cache("Type") = "password" Then
      Current.PassName = Elm.Cache("Name")
      SetPassword(Current, Elm.value)
    Else
      Current.UserName = Elm.Cache("Name")
      Current.UserValue = Elm.value
    End If
    ' When only one half is known, the other is read from the same form by script, $0 being this
    ' element; a result that does not split into exactly a name and a value is skipped.
    If Current.PassValue > "" And Current.UserValue = "" Then
      Dim inp = Elm.Evaluate("e=$0.form.querySelector('input[name*=user i],input[name*=email i]');e.name+'\t'+e.value").Split(vbTab)
      If inp.Length = 2 Then Current.UserName = inp(0) : Current.UserValue = inp(1)
    ElseIf Current.UserValue > "" And Current.PassValue = "" Then
      Dim inp = Elm.Evaluate("e=$0.form.querySelector('input[type=password]');e.name+'\t'+e.value").Split(vbTab)
      If inp.Length = 2 Then Current.PassName = inp(0) : SetPassword(Current, inp(1))
    End If
  End Sub

  Private Sub GetMatchingItems()
    Matching.Clear()
    ' Auth mode matches on Host alone; a page matches on the address's domain, entries with both
    ' values set, and the stored field name for the focused field.
    If AuthMode Then
      For Each Item In AutoList
        If Host = Item.Domain Then Matching.Add(Item)
      Next
    Else
      For Each Item In AutoList
        If Locals.Domain(Web.Address) = Item.Domain AndAlso Item.UserValue > "" And Item.PassValue > "" Then
          If Elm.Cache("Type") = "password" And Item.PassName = Elm.Cache("Name") Then
            Matching.Add(Item)
          ElseIf Item.UserName = Elm.Cache("Name") Then
            Matching.Add(Item)
          End If
        End If
      Next
    End If
  End Sub

  Private Sub GetRevertInput()
    On Error Resume Next
    ' Snapshot of the form's user and password fields before any preview, used by
    ' RevertInputValues.
    Dim inp = Elm.Evaluate("e=$0.form.querySelector('input[name*=user i],input[name*=email i]');e.name+'\t'+e.value").Split(vbTab)
    If inp.Length = 2 Then Revert.UserName = inp(0) : Revert.UserValue = inp(1)
    inp = Elm.Evaluate("e=$0.form.querySelector('input[type=password]');e.name+'\t'+e.value").Split(vbTab)
    If inp.Length = 2 Then Revert.PassName = inp(0) : Revert.PassValue = inp(1)
  End Sub

  Private Function GetValidElement(Elem As CSHTMLElement) As Boolean
    If Elem IsNot Nothing Then
      ' The script's boolean comes back as the text True; the type test accepts any type found
      ' inside the joined string, such as text, email or password. Any other element unhooks the
      ' last one.
      If Elem.Evaluate("$0.tagName=='INPUT'&&$0.autocomplete!='new-password'&&'textemailpassword'.includes($0.type)") = "True" Then
        AddElementHandler(Elem)
        Return True
      Else
        ClearElementHandler()
        Return False
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' The password is left out, so an entry whose password changed still matches its stored one,
  ''' which is how an update finds its slot.
  ''' </summary>
  Private Function ItemMatches(First As AutoFillItem, Second As AutoFillItem) As Boolean
    If First.Domain = Second.Domain AndAlso
       First.UserName = Second.UserName AndAlso
       First.UserValue = Second.UserValue AndAlso
       First.PassName = Second.PassName Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Counts entries before the first match; with no match the loop runs out and the result is
  ''' AutoList.Count. For entries A, B and C, matching B gives 1.
  ''' </summary>
  Private Function ListIndex(Auto As AutoFillItem) As Integer
    For Each Item In AutoList
      If ItemMatches(Item, Auto) Then
        Exit For
      Else
        ListIndex += 1
      End If
    Next
  End Function

  Private Sub MouseHover(Sender As Object, e As EventArgs)
    ' A hover previews the entry in the focused field only.
    If AutoMenu.Visible Then SetInputValues(Sender.Tag, False)
  End Sub

  Public Sub New()
    AutoMenu.Font = New Font("Segoe UI", 9)
    AutoMenu.RenderMode = ToolStripRenderMode.ManagerRenderMode
    AutoMenu.Renderer = AutoRenderer.AutoRender
    AutoMenu.ShowImageMargin = False
    AutoMenu.ShowCheckMargin = False
  End Sub

  ''' <summary>
  ''' The dialog shows the user name and the password as dots; on Save its callback is SaveAutoItem.
  ''' </summary>
  Private Sub QueryCreateAuto()
    With Me.AutoDlg
      .AutoItem = Current
      .Callback = AddressOf SaveAutoItem
      .LblTitle.Text = String.Format("Save login for {0}", Current.Domain)
      .LblInfo.Text = String.Format("{0}{1}{2}", Current.UserValue, vbLf, ToDots(GetPassword(Current)))
      .OKBtn.Text = "Save"
      ShowAutoDlg()
    End With
  End Sub

  Private Sub QueryUpdateAuto()
    With Me.AutoDlg
      .AutoItem = Current
      .Callback = AddressOf UpdateAutoItem
      .LblTitle.Text = String.Format("Update login for {0}", Current.Domain)
      .LblInfo.Text = String.Format("{0}{1}{2}", Current.UserValue, vbLf, ToDots(GetPassword(Current)))
      .OKBtn.Text = "Update"
      ShowAutoDlg()
    End With
  End Sub

  Private Sub RevertInputValues()
    On Error Resume Next
    IgnoreInput = True
    ' Auth mode clears the box; a page field gets back the value snapshotted in Revert for its
    ' kind.
    If AuthMode Then
      Box.Text = ""
    ElseIf Elm.Cache("Type") = "password" Then
      Elm.value = Revert.PassValue
    Else
      Elm.value = Revert.UserValue
    End If
  End Sub

  Friend Sub SaveAutoItem(Auto As AutoFillItem, e As EventArgs)
    AutoList.Add(Auto)
    Web.RaiseAutoListChange(Auto, AutoListChangedType.Added)
  End Sub

  Private Sub SelectAutoMenu(key As Keys)
    If AutoMenu.Visible Then
      ' With nothing selected the loop ends at Last + 1, so Down wraps to the first item and Up to
      ' the last. With three items, Index is 3, Down selects 0 and Up selects 2.
      Dim Last = AutoMenu.Items.Count - 1
      Dim Index = 0
      For Index = 0 To Last
        If AutoMenu.Items(Index).Selected Then Exit For
      Next
      If key = Keys.Down Then
        If Index >= Last Then Index = 0 Else Index += 1
        AutoMenu.Items(Index).Select()
        SetInputValues(CType(AutoMenu.Items(Index).Tag, AutoFillItem), False)
      ElseIf key = Keys.Up Then
        If Index > 0 Then Index -= 1 Else Index = Last
        AutoMenu.Items(Index).Select()
        SetInputValues(CType(AutoMenu.Items(Index).Tag, AutoFillItem), False)
      End If
    End If
  End Sub

  Private Sub SetInputValues(Auto As AutoFillItem, Other As Boolean)
    On Error Resume Next
    ' EnterText waits while messages pump: a fill asked for meanwhile (a click during a hover's
    ' preview) is made once this one is done, or one of them would insert its text twice.
    If Filling Then Refill = {Auto, Other} : Exit Sub
    Filling = True
    IgnoreInput = True
    If AuthMode Then
      If Box.Name = "TxtPass" Then
        Box.Text = GetPassword(Auto)
      Else
        Box.Text = Auto.UserValue
      End If
    ElseIf Elm.Cache("Type") = "password" Then
      Elm.EnterText(GetPassword(Auto))
      ' Other is True only for a click: the form's other field is found by the entry's stored name
      ' and filled too, while previews touch the focused field only.
      If Other Then
        Utilities.CSInput(Elm.form.querySelector($"input[name='{Auto.UserName}']")).EnterText(Auto.UserValue)
      End If
    Else
      Elm.EnterText(Auto.UserValue)
      If Other Then
        Utilities.CSInput(Elm.form.querySelector($"input[name='{Auto.PassName}']")).EnterText(GetPassword(Auto))
      End If
    End If
    Filling = False
    If Refill IsNot Nothing Then
      Dim Args = Refill
      Refill = Nothing
      SetInputValues(Args(0), Args(1))
    End If
  End Sub

  Private Sub ShowAutoDlg()
    ' Centred across Web's width, two pixels below its top: an 800 wide view and a 300 wide dialog
    ' give x 250.
    Me.AutoDlg.Location = Web.PointToScreen(New Point((Web.Width - Me.AutoDlg.Width) / 2, 2))
    Me.AutoDlg.Show(Web)
  End Sub

  Private Sub SizeAutoMenu(Width As Integer)
    ' The menu is at least as wide as the field and each item is one pixel narrower, with AutoSize
    ' off so the width holds.
    AutoMenu.MinimumSize = New Size(Width, 0)
    For Each Item As ToolStripItem In AutoMenu.Items
      Item.AutoSize = False
      Item.Width = Width - 1
    Next
  End Sub

  Friend Sub UpdateAutoItem(Auto As AutoFillItem, e As EventArgs)
    Dim Index = ListIndex(Auto)
    ' The slot is found with ListIndex, which ignores the password, so the changed entry replaces
    ' the stored one.
    AutoList(Index) = Auto
    Web.RaiseAutoListChange(Auto, AutoListChangedType.Updated)
  End Sub

  Private Sub Web_DocumentComplete(sender As DOMBase, e As WindowLoadingArgs) Handles Web.DocumentComplete
    ' The previous page's login is checked before the new document resets Current and LastAddress.
    CheckPreviousDocument()
    AttachActiveDocument()
  End Sub

  Private Sub Web_DocumentLoading(sender As DOMBase, e As WindowLoadingArgs) Handles Web.DocumentLoading
    ' Loading, deactivation and handle destruction all unhook the document and the element.
    DetachActiveDocument()
  End Sub

  Private Sub Web_DOMDeactivated(sender As DOMBase) Handles Web.DOMDeactivated
    DetachActiveDocument()
  End Sub

  Private Sub Web_HandleDestroyed(sender As DOMBase, e As EventArgs) Handles Web.HandleDestroyed
    DetachActiveDocument()
  End Sub

End Class
