''' <summary>
''' The notice that Timer1 shows in login mode, ten seconds before it logs the embedded browser out.
''' </summary>
Public Class Form2
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Dim notice As New Label With {.AutoSize = True, .Location = New Point(12, 12), .Text = "まもなくログアウトします"}
        Controls.Add(notice)
        ClientSize = New Size(240, 40)
        Text = "AutoVote2"
        TopMost = True
    End Sub

End Class
