''' <summary>
''' Small progress window that MemoryDisplay, MemoryDisplayWord and FlashBulk show while the
''' target is busy. They set lblStatus, then Show, Refresh and Dispose it.
''' </summary>
Public Class frmMsg
    Inherits Form
    Public lblStatus As New Label

    Public Sub New()
        Text = "uBug12"
        ClientSize = New Size(240, 60)
        lblStatus.Dock = DockStyle.Fill
        lblStatus.TextAlign = ContentAlignment.MiddleCenter
        Controls.Add(lblStatus)
    End Sub
End Class
