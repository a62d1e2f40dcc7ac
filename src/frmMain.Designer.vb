<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.lblSrcImages = New System.Windows.Forms.Label()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.grpImages = New System.Windows.Forms.GroupBox()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.grpDocs = New System.Windows.Forms.GroupBox()
        Me.radAddDocs = New System.Windows.Forms.RadioButton()
        Me.radUpdateDocs = New System.Windows.Forms.RadioButton()
        Me.chkConvertFromLog = New System.Windows.Forms.CheckBox()
        Me.lblDepartments = New System.Windows.Forms.Label()
        Me.cboDepartments = New System.Windows.Forms.ComboBox()
        Me.lblInstruments = New System.Windows.Forms.Label()
        Me.cboInstruments = New System.Windows.Forms.ComboBox()
        Me.chkDataTable = New System.Windows.Forms.CheckBox()
        Me.chkRelated = New System.Windows.Forms.CheckBox()
        Me.lblConversion = New System.Windows.Forms.Label()
        Me.cboConversion = New System.Windows.Forms.ComboBox()
        Me.btnConvert = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.prgStatus = New System.Windows.Forms.ProgressBar()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.grpImages.SuspendLayout()
        Me.grpDocs.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSrcImages
        '
        Me.lblSrcImages.AutoSize = True
        Me.lblSrcImages.Location = New System.Drawing.Point(12, 15)
        Me.lblSrcImages.Text = "Source images:"
        '
        'txtSrcImages
        '
        Me.txtSrcImages.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtSrcImages.Location = New System.Drawing.Point(110, 12)
        Me.txtSrcImages.Size = New System.Drawing.Size(502, 20)
        '
        'grpImages
        '
        Me.grpImages.Controls.AddRange(New System.Windows.Forms.Control() {Me.radCopy, Me.radCopySkip, Me.radMove})
        Me.grpImages.Location = New System.Drawing.Point(12, 40)
        Me.grpImages.Size = New System.Drawing.Size(600, 45)
        Me.grpImages.Text = "Images"
        '
        'radCopy
        '
        Me.radCopy.AutoSize = True
        Me.radCopy.Checked = True
        Me.radCopy.Location = New System.Drawing.Point(10, 18)
        Me.radCopy.Text = "Copy (overwrite)"
        '
        'radCopySkip
        '
        Me.radCopySkip.AutoSize = True
        Me.radCopySkip.Location = New System.Drawing.Point(180, 18)
        Me.radCopySkip.Text = "Copy (skip existing)"
        '
        'radMove
        '
        Me.radMove.AutoSize = True
        Me.radMove.Location = New System.Drawing.Point(370, 18)
        Me.radMove.Text = "Move"
        '
        'grpDocs
        '
        Me.grpDocs.Controls.AddRange(New System.Windows.Forms.Control() {Me.radAddDocs, Me.radUpdateDocs})
        Me.grpDocs.Location = New System.Drawing.Point(12, 90)
        Me.grpDocs.Size = New System.Drawing.Size(300, 45)
        Me.grpDocs.Text = "Documents"
        '
        'radAddDocs
        '
        Me.radAddDocs.AutoSize = True
        Me.radAddDocs.Checked = True
        Me.radAddDocs.Location = New System.Drawing.Point(10, 18)
        Me.radAddDocs.Text = "Add Records"
        '
        'radUpdateDocs
        '
        Me.radUpdateDocs.AutoSize = True
        Me.radUpdateDocs.Location = New System.Drawing.Point(140, 18)
        Me.radUpdateDocs.Text = "Update Records"
        '
        'chkConvertFromLog
        '
        Me.chkConvertFromLog.AutoSize = True
        Me.chkConvertFromLog.Location = New System.Drawing.Point(330, 108)
        Me.chkConvertFromLog.Text = "Convert from log"
        '
        'lblDepartments
        '
        Me.lblDepartments.AutoSize = True
        Me.lblDepartments.Location = New System.Drawing.Point(12, 148)
        Me.lblDepartments.Text = "Department:"
        '
        'cboDepartments
        '
        Me.cboDepartments.Location = New System.Drawing.Point(110, 145)
        Me.cboDepartments.Size = New System.Drawing.Size(200, 21)
        '
        'lblInstruments
        '
        Me.lblInstruments.AutoSize = True
        Me.lblInstruments.Location = New System.Drawing.Point(330, 148)
        Me.lblInstruments.Text = "Instrument:"
        '
        'cboInstruments
        '
        Me.cboInstruments.Location = New System.Drawing.Point(412, 145)
        Me.cboInstruments.Size = New System.Drawing.Size(200, 21)
        '
        'chkDataTable
        '
        Me.chkDataTable.AutoSize = True
        Me.chkDataTable.Location = New System.Drawing.Point(12, 178)
        Me.chkDataTable.Text = "Count rows with a data table"
        '
        'chkRelated
        '
        Me.chkRelated.AutoSize = True
        Me.chkRelated.Location = New System.Drawing.Point(330, 178)
        Me.chkRelated.Text = "Related pages (image data file)"
        '
        'lblConversion
        '
        Me.lblConversion.AutoSize = True
        Me.lblConversion.Location = New System.Drawing.Point(12, 213)
        Me.lblConversion.Text = "Conversion:"
        '
        'cboConversion
        '
        Me.cboConversion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboConversion.Items.AddRange(New Object() {"Instruments", "Subdivisions", "Customers", "Book Vault", "Historical Index", "Birth", "Death", "Birth and Death", "Consideration", "Documents", "School Records", "Plat Maps", "Plat Parties", "Vitals", "Parties", "Legals", "Marriage Licenses", "Images", "Alpha-Page Images", "Image Data File", "Extra Pages From File"})
        Me.cboConversion.Location = New System.Drawing.Point(110, 210)
        Me.cboConversion.MaxDropDownItems = 21
        Me.cboConversion.Size = New System.Drawing.Size(300, 21)
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(430, 208)
        Me.btnConvert.Size = New System.Drawing.Size(100, 25)
        Me.btnConvert.Text = "Convert"
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Location = New System.Drawing.Point(12, 245)
        Me.lblStatus.Size = New System.Drawing.Size(600, 20)
        '
        'prgStatus
        '
        Me.prgStatus.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.prgStatus.Location = New System.Drawing.Point(12, 268)
        Me.prgStatus.Size = New System.Drawing.Size(600, 20)
        '
        'lstLog
        '
        Me.lstLog.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstLog.HorizontalScrollbar = True
        Me.lstLog.IntegralHeight = False
        Me.lstLog.Location = New System.Drawing.Point(12, 296)
        Me.lstLog.Size = New System.Drawing.Size(600, 212)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 520)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblSrcImages, Me.txtSrcImages, Me.grpImages, Me.grpDocs, Me.chkConvertFromLog, Me.lblDepartments, Me.cboDepartments, Me.lblInstruments, Me.cboInstruments, Me.chkDataTable, Me.chkRelated, Me.lblConversion, Me.cboConversion, Me.btnConvert, Me.lblStatus, Me.prgStatus, Me.lstLog})
        Me.Name = "frmMain"
        Me.Text = "TalneVio Conversion"
        Me.grpImages.ResumeLayout(False)
        Me.grpImages.PerformLayout()
        Me.grpDocs.ResumeLayout(False)
        Me.grpDocs.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblSrcImages As System.Windows.Forms.Label
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents grpImages As System.Windows.Forms.GroupBox
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents grpDocs As System.Windows.Forms.GroupBox
    Friend WithEvents radAddDocs As System.Windows.Forms.RadioButton
    Friend WithEvents radUpdateDocs As System.Windows.Forms.RadioButton
    Friend WithEvents chkConvertFromLog As System.Windows.Forms.CheckBox
    Friend WithEvents lblDepartments As System.Windows.Forms.Label
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox
    Friend WithEvents lblInstruments As System.Windows.Forms.Label
    Friend WithEvents cboInstruments As System.Windows.Forms.ComboBox
    Friend WithEvents chkDataTable As System.Windows.Forms.CheckBox
    Friend WithEvents chkRelated As System.Windows.Forms.CheckBox
    Friend WithEvents lblConversion As System.Windows.Forms.Label
    Friend WithEvents cboConversion As System.Windows.Forms.ComboBox
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents prgStatus As System.Windows.Forms.ProgressBar
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
End Class
