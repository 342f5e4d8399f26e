Partial Class formexe
    Inherits Form

    Friend WithEvents Timer2 As New Timer With {.Interval = 60000}
    Friend WithEvents BtMarche As New Button With {.Text = "Arrêt", .Location = New Drawing.Point(12, 12)}
    Friend TexF As New TextBox With {.ReadOnly = True, .Location = New Drawing.Point(100, 12), .Width = 180}
    Friend textB As New TextBox With {.ReadOnly = True, .Location = New Drawing.Point(290, 12), .Width = 180}
    Friend TexData As New TextBox With {.ReadOnly = True, .Multiline = True, .Location = New Drawing.Point(12, 45), .Size = New Drawing.Size(458, 120)}
    Friend TexLog As New TextBox With {.ReadOnly = True, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Location = New Drawing.Point(12, 175), .Size = New Drawing.Size(458, 120)}

    Public Sub New()
        Text = "XNET2SQL"
        ClientSize = New Drawing.Size(482, 307)
        Controls.AddRange({BtMarche, TexF, textB, TexData, TexLog})
    End Sub
End Class
