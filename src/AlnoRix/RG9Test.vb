' A Windows Forms test screen for an RFID reader reached through an RG900_API object, which is
' created and started on Load and shut down on FormClosing. Once the form is shown, a licence
' check runs and closes the form if it fails. Reader events can arrive off the UI thread, so each
' handler re-posts itself to the UI thread before touching controls. The last reported reader
' state is kept in a field that both the state handler and the flash timer read. The write group
' is enabled only while the reader reports itself connected.
Imports RenleTro
Imports RenleTro.CabineTRACK.Alvinix

Namespace Global.AlnoRix
Public Class RG9Test
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts empty, so the first non-empty state reported is always applied. StateChange compares
    ''' against it to drop repeats, and tmrFlash_Tick reads it to pick which colours to alternate.
    ''' </summary>
    Private cReaderCurrentState As String = String.Empty
    Private lic As clsIntelliLockLicense
    Private sErrMsg As String = String.Empty

    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below bind to the reader's events once Load
    ''' assigns the instance.
    ''' </summary>
    Private WithEvents mRG9xx As RG900_API

    Private Sub RG9Test_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Writing stays off until the reader reports CONNECTED through StateChange or True
            ' through ConnectionStatusChanged.
            gbWriteTag.Enabled = False
            mRG9xx = New RG900_API
            ' If startup throws, the message is shown and the form still opens without a working
            ' reader.
            mRG9xx.Startup_RFIDReader()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shown fires after Load, so the reader is already started when the check fails. Me.Close then
    ''' raises FormClosing, which shuts the reader down.
    ''' </summary>
    Private Sub LicensedForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            ' Create the licensing object
            lic = New clsIntelliLockLicense

            ' Check to see if us valid
            If lic.CheckLicense(sErrMsg) = False Then
                ' It's not so display a window showing the "Hardware ID"
                lic.DisplayHardwareKey()

                ' Close the form
                Me.Close()
            End If
        Catch ex As Exception
            MsgBox("Error checking the license: " & ex.Message, MsgBoxStyle.OkOnly, "IntelliLock")
        End Try
    End Sub

    Private Sub RG9Test_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' If creating the reader in Load failed, mRG9xx is Nothing and this call throws, which
            ' the Catch reports.
            mRG9xx.ShutdownReader()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub TagRead(ByVal lstData As List(Of String)) Handles mRG9xx.TagRead
        Try
            ' BeginInvoke queues the same handler with the same list on the UI thread and does not
            ' wait. The Return makes the rest run only on that second, UI-thread pass.
            If (Me.InvokeRequired) Then Me.BeginInvoke(New RG900_API.TagReadDelegate(AddressOf TagRead), {lstData}) : Return

            ' When more than one tag is read, neither list gets an entry and the count is not shown.
            If lstData.Count > 1 Then
                lblMessage.Text = "More than 1 RFID tag read."
            Else

                ' An empty list reaches this branch too, adds nothing, and shows a count of 0.
                For Each tag As String In lstData
                    ' temporary workaround: attempt to parse tag to a Alvinix128 (which is just the base class of a RG9Item tag)
                    '    if parsing fails, then the most likely reason is that this is an RG9Sign tag, or the tag is not Primed.
                    Dim c128 As Alvinix128 = Nothing

                    Try
                        ' A tag that cannot be converted, whether the call returns Nothing or
                        ' throws, ends up in lvTagsRead.
                        c128 = RenleTro.CabineTRACK.Alvinix.Alvinix128.TryConvertTagHexToAlvinix128(tag)
                    Catch ex As Exception
                    End Try
                    If c128 IsNot Nothing Then
                        ' must be an RG9Item tag, add to list of Alvinix-Item tags
                        Dim lvi As ListViewItem = New ListViewItem(New String() {c128.TagType, c128.ItemType, c128.ReferenceNumber, c128.LineNumber, c128.SequenceNbr})
                        If lvi IsNot Nothing Then lvCWTags.Items.Add(lvi)
                    Else
                        ' unknown tag type, add to list of general, 'unknown' tags
                        lvTagsRead.Items.Add(tag)
                    End If
                Next

                ' For example, a single converted tag shows "RFID Tag Count: 1."
                lblMessage.Text = "RFID Tag Count: " & lstData.Count.ToString() & "."
            End If

        Catch ex As Exception
            MsgBox("TagRead Function: " & ex.Message, MsgBoxStyle.OkOnly, "IntelliLock")
        End Try
    End Sub

    Private Sub WriteDataResponse(ByVal sender As RG900_API, ByVal bSucceeded As Boolean, ByVal DataWritten As UShort(), ByVal ErrorMessage As String) Handles mRG9xx.WriteDataResponse
        Try
            ' The argument array must follow the delegate's parameter order: sender, success flag,
            ' data, message.
            If Me.InvokeRequired Then Me.BeginInvoke(New RG900_API.WriteDataResponseDelegate(AddressOf WriteDataResponse), {sender, bSucceeded, DataWritten, ErrorMessage}) : Return

            If bSucceeded Then
                lblMessage.Text = "RFID Tag Write Succeeded."
            Else
                lblMessage.Text = "RFID Tag Write Failed."
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub StateChange(ByVal sender As RG900_API, ByVal sNewState As String) Handles mRG9xx.StateChange
        Try
            If Me.InvokeRequired Then Me.BeginInvoke(New RG900_API.StateChangeDelegate(AddressOf StateChange), {sender, sNewState}) : Return

            ' A repeated state returns here, so the label, timer and write group keep their
            ' current settings.
            If sNewState = cReaderCurrentState Then Return

            ' Writing is disabled on every new state; only the CONNECTED case below turns it back
            ' on.
            gbWriteTag.Enabled = False
            cReaderCurrentState = sNewState

            Select Case cReaderCurrentState
                Case RG900_API.ILLEGAL_READ, RG900_API.READER_ERROR, RG900_API.DISCONNECTED
                    lblRFID.BackColor = Color.Red
                    lblRFID.ForeColor = Color.White
                    lblRFID.Text = sNewState

                Case RG900_API.GOOD_READ
                    ' Turns on flashing; tmrFlash_Tick then alternates between Green and LimeGreen
                    ' while the state stays GOOD_READ.
                    tmrFlash.Enabled = True
                    lblRFID.Text = "Good Read (Awaiting Key Tag)..."
                    lblRFID.BackColor = Color.Green
                    lblRFID.ForeColor = Color.Black

                Case RG900_API.BAD_TAGS
                    tmrFlash.Enabled = True
                    lblRFID.Text = "Bad Tags (Awaiting Key Tag)..."
                    lblRFID.BackColor = Color.Yellow
                    lblRFID.ForeColor = Color.Black

                Case RG900_API.CONNECTED
                    ' Stops any flashing left from a read state and sets a steady green.
                    tmrFlash.Enabled = False
                    lblRFID.Text = "Connected."
                    lblRFID.BackColor = Color.Green
                    lblRFID.ForeColor = Color.Black
                    gbWriteTag.Enabled = True
            End Select

        Catch ex As Exception
            MsgBox("StateChange Function: " & ex.Message, MsgBoxStyle.OkOnly, "IntelliLock")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the same label and write group as StateChange but leaves cReaderCurrentState unchanged.
    ''' For example, after CONNECTED and then a False here, a later StateChange of CONNECTED is
    ''' dropped as a repeat.
    ''' </summary>
    Private Sub ConnectionStatusChanged(ByVal bIsConnected As Boolean) Handles mRG9xx.ConnectionStatusChanged
        Try
            If Me.InvokeRequired Then Me.BeginInvoke(New RG900_API.ConnectionStatusChangedDelegate(AddressOf ConnectionStatusChanged), {bIsConnected}) : Return

            If bIsConnected Then
                lblRFID.Text = "Connected."
                lblRFID.BackColor = Color.Green
                lblRFID.ForeColor = Color.Black
                gbWriteTag.Enabled = True
            Else
                lblRFID.Text = "Disconnected."
                lblRFID.BackColor = Color.Red
                lblRFID.ForeColor = Color.White
                gbWriteTag.Enabled = False
            End If

        Catch ex As Exception
            MsgBox("ConnectionStatusChanged Function: " & ex.Message, MsgBoxStyle.OkOnly, "IntelliLock")
        End Try
    End Sub

    Private Sub btnReadTag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadTag.Click
        Try
            ' The button caption doubles as the toggle state, so both caption strings must match
            ' these literals exactly.
            If btnReadTag.Text = "Read Tag" Then
                mRG9xx.Enable_RFIDAutoScan()
                btnReadTag.Text = "Stop Reading"
            Else
                mRG9xx.Disable_RFIDAutoScan()
                btnReadTag.Text = "Read Tag"
            End If
        Catch ex As Exception
            MsgBox("btnReadTag_Click Function: " & ex.Message, MsgBoxStyle.OkOnly, "IntelliLock")
        End Try
    End Sub

    ''' <summary>
    ''' Only GOOD_READ and BAD_TAGS are acted on. Each tick swaps between two shades, for example
    ''' Yellow to LightYellow and back, and every other state leaves the label untouched.
    ''' </summary>
    Private Sub tmrFlash_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrFlash.Tick
        If cReaderCurrentState = RG900_API.GOOD_READ Then
            lblRFID.ForeColor = Color.Black
            If lblRFID.BackColor = Color.Green Then
                lblRFID.BackColor = Color.LimeGreen
            Else
                lblRFID.BackColor = Color.Green
            End If
        End If

        If cReaderCurrentState = RG900_API.BAD_TAGS Then
            lblRFID.ForeColor = Color.Black
            If lblRFID.BackColor = Color.Yellow Then
                lblRFID.BackColor = Color.LightYellow
            Else
                lblRFID.BackColor = Color.Yellow
            End If
        End If
    End Sub

    Private Sub btnWriteTag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteTag.Click
        Try
            ' The text box values are passed as entered, and lblMessage changes only when
            ' WriteDataResponse fires.
            mRG9xx.StartWriteTag(5000, txtTagType.Text, txtItemType.Text, txtRefNbr.Text, txtLineNbr.Text, txtSeqNbr.Text)
        Catch ex As Exception
            MsgBox("btnWriteTag_Click Function: " & ex.Message, MsgBoxStyle.OkOnly, "IntelliLock")
        End Try
    End Sub

End Class
End Namespace
