''' <summary>
''' Shows a balloon-shaped progress window at the lower right of the screen's working area, runs an
''' asynchronous task once shown, and closes itself when the task ends. OnShown passes the task a
''' Progress object whose reports update the label and progress bar on the UI thread, and it stores
''' any exception in TaskException for the caller. The cancel button only sets a flag that the task
''' must poll through CancellationPending. The constructor clips the window to the balloon outline,
''' and the panel's Paint handler draws a grey border along a similar path.
''' </summary>
Public Class ProgressDialog
    Private mArcSize As Integer = 8
    Private mCancellationPending As Boolean ' キャンセルされた場合にTrue

    ''' <summary>
    ''' Must be set before the form is shown, because OnShown invokes it directly.
    ''' </summary>
    Public Property TaskFunc As Func(Of IProgress(Of BackupProgressReport), Task)
    Public Property TaskException As Exception
    Public Property ShowExceptionMessage As Boolean = True
    ''' <summary>
    ''' 中止機能をもつかどうか
    ''' </summary>
    Public Property SupportsCancel As Boolean
        Set(value As Boolean)
            cancelBackupButton.Visible = value
        End Set

        Get
            Return cancelBackupButton.Visible
        End Get
    End Property
    Friend Overridable Property LoggerHelper As LoggerHelper = LoggerHelper.Instance

    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' For example, with a 1920x1040 working area and a 398x77 form, the location becomes
        ' (1517, 958).
        Dim desktopHeight = Screen.GetWorkingArea(Me).Height           ' スクリーンの高さ
        Dim desktopWidth = Screen.GetWorkingArea(Me).Width             ' スクリーンの幅
        ' With a 398x77 form the balloon sits 5 px inside the right and bottom edges of the
        ' working area.
        Dim thisHeight = Me.Size.Height
        Dim thisWidth = Me.Size.Width

        ' フォームの表示位置を指定
        Me.SetDesktopLocation(desktopWidth - thisWidth - 5, desktopHeight - thisHeight - 5)

        ' 吹き出し型の輪郭にする
        Using gp As Drawing2D.GraphicsPath =
            Make吹き出し輪郭(0, 0, Me.Width, Me.Height)
            ' The region clips the window so that only the inside of the outline is drawn and
            ' receives clicks.
            Me.Region = New Region(gp)
        End Using
    End Sub
    ''' <summary>
    ''' The task has to check this between its steps. The flag is only ever set to True, so it stays
    ''' set once cancel is clicked.
    ''' </summary>
    Public Function CancellationPending() As Boolean
        Return mCancellationPending
    End Function
    Protected Overrides Async Sub OnShown(e As System.EventArgs)
        MyBase.OnShown(e)

        'フォームが表示された後の処理
        Dim progress As New Progress(Of BackupProgressReport)
        AddHandler progress.ProgressChanged,
            Sub(s As Object, report As BackupProgressReport)
                If report IsNot Nothing Then messageLabel.Text = report.Text
                ' Maximum is set before Value so that the clamp on the next line uses the new
                ' total. For example, 120 processed against a total of 100 shows 100.
                If report.TotalCount.HasValue Then progressBar.Maximum = report.TotalCount.Value
                If report.ProcessedCount.HasValue Then progressBar.Value = Math.Min(report.ProcessedCount.Value, progressBar.Maximum)
            End Sub

        ' The exception is kept because an exception that escapes an Async Sub cannot be caught by
        ' whoever showed the form.
        Try
            Await TaskFunc(progress)
        Catch ex As Exception
            TaskException = ex
            If ShowExceptionMessage Then
                MessageBox.Show(ex.Message, Me.Text)
            End If
        End Try

        ' Runs after success or failure, and only after any message box is dismissed.
        Me.Close()
    End Sub

    ' 四角形中央ですべてやるつもり
    Private Function Make吹き出し輪郭(left As Integer, top As Integer, width As Integer, height As Integer) As Drawing2D.GraphicsPath
        Dim gp As New Drawing2D.GraphicsPath()

        mArcSize = 14 '角丸の半径
        ' With a form height of 77, the height becomes 91, so the bottom arcs start at y = 91 - 28
        ' = 63 and end at the form's bottom edge.
        height = height + mArcSize

        gp.StartFigure()
        '左上
        gp.AddArc(New Rectangle(left, top, mArcSize, mArcSize), 180, 90)
        '右上
        gp.AddArc(New Rectangle(width - mArcSize, top, mArcSize, mArcSize), 360 - 90, 90)
        '右下
        gp.AddArc(New Rectangle(width - mArcSize - 0, height - mArcSize - mArcSize, mArcSize, mArcSize), 0, 90)
        '左下
        gp.AddArc(New Rectangle(left, height - mArcSize - mArcSize, mArcSize, mArcSize), 90, 90)
        'Figureを閉じる
        gp.CloseFigure()

        Return gp
    End Function
    ' 縁取り用
    Private Function Make吹き出し輪郭_線(left As Integer, top As Integer, width As Integer, height As Integer) As Drawing2D.GraphicsPath
        Dim gp As New Drawing2D.GraphicsPath()

        mArcSize = 14 '角丸の半径
        height = height + mArcSize

        gp.StartFigure()
        '左上
        gp.AddArc(New Rectangle(left, top, mArcSize, mArcSize), 180, 90)
        '右上
        gp.AddArc(New Rectangle(width - mArcSize, top, mArcSize, mArcSize), 360 - 90, 90)
        '右下
        gp.AddArc(New Rectangle(width - mArcSize, height - mArcSize - mArcSize, mArcSize, mArcSize), 5, 95)
        '左下
        gp.AddArc(New Rectangle(left, height - mArcSize - mArcSize, mArcSize, mArcSize), 90, 90)
        'Figureを閉じる
        gp.CloseFigure()

        Return gp
    End Function

    ' 枠線
    Private Sub pnlWhole_Paint(sender As Object, e As PaintEventArgs) Handles pnlWhole.Paint
        Dim line_px As Integer = 1  ' 線の幅

        ' The width and height are reduced by one so the one-pixel border stays inside the clipped
        ' region.
        Dim gp As Drawing2D.GraphicsPath =
           Make吹き出し輪郭_線(0, 0,
           Me.Width - 1, Me.Height - 1)

        Using p As New Pen(Color.Gray, line_px)
            p.DashStyle = Drawing2D.DashStyle.Solid 'DashStyle.Dot 点線にする
            e.Graphics.DrawPath(p, gp)
        End Using
        gp.Dispose()
    End Sub

    Private Sub cancelBackupButton_Click(sender As Object, e As EventArgs) Handles cancelBackupButton.Click
        mCancellationPending = True
    End Sub

End Class
