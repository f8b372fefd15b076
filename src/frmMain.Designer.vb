<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.chkPartialImport = New System.Windows.Forms.CheckBox()
        Me.lblOffconSurvey = New System.Windows.Forms.Label()
        Me.barOffconSurvey = New System.Windows.Forms.ProgressBar()
        Me.lblOnconSurvey = New System.Windows.Forms.Label()
        Me.barOnconSurvey = New System.Windows.Forms.ProgressBar()
        Me.lblRepCalls = New System.Windows.Forms.Label()
        Me.barRepCalls = New System.Windows.Forms.ProgressBar()
        Me.lblExport = New System.Windows.Forms.Label()
        Me.barExport = New System.Windows.Forms.ProgressBar()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'chkPartialImport
        '
        Me.chkPartialImport.AutoSize = True
        Me.chkPartialImport.Location = New System.Drawing.Point(12, 12)
        Me.chkPartialImport.Name = "chkPartialImport"
        Me.chkPartialImport.Size = New System.Drawing.Size(90, 17)
        Me.chkPartialImport.TabIndex = 0
        Me.chkPartialImport.Text = "Partial import"
        Me.chkPartialImport.UseVisualStyleBackColor = True
        '
        'lblOffconSurvey
        '
        Me.lblOffconSurvey.AutoSize = True
        Me.lblOffconSurvey.Location = New System.Drawing.Point(12, 44)
        Me.lblOffconSurvey.Name = "lblOffconSurvey"
        Me.lblOffconSurvey.Size = New System.Drawing.Size(74, 13)
        Me.lblOffconSurvey.TabIndex = 1
        Me.lblOffconSurvey.Text = "Offcon Survey"
        '
        'barOffconSurvey
        '
        Me.barOffconSurvey.Location = New System.Drawing.Point(120, 40)
        Me.barOffconSurvey.Name = "barOffconSurvey"
        Me.barOffconSurvey.Size = New System.Drawing.Size(300, 20)
        Me.barOffconSurvey.Step = 1
        Me.barOffconSurvey.TabIndex = 2
        '
        'lblOnconSurvey
        '
        Me.lblOnconSurvey.AutoSize = True
        Me.lblOnconSurvey.Location = New System.Drawing.Point(12, 74)
        Me.lblOnconSurvey.Name = "lblOnconSurvey"
        Me.lblOnconSurvey.Size = New System.Drawing.Size(74, 13)
        Me.lblOnconSurvey.TabIndex = 3
        Me.lblOnconSurvey.Text = "Oncon Survey"
        '
        'barOnconSurvey
        '
        Me.barOnconSurvey.Location = New System.Drawing.Point(120, 70)
        Me.barOnconSurvey.Name = "barOnconSurvey"
        Me.barOnconSurvey.Size = New System.Drawing.Size(300, 20)
        Me.barOnconSurvey.Step = 1
        Me.barOnconSurvey.TabIndex = 4
        '
        'lblRepCalls
        '
        Me.lblRepCalls.AutoSize = True
        Me.lblRepCalls.Location = New System.Drawing.Point(12, 104)
        Me.lblRepCalls.Name = "lblRepCalls"
        Me.lblRepCalls.Size = New System.Drawing.Size(52, 13)
        Me.lblRepCalls.TabIndex = 5
        Me.lblRepCalls.Text = "Rep Calls"
        '
        'barRepCalls
        '
        Me.barRepCalls.Location = New System.Drawing.Point(120, 100)
        Me.barRepCalls.Name = "barRepCalls"
        Me.barRepCalls.Size = New System.Drawing.Size(300, 20)
        Me.barRepCalls.Step = 1
        Me.barRepCalls.TabIndex = 6
        '
        'lblExport
        '
        Me.lblExport.AutoSize = True
        Me.lblExport.Location = New System.Drawing.Point(12, 134)
        Me.lblExport.Name = "lblExport"
        Me.lblExport.Size = New System.Drawing.Size(86, 13)
        Me.lblExport.TabIndex = 7
        Me.lblExport.Text = "Customer Export"
        '
        'barExport
        '
        Me.barExport.Location = New System.Drawing.Point(120, 130)
        Me.barExport.Name = "barExport"
        Me.barExport.Size = New System.Drawing.Size(300, 20)
        Me.barExport.Step = 1
        Me.barExport.TabIndex = 8
        '
        'btnRun
        '
        Me.btnRun.Location = New System.Drawing.Point(345, 165)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(75, 25)
        Me.btnRun.TabIndex = 9
        Me.btnRun.Text = "Run"
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(434, 202)
        Me.Controls.Add(Me.chkPartialImport)
        Me.Controls.Add(Me.lblOffconSurvey)
        Me.Controls.Add(Me.barOffconSurvey)
        Me.Controls.Add(Me.lblOnconSurvey)
        Me.Controls.Add(Me.barOnconSurvey)
        Me.Controls.Add(Me.lblRepCalls)
        Me.Controls.Add(Me.barRepCalls)
        Me.Controls.Add(Me.lblExport)
        Me.Controls.Add(Me.barExport)
        Me.Controls.Add(Me.btnRun)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "AlneTor"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents chkPartialImport As System.Windows.Forms.CheckBox
    Friend WithEvents lblOffconSurvey As System.Windows.Forms.Label
    Friend WithEvents barOffconSurvey As System.Windows.Forms.ProgressBar
    Friend WithEvents lblOnconSurvey As System.Windows.Forms.Label
    Friend WithEvents barOnconSurvey As System.Windows.Forms.ProgressBar
    Friend WithEvents lblRepCalls As System.Windows.Forms.Label
    Friend WithEvents barRepCalls As System.Windows.Forms.ProgressBar
    Friend WithEvents lblExport As System.Windows.Forms.Label
    Friend WithEvents barExport As System.Windows.Forms.ProgressBar
    Friend WithEvents btnRun As System.Windows.Forms.Button
End Class
