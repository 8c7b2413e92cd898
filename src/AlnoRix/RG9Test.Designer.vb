Imports RenleTro
Namespace Global.AlnoRix
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RG9Test
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RG9Test))
        Me.txtSeqNbr = New System.Windows.Forms.TextBox()
        Me.txtLineNbr = New System.Windows.Forms.TextBox()
        Me.txtRefNbr = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtItemType = New System.Windows.Forms.TextBox()
        Me.btnWriteTag = New System.Windows.Forms.Button()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.lblRFID = New System.Windows.Forms.Label()
        Me.btnReadTag = New System.Windows.Forms.Button()
        Me.tmrFlash = New System.Windows.Forms.Timer(Me.components)
        Me.lvTagsRead = New System.Windows.Forms.ListView()
        Me.colTagEPC = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lvCWTags = New System.Windows.Forms.ListView()
        Me.colTagType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colItemType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colRefSeq = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colLineNbr = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colSeqNbr = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtYear = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtWeek = New System.Windows.Forms.TextBox()
        Me.txtSeqRef = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtTagType = New System.Windows.Forms.TextBox()
        Me.lblHost = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.gbWriteTag = New System.Windows.Forms.GroupBox()
        Me.gbWriteTag.SuspendLayout
        Me.SuspendLayout
        '
        'txtSeqNbr
        '
        Me.txtSeqNbr.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtSeqNbr.Location = New System.Drawing.Point(183, 186)
        Me.txtSeqNbr.Name = "txtSeqNbr"
        Me.txtSeqNbr.Size = New System.Drawing.Size(103, 26)
        Me.txtSeqNbr.TabIndex = 39
        Me.txtSeqNbr.Text = "29623358"
        '
        'txtLineNbr
        '
        Me.txtLineNbr.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtLineNbr.Location = New System.Drawing.Point(183, 154)
        Me.txtLineNbr.Name = "txtLineNbr"
        Me.txtLineNbr.Size = New System.Drawing.Size(103, 26)
        Me.txtLineNbr.TabIndex = 38
        Me.txtLineNbr.Text = "30139062"
        '
        'txtRefNbr
        '
        Me.txtRefNbr.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtRefNbr.Location = New System.Drawing.Point(183, 118)
        Me.txtRefNbr.Name = "txtRefNbr"
        Me.txtRefNbr.Size = New System.Drawing.Size(103, 26)
        Me.txtRefNbr.TabIndex = 37
        Me.txtRefNbr.Text = "1052453875"
        '
        'Label4
        '
        Me.Label4.AutoSize = true
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label4.Location = New System.Drawing.Point(80, 157)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(99, 20)
        Me.Label4.TabIndex = 36
        Me.Label4.Text = "Line Number:"
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label3.Location = New System.Drawing.Point(126, 189)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 20)
        Me.Label3.TabIndex = 35
        Me.Label3.Text = "Seq #:"
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label2.Location = New System.Drawing.Point(80, 121)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(97, 20)
        Me.Label2.TabIndex = 34
        Me.Label2.Text = "Reference #:"
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label1.Location = New System.Drawing.Point(98, 89)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 20)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Item Type:"
        '
        'txtItemType
        '
        Me.txtItemType.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtItemType.Location = New System.Drawing.Point(183, 86)
        Me.txtItemType.Name = "txtItemType"
        Me.txtItemType.Size = New System.Drawing.Size(103, 26)
        Me.txtItemType.TabIndex = 32
        Me.txtItemType.Text = "1335438"
        '
        'btnWriteTag
        '
        Me.btnWriteTag.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnWriteTag.Location = New System.Drawing.Point(370, 150)
        Me.btnWriteTag.Name = "btnWriteTag"
        Me.btnWriteTag.Size = New System.Drawing.Size(103, 62)
        Me.btnWriteTag.TabIndex = 40
        Me.btnWriteTag.Text = "Write Tag"
        Me.btnWriteTag.UseVisualStyleBackColor = true
        '
        'lblMessage
        '
        Me.lblMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 14!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblMessage.Location = New System.Drawing.Point(39, 589)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(584, 31)
        Me.lblMessage.TabIndex = 41
        Me.lblMessage.Text = "..."
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblRFID
        '
        Me.lblRFID.BackColor = System.Drawing.Color.Red
        Me.lblRFID.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblRFID.ForeColor = System.Drawing.Color.White
        Me.lblRFID.Location = New System.Drawing.Point(15, 633)
        Me.lblRFID.Name = "lblRFID"
        Me.lblRFID.Size = New System.Drawing.Size(124, 58)
        Me.lblRFID.TabIndex = 42
        Me.lblRFID.Text = "Disconnected."
        Me.lblRFID.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnReadTag
        '
        Me.btnReadTag.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnReadTag.Location = New System.Drawing.Point(26, 20)
        Me.btnReadTag.Name = "btnReadTag"
        Me.btnReadTag.Size = New System.Drawing.Size(103, 62)
        Me.btnReadTag.TabIndex = 43
        Me.btnReadTag.Text = "Read Tag"
        Me.btnReadTag.UseVisualStyleBackColor = true
        '
        'tmrFlash
        '
        Me.tmrFlash.Interval = 500
        '
        'lvTagsRead
        '
        Me.lvTagsRead.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colTagEPC})
        Me.lvTagsRead.FullRowSelect = true
        Me.lvTagsRead.Location = New System.Drawing.Point(589, 133)
        Me.lvTagsRead.Name = "lvTagsRead"
        Me.lvTagsRead.Size = New System.Drawing.Size(286, 194)
        Me.lvTagsRead.TabIndex = 44
        Me.lvTagsRead.UseCompatibleStateImageBehavior = false
        Me.lvTagsRead.View = System.Windows.Forms.View.Details
        '
        'colTagEPC
        '
        Me.colTagEPC.Text = "Tag EPC"
        Me.colTagEPC.Width = 270
        '
        'lvCWTags
        '
        Me.lvCWTags.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colTagType, Me.colItemType, Me.colRefSeq, Me.colLineNbr, Me.colSeqNbr})
        Me.lvCWTags.Location = New System.Drawing.Point(8, 133)
        Me.lvCWTags.Name = "lvCWTags"
        Me.lvCWTags.Size = New System.Drawing.Size(415, 194)
        Me.lvCWTags.TabIndex = 45
        Me.lvCWTags.UseCompatibleStateImageBehavior = false
        Me.lvCWTags.View = System.Windows.Forms.View.Details
        '
        'colTagType
        '
        Me.colTagType.Text = "Tag Type"
        '
        'colItemType
        '
        Me.colItemType.Text = "Item Type"
        '
        'colRefSeq
        '
        Me.colRefSeq.Text = "Ref Nbr"
        Me.colRefSeq.Width = 120
        '
        'colLineNbr
        '
        Me.colLineNbr.Text = "Line Nbr"
        '
        'colSeqNbr
        '
        Me.colSeqNbr.Text = "Seq Nbr"
        '
        'Label5
        '
        Me.Label5.AutoSize = true
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label5.Location = New System.Drawing.Point(718, 460)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(43, 20)
        Me.Label5.TabIndex = 46
        Me.Label5.Text = "Year:"
        Me.Label5.Visible = false
        '
        'txtYear
        '
        Me.txtYear.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtYear.Location = New System.Drawing.Point(769, 457)
        Me.txtYear.Name = "txtYear"
        Me.txtYear.Size = New System.Drawing.Size(103, 26)
        Me.txtYear.TabIndex = 47
        Me.txtYear.Text = "2018"
        Me.txtYear.Visible = false
        '
        'Label6
        '
        Me.Label6.AutoSize = true
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label6.Location = New System.Drawing.Point(711, 489)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(50, 20)
        Me.Label6.TabIndex = 48
        Me.Label6.Text = "Week:"
        Me.Label6.Visible = false
        '
        'Label7
        '
        Me.Label7.AutoSize = true
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label7.Location = New System.Drawing.Point(680, 524)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(81, 20)
        Me.Label7.TabIndex = 49
        Me.Label7.Text = "Seq. Ref:"
        Me.Label7.Visible = false
        '
        'txtWeek
        '
        Me.txtWeek.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtWeek.Location = New System.Drawing.Point(769, 489)
        Me.txtWeek.Name = "txtWeek"
        Me.txtWeek.Size = New System.Drawing.Size(103, 26)
        Me.txtWeek.TabIndex = 50
        Me.txtWeek.Text = "30"
        Me.txtWeek.Visible = false
        '
        'txtSeqRef
        '
        Me.txtSeqRef.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtSeqRef.Location = New System.Drawing.Point(769, 521)
        Me.txtSeqRef.Name = "txtSeqRef"
        Me.txtSeqRef.Size = New System.Drawing.Size(103, 26)
        Me.txtSeqRef.TabIndex = 51
        Me.txtSeqRef.Text = "093069991535"
        Me.txtSeqRef.Visible = false
        '
        'Label8
        '
        Me.Label8.AutoSize = true
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label8.Location = New System.Drawing.Point(103, 32)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(74, 20)
        Me.Label8.TabIndex = 52
        Me.Label8.Text = "Tag Type"
        '
        'txtTagType
        '
        Me.txtTagType.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtTagType.Location = New System.Drawing.Point(183, 29)
        Me.txtTagType.Name = "txtTagType"
        Me.txtTagType.Size = New System.Drawing.Size(103, 26)
        Me.txtTagType.TabIndex = 53
        Me.txtTagType.Text = "75"
        '
        'lblHost
        '
        Me.lblHost.BackColor = System.Drawing.Color.Red
        Me.lblHost.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblHost.ForeColor = System.Drawing.Color.White
        Me.lblHost.Location = New System.Drawing.Point(189, 633)
        Me.lblHost.Name = "lblHost"
        Me.lblHost.Size = New System.Drawing.Size(124, 58)
        Me.lblHost.TabIndex = 54
        Me.lblHost.Text = "APP UNINIT"
        Me.lblHost.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblHost.Visible = false
        '
        'Label9
        '
        Me.Label9.AutoSize = true
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label9.Location = New System.Drawing.Point(100, 101)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(116, 20)
        Me.Label9.TabIndex = 55
        Me.Label9.Text = "(10 digits max)"
        '
        'Label10
        '
        Me.Label10.AutoSize = true
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label10.Location = New System.Drawing.Point(683, 101)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(107, 20)
        Me.Label10.TabIndex = 56
        Me.Label10.Text = "(8 digits max)"
        '
        'gbWriteTag
        '
        Me.gbWriteTag.Controls.Add(Me.Label8)
        Me.gbWriteTag.Controls.Add(Me.txtTagType)
        Me.gbWriteTag.Controls.Add(Me.Label1)
        Me.gbWriteTag.Controls.Add(Me.txtItemType)
        Me.gbWriteTag.Controls.Add(Me.Label2)
        Me.gbWriteTag.Controls.Add(Me.Label3)
        Me.gbWriteTag.Controls.Add(Me.Label4)
        Me.gbWriteTag.Controls.Add(Me.txtRefNbr)
        Me.gbWriteTag.Controls.Add(Me.txtLineNbr)
        Me.gbWriteTag.Controls.Add(Me.txtSeqNbr)
        Me.gbWriteTag.Controls.Add(Me.btnWriteTag)
        Me.gbWriteTag.Font = New System.Drawing.Font("Microsoft Sans Serif", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.gbWriteTag.Location = New System.Drawing.Point(12, 344)
        Me.gbWriteTag.Name = "gbWriteTag"
        Me.gbWriteTag.Size = New System.Drawing.Size(526, 242)
        Me.gbWriteTag.TabIndex = 57
        Me.gbWriteTag.TabStop = false
        Me.gbWriteTag.Text = "Write Tag"
        '
        'RG9Test
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1203, 700)
        Me.Controls.Add(Me.gbWriteTag)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.lblHost)
        Me.Controls.Add(Me.txtSeqRef)
        Me.Controls.Add(Me.txtWeek)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtYear)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lvCWTags)
        Me.Controls.Add(Me.lvTagsRead)
        Me.Controls.Add(Me.btnReadTag)
        Me.Controls.Add(Me.lblRFID)
        Me.Controls.Add(Me.lblMessage)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Name = "RG9Test"
        Me.Text = "RG9Test to Test RG9 API"
        Me.gbWriteTag.ResumeLayout(false)
        Me.gbWriteTag.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents txtSeqNbr As System.Windows.Forms.TextBox
    Friend WithEvents txtLineNbr As System.Windows.Forms.TextBox
    Friend WithEvents txtRefNbr As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtItemType As System.Windows.Forms.TextBox
    Friend WithEvents btnWriteTag As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents lblRFID As System.Windows.Forms.Label
    Friend WithEvents btnReadTag As System.Windows.Forms.Button
    Friend WithEvents tmrFlash As System.Windows.Forms.Timer
    Friend WithEvents lvTagsRead As System.Windows.Forms.ListView
    Friend WithEvents colTagEPC As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvCWTags As System.Windows.Forms.ListView
    Friend WithEvents colItemType As System.Windows.Forms.ColumnHeader
    Friend WithEvents colLineNbr As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSeqNbr As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtYear As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtWeek As System.Windows.Forms.TextBox
    Friend WithEvents txtSeqRef As System.Windows.Forms.TextBox
    Friend WithEvents colRefSeq As System.Windows.Forms.ColumnHeader
    Friend WithEvents colTagType As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtTagType As System.Windows.Forms.TextBox
    Friend WithEvents lblHost As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents gbWriteTag As System.Windows.Forms.GroupBox

End Class
End Namespace
