Option Strict On

Namespace Windows.Forms
Friend Partial Class BigMessageBoxDialog

    ''' <summary>
    ''' A message box with large text: one button for each result of <paramref name="buttons"/>, the system
    ''' icon of <paramref name="icon"/>, Enter on <paramref name="defaultButton"/> and Esc on the last button
    ''' (Cancel, No or the lone OK; none for AbortRetryIgnore, as in a message box).
    ''' </summary>
    Public Sub New(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon, defaultButton As MessageBoxDefaultButton, options As MessageBoxOptions)
        ' This call is required by the designer.
        InitializeComponent()

        Me.Text = If(caption, "")
        Me.MessageLabel.Text = text
        Dim results As DialogResult()
        Select Case buttons
            Case MessageBoxButtons.OKCancel : results = {DialogResult.OK, DialogResult.Cancel}
            Case MessageBoxButtons.AbortRetryIgnore : results = {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
            Case MessageBoxButtons.YesNoCancel : results = {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Case MessageBoxButtons.YesNo : results = {DialogResult.Yes, DialogResult.No}
            Case MessageBoxButtons.RetryCancel : results = {DialogResult.Retry, DialogResult.Cancel}
            Case Else : results = {DialogResult.OK}
        End Select
        Dim resultButtons As Button() = results.Select(Function(result) New Button() With {.Text = result.ToString(), .DialogResult = result}).ToArray()
        ' The panel flows right to left, so the buttons go in last first to read left to right.
        Me.ButtonPanel.Controls.AddRange(resultButtons.Reverse().ToArray())
        Me.AcceptButton = resultButtons(Math.Min(CInt(defaultButton) >> 8, resultButtons.Length - 1))
        Me.ActiveControl = CType(Me.AcceptButton, Button)
        If buttons <> MessageBoxButtons.AbortRetryIgnore Then Me.CancelButton = resultButtons.Last()

        Select Case icon
            Case MessageBoxIcon.Error : Me.IconPictureBox.Image = SystemIcons.Error.ToBitmap()
            Case MessageBoxIcon.Question : Me.IconPictureBox.Image = SystemIcons.Question.ToBitmap()
            Case MessageBoxIcon.Warning : Me.IconPictureBox.Image = SystemIcons.Warning.ToBitmap()
            Case MessageBoxIcon.Information : Me.IconPictureBox.Image = SystemIcons.Information.ToBitmap()
            Case Else : Me.IconPictureBox.Visible = False
        End Select

        If (options And MessageBoxOptions.RightAlign) <> 0 Then Me.MessageLabel.TextAlign = ContentAlignment.TopRight
        If (options And MessageBoxOptions.RtlReading) <> 0 Then Me.RightToLeft = RightToLeft.Yes
    End Sub

End Class
End Namespace
