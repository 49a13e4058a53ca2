''' <summary>
''' Fenêtre de type bulle : suivi de l'initialisation du module
''' </summary>
''' <remarks></remarks>
Public Class frmMessageBulle
    Inherits Form

    ''' <summary>
    ''' Borderless, topmost, centered window whose one label fills it; SetInfos swaps the text and
    ''' repaints at once, so the text shows before the caller's next step.
    ''' </summary>
    Private lblInfos As New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        TopMost = True
        Size = New Drawing.Size(350, HfrmMsgBulle)
        Controls.Add(lblInfos)
    End Sub

    Public Sub SetInfos(ByVal pInfos As String)
        lblInfos.Text = pInfos
        Refresh()
    End Sub

End Class
