' Shows a BigMessageBoxDialog modally with MessageBox-style arguments and returns the DialogResult
' it closes with.
Option Strict On

Namespace Windows.Forms

    Public NotInheritable Class BigMessageBox
        Public Shared Function Show(text As String, Optional caption As String = Nothing, Optional buttons As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OK, Optional icon As System.Windows.Forms.MessageBoxIcon = MessageBoxIcon.None, Optional defaultButton As System.Windows.Forms.MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional options As System.Windows.Forms.MessageBoxOptions = Nothing) As System.Windows.Forms.DialogResult
            ' The Return inside Using still disposes the form after ShowDialog returns, so each
            ' call builds a fresh dialog.
            Using form As New BigMessageBoxDialog(text, caption, buttons, icon, defaultButton, options) : Return form.ShowDialog() : End Using
        End Function
    End Class

End Namespace
