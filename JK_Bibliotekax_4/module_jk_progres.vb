''' <summary>
''' Shows and hides a JK_Progress window; its Manual start position lets Show keep the location
''' computed here.
''' </summary>
Public Module module_jk_progres

    ''' <summary>Shows the progress window centred over the form.</summary>
    Public Sub JK_Progres_Pokaz_Center_Form(ByVal forma As Form, ByVal progres As JK_Progress)
        ' Integer division centres it: a form at Left 100 and 800 wide, with a progress window 280
        ' wide, gives Left 100 + 520 \ 2 = 360.
        progres.Location = New Point(forma.Left + (forma.Width - progres.Width) \ 2, forma.Top + (forma.Height - progres.Height) \ 2)
        progres.Show()
        progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal progres As JK_Progress)
        progres.Hide()
    End Sub

End Module

''' <summary>A small window that shows work in progress.</summary>
Public Class JK_Progress
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        Text = "Proszę czekać..."
        ClientSize = New Size(260, 40)
        Controls.Add(New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Location = New Point(10, 10), .Size = New Size(240, 20)})
    End Sub

End Class
