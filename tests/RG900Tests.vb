Imports AlnoRix

''' <summary>
''' RG9Test, RG900_API and MXeControl as the program joins them, against the RG900 stand-in. The
''' handlers run as the form's events would run them, without showing the form (behind the
''' licence check); the licence test shows it.
''' </summary>
<Collection("RG900")>
Public Class RG900Tests
    Implements IDisposable

    ''' <summary>
    ''' These are the same tag-file lines MercuryTests uses: EPC words followed by TID words.
    ''' </summary>
    Private Const ALVINIX_TAG As String = "4108 4000 0000 0061 3431 3733 3035 3031 3032 E280 1160 2000 1234 5678 9ABC"
    Private Const SGTIN_TAG As String = "3000 3074 257B F719 4E40 0000 1A85 E280 1160 2000 0000 0000 0002"
    ''' <summary>
    ''' The form's handlers and the fields read below are private instance members, so the tests
    ''' reach them by reflection.
    ''' </summary>
    Private Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    Private Form As RG9Test
    Private Api As RG900_API
    Private Ctrl As MXeControl

    ''' <summary>Shuts the reader down after each test, as closing the form does.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' When a form was made, its FormClosing handler shuts the reader down. Otherwise, the
        ' RG900_API started directly is shut down instead.
        If Form IsNot Nothing AndAlso Not Form.IsDisposed Then
            GetType(RG9Test).GetMethod("RG9Test_FormClosing", Hidden).Invoke(Form, {Form, New FormClosingEventArgs(CloseReason.UserClosing, False)})
            Form.Dispose()
        ElseIf Api IsNot Nothing Then
            Api.ShutdownReader()
        End If
        ' An MXeControl started on its own is given 2000 ms to shut down.
        If Ctrl IsNot Nothing Then Ctrl.ShutdownWithWait(2000)
        ' The worker lets go of the device once it has stopped.
        System.Threading.Thread.Sleep(500)
    End Sub

    Private Shared Sub PutInField(ParamArray Tags As String())
        Dim TagFile As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".txt")
        IO.File.WriteAllLines(TagFile, Tags)
        Environment.SetEnvironmentVariable("RG900_TAGS", TagFile)
    End Sub

    ''' <summary>Pumps the form's messages until Condition holds.</summary>
    Private Shared Sub WaitFor(Condition As Func(Of Boolean), What As String, Optional Timeout_ms As Integer = 15000)
        Dim Deadline As Date = Date.Now.AddMilliseconds(Timeout_ms)
        Do Until Condition()
            If Date.Now > Deadline Then Throw New TimeoutException(What)
            ' DoEvents runs pending messages on the test thread, so the form's handlers and
            ' updates can run while Condition is polled.
            Application.DoEvents()
            System.Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Sub Handle(Handler As String)
        ' Each handler is called with the form as sender and EventArgs.Empty, as a click would
        ' pass them.
        GetType(RG9Test).GetMethod(Handler, Hidden).Invoke(Form, {Form, EventArgs.Empty})
    End Sub

    ''' <summary>A form with its window handle, loaded (reader started) and connected.</summary>
    Private Sub LoadForm()
        Form = New RG9Test
        ' Reading Handle creates the window without showing it, so the form can take messages
        ' while WaitFor pumps them.
        Dim WindowHandle As IntPtr = Form.Handle
        Handle("RG9Test_Load")
        ' Loading is done only when the label reads "Connected." and the write group box is
        ' enabled.
        WaitFor(Function() Form.lblRFID.Text = "Connected." AndAlso Form.gbWriteTag.Enabled, "Connected.")
        ' The test reaches the form's RG900_API through its private _mRG9xx field.
        Api = DirectCast(GetType(RG9Test).GetField("_mRG9xx", Hidden).GetValue(Form), RG900_API)
    End Sub

    Private Function ReadOnce() As String
        ' Waiting for idle keeps the click from landing while the reader is busy with something
        ' else.
        WaitFor(Function() Api.mRG900Ctrl.IsIdle, "the reader idle")
        ' Clearing the label makes the StartsWith check wait for this read's message rather than
        ' an earlier one.
        Form.lblMessage.Text = ""
        Handle("btnReadTag_Click")
        ' The label text read after the second click is what the method returns.
        WaitFor(Function() Form.lblMessage.Text.StartsWith("RFID Tag Count"), "a read")
        Handle("btnReadTag_Click")
        Return Form.lblMessage.Text
    End Function

    Private Function FirstRow() As String()
        ' This takes the text of every subitem in the first row of the list view, and fails if the
        ' list is empty.
        Return Form.lvCWTags.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray()
    End Function

    <Fact>
    Public Sub LoadConnectsAndSavesTheReaderSerialNumber()
        PutInField(ALVINIX_TAG)
        ' Clearing the saved serial number means Load has to find the reader and save its serial
        ' again.
        App.Configuration.RG900_SerialNumber = ""
        LoadForm()
        Assert.Equal(Drawing.Color.Green, Form.lblRFID.BackColor)
        Assert.Equal("RG900001", App.Configuration.RG900_SerialNumber)
    End Sub

    <Fact>
    Public Sub ReadTagListsTheAlvinixTagFields()
        PutInField(ALVINIX_TAG)
        LoadForm()
        Assert.Equal("RFID Tag Count: 1.", ReadOnce())
        Assert.Equal({"@", "a", "417305", "01", "02"}, FirstRow())
        ' The read must not add anything to lvTagsRead.
        Assert.Equal(0, Form.lvTagsRead.Items.Count)
    End Sub

    <Fact>
    Public Sub WriteTagWritesTheFieldsAndReadsThemBack()
        PutInField(ALVINIX_TAG)
        LoadForm()
        Form.txtTagType.Text = "!" : Form.txtItemType.Text = "b" : Form.txtRefNbr.Text = "520042"
        Form.txtLineNbr.Text = "07" : Form.txtSeqNbr.Text = "11"
        ' The write's response, then the read-back's.
        Dim Results As New List(Of Boolean)
        ' Ok flags are collected in order: the write's response, then the read-back's.
        AddHandler Api.WriteDataResponse, Sub(s, Ok, Data, Msg) Results.Add(Ok)
        Handle("btnWriteTag_Click")
        WaitFor(Function() Results.Count = 2, "the write and its read-back")
        Assert.Equal({True, True}, Results)
        Assert.Equal("RFID Tag Write Succeeded.", Form.lblMessage.Text)
        ReadOnce()
        ' A fresh read shows the five new fields in the first row.
        Assert.Equal({"!", "b", "520042", "07", "11"}, FirstRow())
    End Sub

    <Fact>
    Public Sub WriteTagFailsWithTwoTagsInTheField()
        ' With two tags in the field, the write has to report failure.
        PutInField(ALVINIX_TAG, SGTIN_TAG)
        LoadForm()
        Form.txtTagType.Text = "@" : Form.txtItemType.Text = "a" : Form.txtRefNbr.Text = "417305"
        Form.txtLineNbr.Text = "01" : Form.txtSeqNbr.Text = "03"
        Handle("btnWriteTag_Click")
        WaitFor(Function() Form.lblMessage.Text = "RFID Tag Write Failed.", "the failed write")
    End Sub

    <Fact>
    Public Sub ShownWithTheRefusingLicenceClosesTheForm()
        PutInField(ALVINIX_TAG)
        ' This form is not loaded by LoadForm. Show raises its own events, which include the
        ' licence check.
        Form = New RG9Test
        ' The hardware ID message box is answered as a user would.
        Dim Answer As New Timer With {.Interval = 200}
        ' Every 200 ms, every open form other than the test's form is closed, which answers the
        ' hardware ID message box.
        AddHandler Answer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot Form).ToList().ForEach(Sub(f) f.Close())
        Answer.Start()
        Form.Show()
        ' The licence check refuses, so the form closes and disposes itself.
        WaitFor(Function() Form.IsDisposed, "the form to close")
        ' Disposing the timer stops it from closing forms in later tests.
        Answer.Dispose()
    End Sub

    ''' <summary>RG900_API started as RG9Test starts it, connected.</summary>
    Private Sub StartApi()
        Api = New RG900_API
        Api.Startup_RFIDReader()
        WaitFor(Function() Api.ReaderState = RG900_API.CONNECTED, "connected")
    End Sub

    <Fact>
    Public Sub ApiHexAndAsciiWritesAreConfirmedByTheReadBack()
        PutInField(ALVINIX_TAG)
        StartApi()
        ' Each write's response, then its read-back's with the data written.
        Dim Results As New List(Of String)
        ' Each entry holds the Ok flag followed by the data written, as 4-digit hex words joined
        ' together.
        AddHandler Api.WriteDataResponse, Sub(s, Ok, Data, Msg) Results.Add(Ok & " " & If(Data Is Nothing, "", String.Concat(Data.Select(Function(w) w.ToString("X4")))))
        Api.StartWriteTag(3000, "3074257BF7194E4000001A86")
        WaitFor(Function() Results.Count = 2, "the hex write and its read-back")
        Api.StartWriteAsciiTag(3000, "RG9 TEST")
        WaitFor(Function() Results.Count = 4, "the ASCII write and its read-back")
        ' Results(1) and Results(3) are the read-backs; indexes 0 and 2 are the writes' own
        ' responses.
        Assert.Equal("True 3074257BF7194E4000001A86", Results(1))
        ' The eight characters of "RG9 TEST" come back right-aligned after eight spaces (hex 20),
        ' filling 16 bytes.
        Assert.Equal("True 20202020202020205247392054455354", Results(3))
    End Sub

    <Fact>
    Public Sub AReadBackThatFindsNoTagStopsTheRead()
        ' A TID with no known header: the write finds the tag, the read-back drops it.
        PutInField("3000 3074 257B F719 4E40 0000 1A85 E200 0000 0000 0000 0000 0001")
        StartApi()
        Dim Results As New List(Of Boolean), TimedOut As Boolean
        AddHandler Api.WriteDataResponse, Sub(s, Ok, Data, Msg) Results.Add(Ok)
        AddHandler Api.RFIDProcessTimeout, Sub(s) TimedOut = True
        Api.StartWriteTag(3000, "3074257BF7194E4000001A86")
        WaitFor(Function() Results.Count = 1, "the write")
        ' The 2 s pause gives a timeout time to fire if the read were still running.
        System.Threading.Thread.Sleep(2000)
        Assert.False(TimedOut)
        Assert.True(Api.mRG900Ctrl.IsIdle)
    End Sub

    <Fact>
    Public Sub SetReaderPowerSavesItAndRestartsTheReaderWithIt()
        PutInField(ALVINIX_TAG)
        StartApi()
        Api.SetReaderPower(21.5)
        ' The configuration file is read back from disk, which shows the power was saved and not
        ' only held in memory.
        Assert.Equal(21.5, RenleTro.Utility.XmlHelper.XmlDeserialize(Of App)(IO.File.ReadAllText(App.ConfigurationFile)).RG900_TxPower_dBm)
        ' Setting the power restarts the reader, so the test waits for it to be connected and idle
        ' again.
        WaitFor(Function() Api.mRG900Ctrl.IsConnected AndAlso Api.mRG900Ctrl.IsIdle, "restarted")
        Assert.Equal(21.5, Api.mRG900Ctrl.TxPower)
        ' The device link is taken from MXeControl's private mMercuryComm field.
        Dim Comm = DirectCast(GetType(MXeControl).GetField("mMercuryComm", Hidden).GetValue(Api.mRG900Ctrl), RenleTro.RFID.ThingMagic.MercuryComm)
        Dim Power_cdBm As UShort
        Assert.True(Comm.GetReadTxPower(Power_cdBm))
        ' 21.5 dBm appears on the device as 2150 hundredths of a dBm.
        Assert.Equal(2150US, Power_cdBm)
    End Sub

    <Fact>
    Public Sub MXeControlKillsTheTag()
        PutInField(ALVINIX_TAG)
        ' The serial number chooses which device Start connects to.
        Ctrl = New MXeControl With {.SerialNumber = "RG900001"}
        Dim Killed As Boolean?
        AddHandler Ctrl.KillTagResponse, Sub(s, Tag, Ok, Msg) Killed = Ok
        Ctrl.Start()
        WaitFor(Function() Ctrl.IsConnected AndAlso Ctrl.IsIdle, "connected")
        Ctrl.StartKillTag(5000, "4108 40000000006134313733303530313032")
        ' Killed stays Nothing until KillTagResponse fires, so HasValue marks the moment the
        ' response arrives.
        WaitFor(Function() Killed.HasValue, "the kill")
        Assert.True(Killed.Value)
    End Sub

End Class
