' Opens the about dialog modally and disposes it once the user closes it.
Option Strict On

Namespace Windows.Forms

    Public NotInheritable Class AboutBox
        Public Shared Sub Show()
            Using dialog As New AboutBoxDialog() : dialog.ShowDialog() : End Using
        End Sub
    End Class

End Namespace
