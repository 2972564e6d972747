<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCHttpTest
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCHttpTest))
        Me.cmdRead = New System.Windows.Forms.Button()
        Me.txtRes = New System.Windows.Forms.TextBox()
        Me.cmdLogin = New System.Windows.Forms.Button()
        Me.lstError = New System.Windows.Forms.ListBox()
        Me.cmdToDB = New System.Windows.Forms.Button()
        Me.cmdReadDB = New System.Windows.Forms.Button()
        Me.cmdPassCode = New System.Windows.Forms.Button()
        Me.txtPassCode = New System.Windows.Forms.TextBox()
        Me.cmdGetCount = New System.Windows.Forms.Button()
        Me.txtStartDT = New System.Windows.Forms.TextBox()
        Me.txtEndDT = New System.Windows.Forms.TextBox()
        Me.cmdLogout = New System.Windows.Forms.Button()
        Me.cmdGetData = New System.Windows.Forms.Button()
        Me.cmdSaveData = New System.Windows.Forms.Button()
        Me.cmdRefreshToken = New System.Windows.Forms.Button()
        Me.cmdRegist = New System.Windows.Forms.Button()
        Me.numPageIndex = New System.Windows.Forms.NumericUpDown()
        Me.numPageCount = New System.Windows.Forms.NumericUpDown()
        CType(Me.numPageIndex, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numPageCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdRead
        '
        Me.cmdRead.Location = New System.Drawing.Point(841, 25)
        Me.cmdRead.Name = "cmdRead"
        Me.cmdRead.Size = New System.Drawing.Size(93, 38)
        Me.cmdRead.TabIndex = 0
        Me.cmdRead.Text = "HTTPS Request"
        Me.cmdRead.UseVisualStyleBackColor = True
        '
        'txtRes
        '
        Me.txtRes.Location = New System.Drawing.Point(12, 156)
        Me.txtRes.Multiline = True
        Me.txtRes.Name = "txtRes"
        Me.txtRes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtRes.Size = New System.Drawing.Size(761, 527)
        Me.txtRes.TabIndex = 1
        '
        'cmdLogin
        '
        Me.cmdLogin.Location = New System.Drawing.Point(31, 25)
        Me.cmdLogin.Name = "cmdLogin"
        Me.cmdLogin.Size = New System.Drawing.Size(93, 38)
        Me.cmdLogin.TabIndex = 2
        Me.cmdLogin.Text = "Login"
        Me.cmdLogin.UseVisualStyleBackColor = True
        '
        'lstError
        '
        Me.lstError.FormattingEnabled = True
        Me.lstError.ItemHeight = 12
        Me.lstError.Location = New System.Drawing.Point(779, 156)
        Me.lstError.Name = "lstError"
        Me.lstError.Size = New System.Drawing.Size(276, 160)
        Me.lstError.TabIndex = 3
        '
        'cmdToDB
        '
        Me.cmdToDB.Location = New System.Drawing.Point(940, 25)
        Me.cmdToDB.Name = "cmdToDB"
        Me.cmdToDB.Size = New System.Drawing.Size(93, 38)
        Me.cmdToDB.TabIndex = 4
        Me.cmdToDB.Text = "ToDB"
        Me.cmdToDB.UseVisualStyleBackColor = True
        '
        'cmdReadDB
        '
        Me.cmdReadDB.Location = New System.Drawing.Point(940, 77)
        Me.cmdReadDB.Name = "cmdReadDB"
        Me.cmdReadDB.Size = New System.Drawing.Size(93, 38)
        Me.cmdReadDB.TabIndex = 5
        Me.cmdReadDB.Text = "ReadDB"
        Me.cmdReadDB.UseVisualStyleBackColor = True
        '
        'cmdPassCode
        '
        Me.cmdPassCode.Location = New System.Drawing.Point(248, 25)
        Me.cmdPassCode.Name = "cmdPassCode"
        Me.cmdPassCode.Size = New System.Drawing.Size(93, 38)
        Me.cmdPassCode.TabIndex = 6
        Me.cmdPassCode.Text = "PassCode"
        Me.cmdPassCode.UseVisualStyleBackColor = True
        '
        'txtPassCode
        '
        Me.txtPassCode.Font = New System.Drawing.Font("ＭＳ ゴシック", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtPassCode.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.txtPassCode.Location = New System.Drawing.Point(166, 35)
        Me.txtPassCode.MaxLength = 6
        Me.txtPassCode.Name = "txtPassCode"
        Me.txtPassCode.Size = New System.Drawing.Size(76, 28)
        Me.txtPassCode.TabIndex = 7
        '
        'cmdGetCount
        '
        Me.cmdGetCount.Location = New System.Drawing.Point(31, 90)
        Me.cmdGetCount.Name = "cmdGetCount"
        Me.cmdGetCount.Size = New System.Drawing.Size(93, 38)
        Me.cmdGetCount.TabIndex = 8
        Me.cmdGetCount.Text = "GetCount"
        Me.cmdGetCount.UseVisualStyleBackColor = True
        '
        'txtStartDT
        '
        Me.txtStartDT.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtStartDT.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.txtStartDT.Location = New System.Drawing.Point(129, 83)
        Me.txtStartDT.MaxLength = 12
        Me.txtStartDT.Name = "txtStartDT"
        Me.txtStartDT.Size = New System.Drawing.Size(113, 23)
        Me.txtStartDT.TabIndex = 9
        Me.txtStartDT.Text = "202411010000"
        '
        'txtEndDT
        '
        Me.txtEndDT.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtEndDT.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.txtEndDT.Location = New System.Drawing.Point(129, 112)
        Me.txtEndDT.MaxLength = 12
        Me.txtEndDT.Name = "txtEndDT"
        Me.txtEndDT.Size = New System.Drawing.Size(113, 23)
        Me.txtEndDT.TabIndex = 10
        Me.txtEndDT.Text = "202412271500"
        '
        'cmdLogout
        '
        Me.cmdLogout.Location = New System.Drawing.Point(446, 90)
        Me.cmdLogout.Name = "cmdLogout"
        Me.cmdLogout.Size = New System.Drawing.Size(93, 38)
        Me.cmdLogout.TabIndex = 11
        Me.cmdLogout.Text = "Logout"
        Me.cmdLogout.UseVisualStyleBackColor = True
        '
        'cmdGetData
        '
        Me.cmdGetData.Location = New System.Drawing.Point(248, 90)
        Me.cmdGetData.Name = "cmdGetData"
        Me.cmdGetData.Size = New System.Drawing.Size(93, 38)
        Me.cmdGetData.TabIndex = 12
        Me.cmdGetData.Text = "GetData"
        Me.cmdGetData.UseVisualStyleBackColor = True
        '
        'cmdSaveData
        '
        Me.cmdSaveData.Location = New System.Drawing.Point(742, 25)
        Me.cmdSaveData.Name = "cmdSaveData"
        Me.cmdSaveData.Size = New System.Drawing.Size(93, 38)
        Me.cmdSaveData.TabIndex = 13
        Me.cmdSaveData.Text = "SaveData"
        Me.cmdSaveData.UseVisualStyleBackColor = True
        '
        'cmdRefreshToken
        '
        Me.cmdRefreshToken.Location = New System.Drawing.Point(587, 90)
        Me.cmdRefreshToken.Name = "cmdRefreshToken"
        Me.cmdRefreshToken.Size = New System.Drawing.Size(93, 38)
        Me.cmdRefreshToken.TabIndex = 14
        Me.cmdRefreshToken.Text = "RefreshToken"
        Me.cmdRefreshToken.UseVisualStyleBackColor = True
        '
        'cmdRegist
        '
        Me.cmdRegist.Location = New System.Drawing.Point(686, 90)
        Me.cmdRegist.Name = "cmdRegist"
        Me.cmdRegist.Size = New System.Drawing.Size(93, 38)
        Me.cmdRegist.TabIndex = 15
        Me.cmdRegist.Text = "Regist"
        Me.cmdRegist.UseVisualStyleBackColor = True
        '
        'numPageIndex
        '
        Me.numPageIndex.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.numPageIndex.Location = New System.Drawing.Point(416, 25)
        Me.numPageIndex.Name = "numPageIndex"
        Me.numPageIndex.Size = New System.Drawing.Size(141, 23)
        Me.numPageIndex.TabIndex = 16
        '
        'numPageCount
        '
        Me.numPageCount.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.numPageCount.Location = New System.Drawing.Point(416, 54)
        Me.numPageCount.Maximum = New Decimal(New Integer() {2147483647, 0, 0, 0})
        Me.numPageCount.Name = "numPageCount"
        Me.numPageCount.Size = New System.Drawing.Size(141, 23)
        Me.numPageCount.TabIndex = 17
        '
        'frmCHttpTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1067, 744)
        Me.Controls.Add(Me.numPageCount)
        Me.Controls.Add(Me.numPageIndex)
        Me.Controls.Add(Me.cmdRegist)
        Me.Controls.Add(Me.cmdRefreshToken)
        Me.Controls.Add(Me.cmdSaveData)
        Me.Controls.Add(Me.cmdGetData)
        Me.Controls.Add(Me.cmdLogout)
        Me.Controls.Add(Me.txtEndDT)
        Me.Controls.Add(Me.txtStartDT)
        Me.Controls.Add(Me.cmdGetCount)
        Me.Controls.Add(Me.txtPassCode)
        Me.Controls.Add(Me.cmdPassCode)
        Me.Controls.Add(Me.cmdReadDB)
        Me.Controls.Add(Me.cmdToDB)
        Me.Controls.Add(Me.lstError)
        Me.Controls.Add(Me.cmdLogin)
        Me.Controls.Add(Me.txtRes)
        Me.Controls.Add(Me.cmdRead)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmCHttpTest"
        Me.Text = "HttpTest"
        CType(Me.numPageIndex, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numPageCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdRead As Button
    Friend WithEvents txtRes As TextBox
    Friend WithEvents cmdLogin As Button
    Friend WithEvents lstError As ListBox
    Friend WithEvents cmdToDB As Button
    Friend WithEvents cmdReadDB As Button
    Friend WithEvents cmdPassCode As Button
    Friend WithEvents txtPassCode As TextBox
    Friend WithEvents cmdGetCount As Button
    Friend WithEvents txtStartDT As TextBox
    Friend WithEvents txtEndDT As TextBox
    Friend WithEvents cmdLogout As Button
    Friend WithEvents cmdGetData As Button
    Friend WithEvents cmdSaveData As Button
    Friend WithEvents cmdRefreshToken As Button
    Friend WithEvents cmdRegist As Button
    Friend WithEvents numPageIndex As NumericUpDown
    Friend WithEvents numPageCount As NumericUpDown
End Class
