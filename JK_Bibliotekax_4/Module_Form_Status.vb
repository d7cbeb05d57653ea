Public Module Module_Form_Status

    Private Okno As Form
    Private Tekst As RichTextBox

    ''' <summary>
    ''' Appends a line to the status window, opening it where it is closed; it stays open for the
    ''' user to read. A leading "#C" shows the line in red, "#P" and "#S" each in a style of their
    ''' own; "|" breaks the line. The later arguments carry no meaning here.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal opis As String, Optional ByVal p1 As Boolean = False, Optional ByVal p2 As String = "", Optional ByVal p3 As Boolean = False, Optional ByVal p4 As Boolean = False)
        If Okno Is Nothing OrElse Okno.IsDisposed Then
            Okno = New Form With {.Name = "Form_Status", .Text = "Status", .ClientSize = New Size(520, 320), .ShowInTaskbar = False}
            Tekst = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.White}
            Okno.Controls.Add(Tekst)
        End If
        If Not Okno.Visible Then Okno.Show()

        Dim kolor As Color = Color.Black
        Dim styl As FontStyle = FontStyle.Regular
        Select Case Left(opis, 2)
            Case "#C" : kolor = Color.Red
            Case "#P" : kolor = Color.DarkBlue
            Case "#S" : kolor = Color.Gray : styl = FontStyle.Italic
        End Select
        If kolor <> Color.Black Then opis = Mid(opis, 3)

        Tekst.SelectionStart = Tekst.TextLength
        Tekst.SelectionColor = kolor
        Tekst.SelectionFont = New Font(Tekst.Font, styl)
        Tekst.AppendText(opis.Replace("|", vbLf) & vbLf)
        Tekst.ScrollToCaret()
        Okno.Refresh()
    End Sub

End Module
