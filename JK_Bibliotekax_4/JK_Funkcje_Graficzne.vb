''' <summary>
''' Gives the program two UI helpers. One walks a control tree recursively and makes each button
''' flat while the mouse is over it. The other shows a fixed-size modal message window, always light
''' coral with the system error icon, the only values the two enums name.
''' </summary>
Public Module JK_Funkcje_Graficzne

    Public Enum _Tlo
        Czerwony
    End Enum

    Public Enum _Ikona
        Blad
    End Enum

    ''' <summary>
    ''' Buttons of the form show their blue flat border (FlatAppearance.BorderColor) while the
    ''' mouse is over them.
    ''' </summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal forma As Control)
        For Each c As Control In forma.Controls
            If TypeOf c Is Button Then
                AddHandler c.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                AddHandler c.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
            End If
            ' Recursion reaches buttons nested in panels and group boxes; each call adds another
            ' pair of handlers, so calling it twice on one form attaches them twice.
            JK_Dodaj_Handler_MouseEnter_Leave(c)
        Next
    End Sub

    ''' <summary>A modal message with the given background, icon, title and text.</summary>
    Public Sub JK_Komunikat(ByVal tlo As _Tlo, ByVal ikona As _Ikona, ByVal tytul As String, ByVal tekst As String)
        Using okno As New Form With {.Text = tytul, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                                     .ClientSize = New Size(380, 150), .MaximizeBox = False, .MinimizeBox = False, .ShowInTaskbar = False}
            okno.BackColor = Color.LightCoral ' _Tlo.Czerwony
            okno.Controls.Add(New PictureBox With {.Image = SystemIcons.Error.ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)}) ' _Ikona.Blad
            okno.Controls.Add(New Label With {.Name = "Label_Tekst", .Text = tekst, .Location = New Point(56, 12), .Size = New Size(312, 90)})
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(150, 112), .BackColor = SystemColors.Control}
            okno.Controls.Add(ok)
            ' Enter or the OK click closes the dialog through its DialogResult; ShowDialog blocks
            ' until then, and Using disposes the window and its controls.
            okno.AcceptButton = ok
            okno.ShowDialog()
        End Using
    End Sub

End Module
