<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRALNEZOComm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRALNEZOComm))
        Me.txtResults = New System.Windows.Forms.TextBox()
        Me.dgvCars = New System.Windows.Forms.DataGridView()
        Me.lblChoose = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.rtbAgreement = New System.Windows.Forms.RichTextBox()
        Me.txtVin = New System.Windows.Forms.TextBox()
        Me.btnCheckVin = New System.Windows.Forms.Button()
        Me.grpWhichTrans = New System.Windows.Forms.GroupBox()
        Me.btnTransCancel = New System.Windows.Forms.Button()
        Me.btnTransOK = New System.Windows.Forms.Button()
        Me.rbTrans3 = New System.Windows.Forms.RadioButton()
        Me.rbTrans2 = New System.Windows.Forms.RadioButton()
        Me.rbTrans1 = New System.Windows.Forms.RadioButton()
        Me.rtbFirstDownload = New System.Windows.Forms.RichTextBox()
        Me.txtCustName = New System.Windows.Forms.TextBox()
        Me.txtCustPhone = New System.Windows.Forms.TextBox()
        Me.lblCustName = New System.Windows.Forms.Label()
        Me.lblCustPhone = New System.Windows.Forms.Label()
        Me.btnRelicOK = New System.Windows.Forms.Button()
        Me.btnRelicCancel = New System.Windows.Forms.Button()
        Me.mcCalendar = New System.Windows.Forms.MonthCalendar()
        CType(Me.dgvCars, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpWhichTrans.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtResults
        '
        Me.txtResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResults.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResults.Location = New System.Drawing.Point(12, 165)
        Me.txtResults.Multiline = True
        Me.txtResults.Name = "txtResults"
        Me.txtResults.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtResults.Size = New System.Drawing.Size(666, 328)
        Me.txtResults.TabIndex = 0
        '
        'dgvCars
        '
        Me.dgvCars.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvCars.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCars.Location = New System.Drawing.Point(0, 42)
        Me.dgvCars.Name = "dgvCars"
        Me.dgvCars.Size = New System.Drawing.Size(696, 119)
        Me.dgvCars.TabIndex = 1
        '
        'lblChoose
        '
        Me.lblChoose.AutoSize = True
        Me.lblChoose.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChoose.Location = New System.Drawing.Point(-2, 14)
        Me.lblChoose.Name = "lblChoose"
        Me.lblChoose.Size = New System.Drawing.Size(400, 20)
        Me.lblChoose.TabIndex = 2
        Me.lblChoose.Text = "Choose Model && sub-model  to show detail below"
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(582, 13)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(96, 23)
        Me.btnOk.TabIndex = 3
        Me.btnOk.Text = "&OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(501, 13)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'rtbAgreement
        '
        Me.rtbAgreement.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtbAgreement.Location = New System.Drawing.Point(12, 174)
        Me.rtbAgreement.Name = "rtbAgreement"
        Me.rtbAgreement.ReadOnly = True
        Me.rtbAgreement.Size = New System.Drawing.Size(626, 237)
        Me.rtbAgreement.TabIndex = 5
        Me.rtbAgreement.Text = resources.GetString("rtbAgreement.Text")
        '
        'txtVin
        '
        Me.txtVin.Location = New System.Drawing.Point(12, 12)
        Me.txtVin.Name = "txtVin"
        Me.txtVin.Size = New System.Drawing.Size(148, 20)
        Me.txtVin.TabIndex = 7
        '
        'btnCheckVin
        '
        Me.btnCheckVin.Location = New System.Drawing.Point(166, 10)
        Me.btnCheckVin.Name = "btnCheckVin"
        Me.btnCheckVin.Size = New System.Drawing.Size(75, 23)
        Me.btnCheckVin.TabIndex = 8
        Me.btnCheckVin.Text = "Check Vin"
        Me.btnCheckVin.UseVisualStyleBackColor = True
        '
        'grpWhichTrans
        '
        Me.grpWhichTrans.BackColor = System.Drawing.Color.Wheat
        Me.grpWhichTrans.Controls.Add(Me.btnTransCancel)
        Me.grpWhichTrans.Controls.Add(Me.btnTransOK)
        Me.grpWhichTrans.Controls.Add(Me.rbTrans3)
        Me.grpWhichTrans.Controls.Add(Me.rbTrans2)
        Me.grpWhichTrans.Controls.Add(Me.rbTrans1)
        Me.grpWhichTrans.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpWhichTrans.Location = New System.Drawing.Point(58, 78)
        Me.grpWhichTrans.Name = "grpWhichTrans"
        Me.grpWhichTrans.Size = New System.Drawing.Size(360, 175)
        Me.grpWhichTrans.TabIndex = 9
        Me.grpWhichTrans.TabStop = False
        Me.grpWhichTrans.Text = "Choose Which Transmission"
        '
        'btnTransCancel
        '
        Me.btnTransCancel.Location = New System.Drawing.Point(52, 124)
        Me.btnTransCancel.Name = "btnTransCancel"
        Me.btnTransCancel.Size = New System.Drawing.Size(100, 35)
        Me.btnTransCancel.TabIndex = 4
        Me.btnTransCancel.Text = "&Cancel"
        Me.btnTransCancel.UseVisualStyleBackColor = True
        '
        'btnTransOK
        '
        Me.btnTransOK.Location = New System.Drawing.Point(188, 124)
        Me.btnTransOK.Name = "btnTransOK"
        Me.btnTransOK.Size = New System.Drawing.Size(100, 35)
        Me.btnTransOK.TabIndex = 3
        Me.btnTransOK.Text = "&OK"
        Me.btnTransOK.UseVisualStyleBackColor = True
        '
        'rbTrans3
        '
        Me.rbTrans3.AutoSize = True
        Me.rbTrans3.Location = New System.Drawing.Point(16, 79)
        Me.rbTrans3.Name = "rbTrans3"
        Me.rbTrans3.Size = New System.Drawing.Size(166, 28)
        Me.rbTrans3.TabIndex = 2
        Me.rbTrans3.TabStop = True
        Me.rbTrans3.Text = "RadioButton3"
        Me.rbTrans3.UseVisualStyleBackColor = True
        '
        'rbTrans2
        '
        Me.rbTrans2.AutoSize = True
        Me.rbTrans2.Location = New System.Drawing.Point(16, 54)
        Me.rbTrans2.Name = "rbTrans2"
        Me.rbTrans2.Size = New System.Drawing.Size(166, 28)
        Me.rbTrans2.TabIndex = 1
        Me.rbTrans2.TabStop = True
        Me.rbTrans2.Text = "RadioButton2"
        Me.rbTrans2.UseVisualStyleBackColor = True
        '
        'rbTrans1
        '
        Me.rbTrans1.AutoSize = True
        Me.rbTrans1.Checked = True
        Me.rbTrans1.Location = New System.Drawing.Point(16, 29)
        Me.rbTrans1.Name = "rbTrans1"
        Me.rbTrans1.Size = New System.Drawing.Size(166, 28)
        Me.rbTrans1.TabIndex = 0
        Me.rbTrans1.TabStop = True
        Me.rbTrans1.Text = "RadioButton1"
        Me.rbTrans1.UseVisualStyleBackColor = True
        '
        'rtbFirstDownload
        '
        Me.rtbFirstDownload.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtbFirstDownload.Location = New System.Drawing.Point(12, 317)
        Me.rtbFirstDownload.Name = "rtbFirstDownload"
        Me.rtbFirstDownload.ReadOnly = True
        Me.rtbFirstDownload.Size = New System.Drawing.Size(626, 132)
        Me.rtbFirstDownload.TabIndex = 10
        Me.rtbFirstDownload.Text = resources.GetString("rtbFirstDownload.Text")
        '
        'txtCustName
        '
        Me.txtCustName.Location = New System.Drawing.Point(131, 59)
        Me.txtCustName.Name = "txtCustName"
        Me.txtCustName.Size = New System.Drawing.Size(130, 20)
        Me.txtCustName.TabIndex = 11
        '
        'txtCustPhone
        '
        Me.txtCustPhone.Location = New System.Drawing.Point(131, 85)
        Me.txtCustPhone.Name = "txtCustPhone"
        Me.txtCustPhone.Size = New System.Drawing.Size(130, 20)
        Me.txtCustPhone.TabIndex = 12
        '
        'lblCustName
        '
        Me.lblCustName.AutoSize = True
        Me.lblCustName.Location = New System.Drawing.Point(9, 62)
        Me.lblCustName.Name = "lblCustName"
        Me.lblCustName.Size = New System.Drawing.Size(82, 13)
        Me.lblCustName.TabIndex = 13
        Me.lblCustName.Text = "Customer Name"
        '
        'lblCustPhone
        '
        Me.lblCustPhone.AutoSize = True
        Me.lblCustPhone.Location = New System.Drawing.Point(9, 88)
        Me.lblCustPhone.Name = "lblCustPhone"
        Me.lblCustPhone.Size = New System.Drawing.Size(73, 13)
        Me.lblCustPhone.TabIndex = 14
        Me.lblCustPhone.Text = "Serial Number"
        '
        'btnRelicOK
        '
        Me.btnRelicOK.Location = New System.Drawing.Point(131, 121)
        Me.btnRelicOK.Name = "btnRelicOK"
        Me.btnRelicOK.Size = New System.Drawing.Size(96, 23)
        Me.btnRelicOK.TabIndex = 15
        Me.btnRelicOK.Text = "&OK"
        Me.btnRelicOK.UseVisualStyleBackColor = True
        '
        'btnRelicCancel
        '
        Me.btnRelicCancel.Location = New System.Drawing.Point(12, 121)
        Me.btnRelicCancel.Name = "btnRelicCancel"
        Me.btnRelicCancel.Size = New System.Drawing.Size(96, 23)
        Me.btnRelicCancel.TabIndex = 16
        Me.btnRelicCancel.Text = "&Cancel"
        Me.btnRelicCancel.UseVisualStyleBackColor = True
        '
        'mcCalendar
        '
        Me.mcCalendar.Location = New System.Drawing.Point(12, 42)
        Me.mcCalendar.Name = "mcCalendar"
        Me.mcCalendar.TabIndex = 17
        '
        'frmRALNEZOComm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(708, 537)
        Me.Controls.Add(Me.mcCalendar)
        Me.Controls.Add(Me.btnRelicCancel)
        Me.Controls.Add(Me.btnRelicOK)
        Me.Controls.Add(Me.lblCustPhone)
        Me.Controls.Add(Me.lblCustName)
        Me.Controls.Add(Me.txtCustPhone)
        Me.Controls.Add(Me.txtCustName)
        Me.Controls.Add(Me.rtbFirstDownload)
        Me.Controls.Add(Me.grpWhichTrans)
        Me.Controls.Add(Me.btnCheckVin)
        Me.Controls.Add(Me.txtVin)
        Me.Controls.Add(Me.rtbAgreement)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.lblChoose)
        Me.Controls.Add(Me.dgvCars)
        Me.Controls.Add(Me.txtResults)
        Me.Name = "frmRALNEZOComm"
        Me.ShowIcon = False
        Me.Text = "Star Comm"
        Me.TopMost = True
        CType(Me.dgvCars, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpWhichTrans.ResumeLayout(False)
        Me.grpWhichTrans.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtResults As System.Windows.Forms.TextBox
    Friend WithEvents dgvCars As System.Windows.Forms.DataGridView
    Friend WithEvents lblChoose As System.Windows.Forms.Label
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents rtbAgreement As System.Windows.Forms.RichTextBox
    Friend WithEvents btnCheckVin As System.Windows.Forms.Button
    Friend WithEvents txtVin As System.Windows.Forms.TextBox
    Friend WithEvents grpWhichTrans As System.Windows.Forms.GroupBox
    Friend WithEvents rbTrans3 As System.Windows.Forms.RadioButton
    Friend WithEvents rbTrans2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbTrans1 As System.Windows.Forms.RadioButton
    Friend WithEvents btnTransCancel As System.Windows.Forms.Button
    Friend WithEvents btnTransOK As System.Windows.Forms.Button
    Friend WithEvents rtbFirstDownload As System.Windows.Forms.RichTextBox
    Friend WithEvents txtCustName As System.Windows.Forms.TextBox
    Friend WithEvents txtCustPhone As System.Windows.Forms.TextBox
    Friend WithEvents lblCustName As System.Windows.Forms.Label
    Friend WithEvents lblCustPhone As System.Windows.Forms.Label
    Friend WithEvents btnRelicOK As System.Windows.Forms.Button
    Friend WithEvents btnRelicCancel As System.Windows.Forms.Button
    Friend WithEvents mcCalendar As System.Windows.Forms.MonthCalendar

End Class
