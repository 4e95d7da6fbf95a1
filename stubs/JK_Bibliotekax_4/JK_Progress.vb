' Stands in for the maker's library JK_Bibliotekax_4, which can't be had: a small "please wait"
' window shown while files are read.
Public Class JK_Progress
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Size = New Drawing.Size(260, 80)
        Text = "Proszę czekać"
        Controls.Add(New Label With {.Text = "Proszę czekać...", .Dock = DockStyle.Fill,
                                     .TextAlign = Drawing.ContentAlignment.MiddleCenter})
    End Sub
End Class

Public Module JK_Progres_Funkcje
    ''' <summary>Shows the window centred on Forma.</summary>
    Public Sub JK_Progres_Pokaz_Center_Form(ByVal Forma As Form, ByVal Progres As JK_Progress)
        Progres.Location = New Drawing.Point(Forma.Left + (Forma.Width - Progres.Width) \ 2,
                                             Forma.Top + (Forma.Height - Progres.Height) \ 2)
        Progres.Show()
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal Progres As JK_Progress)
        Progres.Hide()
    End Sub
End Module
