' Shows downloads as buttons on a tool strip that acts as the CefSharp download handler. Both
' handler methods run their UI work through Invoke, raise an event whose handlers may cancel, and
' act on that answer after Invoke returns. The first update for an id creates a DownloadBtn, keeps
' it in Instance.DownloadList and adds it to the bar. Later updates go to that button's
' UpdateDownload until the item completes or is cancelled. A button's menu only sets flags, and
' the next update applies them to the CEF callback.
Imports CefSharp

Public Class DownloadBar
    Implements IDownloadHandler


    ''' <summary>
    ''' Cancel is ByRef so a handler can set it to True and the raiser can read it back afterwards.
    ''' </summary>
    Delegate Sub DownloadStartingEventHandler(ByVal DownloadItem As DownloadItem, ByRef Cancel As Boolean)
    Delegate Sub DownloadProgressEventHandler(ByVal DownloadItem As DownloadItem, ByRef Cancel As Boolean)
    Public Event DownloadStarting As DownloadStartingEventHandler
    Public Event DownloadProgress As DownloadProgressEventHandler

    Private ReadOnly Property Browser As DOMBase
        Get
            Return CType(Parent, DOMBase)
        End Get
    End Property

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' Walks backwards so RemoveAt never shifts an index not yet visited; running downloads
        ' stay on the bar.
        For I = Items.Count - 1 To 0 Step -1
            If TypeOf Items(I) Is DownloadBtn Then
                If CType(Items(I), DownloadBtn).Completed Then
                    Items.RemoveAt(I)
                End If
            End If
        Next
        ' Set after the loop because each RemoveAt raises ItemRemoved, which shows the bar again
        ' while more than one item remains.
        Visible = False

    End Sub

    Private Sub DownloadBar_ItemAdded(sender As Object, e As ToolStripItemEventArgs) Handles Me.ItemAdded
        If TypeOf e.Item Is ToolStripDropDownButton Then
            CType(e.Item, ToolStripDropDownButton).DropDown.Renderer = Renderer
            Visible = True
        End If
    End Sub

    Private Sub DownloadBar_ItemRemoved(sender As Object, e As ToolStripItemEventArgs) Handles Me.ItemRemoved
        Visible = Items.Count > 1
    End Sub


    Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub IDownloadHandler_OnBeforeDownload(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IBeforeDownloadCallback) Implements IDownloadHandler.OnBeforeDownload
        Dim CancelDw As Boolean = False
        ' Invoke blocks until the handlers have run on the UI thread, so CancelDw holds their
        ' answer on the next line.
        Invoke(Sub() RaiseEvent DownloadStarting(downloadItem, CancelDw))
        If CancelDw Then Exit Sub
        ' The save dialog is shown only when the item has no full path yet.
        callback.Continue(String.Empty, downloadItem.FullPath = String.Empty)
    End Sub

    Private Sub IDownloadHandler_OnDownloadUpdated(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IDownloadItemCallback) Implements IDownloadHandler.OnDownloadUpdated
        ' Nothing or an empty path is not greater than String.Empty, so updates that arrive before
        ' a save path is set are skipped.
        If downloadItem.FullPath <= String.Empty Then Exit Sub
        Dim CancelDw As Boolean = False
        Invoke(Sub()
                   RaiseEvent DownloadProgress(downloadItem, CancelDw)
                   ' Adding the button raises ItemAdded, which gives its menu the bar's renderer
                   ' and shows the bar.
                   If Not Instance.DownloadList.ContainsKey(downloadItem.Id) Then
                       Instance.DownloadList.Add(downloadItem.Id, New DownloadBtn())
                       Items.Add(Instance.DownloadList(downloadItem.Id))
                       Instance.DownloadList(downloadItem.Id).StartDownload(downloadItem)
                   Else
                       Instance.DownloadList(downloadItem.Id).UpdateDownload(downloadItem, callback)
                       If downloadItem.IsComplete Or downloadItem.IsCancelled Then
                           Instance.DownloadList.Remove(downloadItem.Id)
                       End If
                   End If
               End Sub)
        ' A cancel from a DownloadProgress handler is applied only after the UI work above has
        ' finished.
        If CancelDw Then
            callback.Cancel()
        End If
    End Sub
End Class

Public Class DownloadBtn
    Inherits ToolStripDropDownButton

    ''' <summary>
    ''' These flags are set from the menu on the UI thread. UpdateDownload applies Paused or
    ''' Cancelled to the CEF callback on the next update, and Completed lets BtnClose_Click clear
    ''' the button.
    ''' </summary>
    Friend Cancelled As Boolean = False
    Friend Completed As Boolean = False
    Friend Paused As Boolean = False
    Private Path, File As String
    Private Start As DateTime

    Private WithEvents MenCancel As ToolStripMenuItem
    Private WithEvents Sep1 As ToolStripSeparator
    Friend WithEvents MenOpen As ToolStripMenuItem
    Friend WithEvents MenFolder As ToolStripMenuItem
    Private WithEvents MenPause As ToolStripMenuItem

    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(DownloadBtn))
        MenCancel = New ToolStripMenuItem()
        Sep1 = New ToolStripSeparator()
        MenPause = New ToolStripMenuItem()
        MenOpen = New ToolStripMenuItem()
        MenFolder = New ToolStripMenuItem()
        ' 
        ' MenCancel
        ' 
        MenCancel.Name = "MenCancel"
        MenCancel.ShowShortcutKeys = False
        MenCancel.Size = New Size(160, 22)
        MenCancel.Text = "Cancel Download"
        ' 
        ' Sep1
        ' 
        Sep1.Name = "Sep1"
        Sep1.Size = New Size(157, 6)
        ' 
        ' MenPause
        ' 
        MenPause.Name = "MenPause"
        MenPause.ShowShortcutKeys = False
        MenPause.Size = New Size(160, 22)
        MenPause.Text = "Pause Download"
        MenPause.Visible = False
        ' 
        ' MenOpen
        ' 
        MenOpen.Enabled = False
        MenOpen.Name = "MenOpen"
        MenOpen.Size = New Size(160, 22)
        MenOpen.Text = "Open"
        ' 
        ' MenFolder
        ' 
        MenFolder.Enabled = False
        MenFolder.Name = "MenFolder"
        MenFolder.Size = New Size(160, 22)
        MenFolder.Text = "Open Folder"
        ' 
        ' DownloadBtn
        ' 
        DropDownItems.AddRange(New ToolStripItem() {MenOpen, MenFolder, Sep1, MenCancel, MenPause})
        Image = CType(resources.GetObject("$this.Image"), Image)
        ImageScaling = ToolStripItemImageScaling.None
        Margin = New Padding(2)
        Padding = New Padding(2)
        ShowDropDownArrow = False
        TextAlign = Drawing.ContentAlignment.MiddleLeft
    End Sub
    Private Function Mb(ByVal Value As Int64) As String
        ' Converts bytes to megabytes with one decimal, formatted in the current culture:
        ' 5,242,880 gives "5.0".
        Return String.Format("{0:0.0}", Value / 1024 / 1024)
    End Function

    Private Sub MenCancel_Click(sender As Object, e As EventArgs) Handles MenCancel.Click
        DropDown.Enabled = False
        Cancelled = True
    End Sub

    Private Sub MenFolder_Click(sender As Object, e As EventArgs) Handles MenFolder.Click
        Diagnostics.Process.Start(IO.Path.GetDirectoryName(Path))
    End Sub

    Private Sub MenOpen_Click(sender As Object, e As EventArgs) Handles MenOpen.Click
        Try
            Diagnostics.Process.Start(Path)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Private Sub MenPause_Click(sender As Object, e As EventArgs) Handles MenPause.Click
        Paused = True
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Function Remain(Fraction As Double) As String
        ' Projects total time from elapsed time; with nothing received yet or no total known there
        ' is no estimate. Example: 30 s at 0.25 gives 120 s in total, so 90 s remain ("00:01:30").
        If Not (Fraction > 0 And Fraction <= 1) Then Return ""
        Dim Secs As Double = Now.Subtract(Start).TotalSeconds / Fraction
        Return New TimeSpan(0, 0, Secs * (1 - Fraction)).ToString
    End Function

    Friend Sub StartDownload(ByVal DownloadItem As DownloadItem)
        ' StartTime.Value throws if CEF has not set a start time.
        Start = DownloadItem.StartTime.Value
        ' Until completion replaces it with the saved file's name, the name is the URL text after
        ' its last slash.
        File = IO.Path.GetFileName(DownloadItem.OriginalUrl)
        Enabled = DownloadItem.ContentDisposition <> "handled"
    End Sub

    Friend Sub UpdateDownload(ByVal DownloadItem As DownloadItem, callback As IDownloadItemCallback)
        ' Pause is checked first, so a button that is both paused and cancelled keeps pausing.
        If Paused Then
            callback.Pause()
            Exit Sub
        ElseIf Cancelled Then
            callback.Cancel()
            ' Removing the button raises ItemRemoved, which may hide the bar; later updates, up to the
            ' one with IsCancelled, find it already off the bar.
            If Owner IsNot Nothing Then Owner.Items.Remove(Me)
            Exit Sub
        ElseIf DownloadItem.IsComplete Then
            If DownloadItem.ContentDisposition = "handled" Then
                Owner.Items.Remove(Me)
                Exit Sub
            End If
            Path = DownloadItem.FullPath
            File = IO.Path.GetFileName(Path)
            Text = String.Format("{0}{1}{2} Mb - Complete", File, vbLf, Mb(DownloadItem.TotalBytes))
            ' Maps 0-100 percent to indices 0-20: 47% gives 9.4, which rounds to 9.
            ImageIndex = Math.Round(DownloadItem.PercentComplete / 5)
            MenCancel.Enabled = False
            MenOpen.Enabled = True
            MenFolder.Enabled = True
            Completed = True
        Else
            Text = String.Format("{0}{1}{2} \ {3} Mb - {4}", File, vbLf, Mb(DownloadItem.ReceivedBytes), Mb(DownloadItem.TotalBytes), Remain(DownloadItem.ReceivedBytes / DownloadItem.TotalBytes))
            ImageIndex = Math.Round(DownloadItem.PercentComplete / 5)
        End If
    End Sub


End Class
