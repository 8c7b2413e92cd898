Imports RenleTro.Windows.Forms

' Forms of several tests at once hang the Mono WinForms driver, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' With test parallelization turned off for the assembly, the tests in this collection run one at a
''' time.
''' </summary>
<Collection("Forms")>
Public Class DialogTests

    ''' <summary>Runs <paramref name="press"/> on the dialog that <paramref name="show"/> opens, from its message loop.</summary>
    Private Shared Sub WhenOpen(show As Action, press As Action(Of Form))
        ' Tick is raised from the message loop that the modal dialog runs. The 200 ms delay gives
        ' show() time to open the dialog before press looks for it.
        Using Timer As New Timer() With {.Interval = 200}
            AddHandler Timer.Tick, Sub()
                                       ' The timer is stopped before press runs, so press acts
                                       ' only once even if the dialog is still open at the next
                                       ' interval.
                                       Timer.Stop()
                                       ' The newest entry in OpenForms is taken to be the dialog
                                       ' that show() just opened.
                                       press(Application.OpenForms(Application.OpenForms.Count - 1))
                                   End Sub
            Timer.Start()
            ' show() blocks until the dialog closes, so press has to close it or the test never
            ' returns.
            show()
        End Using
    End Sub

    <Fact>
    Public Sub BigMessageBoxReturnsTheButtonPressed()
        Dim Result As DialogResult
        Dim Caption As String = Nothing
        WhenOpen(Sub() Result = BigMessageBox.Show("Write the tag?", "RG9Test", MessageBoxButtons.YesNo),
                 Sub(Dialog)
                     Caption = Dialog.Text
                     ' The No button is picked by its text inside the panel named ButtonPanel.
                     ' Single fails the test unless there is exactly one such button.
                     Dialog.Controls.Find("ButtonPanel", True)(0).Controls.Cast(Of Button)().Single(Function(B) B.Text = "No").PerformClick()
                 End Sub)
        Assert.Equal("RG9Test", Caption)
        Assert.Equal(DialogResult.No, Result)
    End Sub

    <Fact>
    Public Sub AboutBoxShowsTheTitleAndClosesWithOK()
        Dim Caption As String = Nothing
        WhenOpen(AddressOf AboutBox.Show,
                 Sub(Dialog)
                     Caption = Dialog.Text
                     CType(Dialog.Controls.Find("OKButton", True)(0), Button).PerformClick()
                 End Sub)
        Assert.Equal("About RG9Test", Caption)
    End Sub

End Class
