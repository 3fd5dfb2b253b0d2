Partial Class frmReaderDiffReport
    Inherits Form

#Region "Controls"

    Private WithEvents rtbReport As RichTextBox
    Private WithEvents btnCopy As Button
    Private WithEvents btnSave As Button
    Private WithEvents btnClose As Button
    Private lblStatus As Label

#End Region

End Class
