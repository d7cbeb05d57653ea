''' <summary>
''' The base form of the program's windows: a status strip at the top that opens the options
''' panel, and one at the bottom with the status text.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .SizingGrip = False}
    Public SS_Dolny As New StatusStrip
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True}
    Public TSB_Opcje As New ToolStripDropDownButton With {.Text = "Opcje", .ShowDropDownArrow = False}
    Public _Form_Opcje As New Form_Opcje With {.Visible = False}

    Public Sub New()
        SS_Dolny.Items.Add(TSL_Status)
        SS_Gorny.Items.Add(TSB_Opcje)
        AddHandler TSB_Opcje.Click, Sub()
                                        If Not _Form_Opcje.Visible Then _Form_Opcje.Wczytaj()
                                        _Form_Opcje.Visible = Not _Form_Opcje.Visible
                                        _Form_Opcje.BringToFront()
                                    End Sub
        Controls.Add(_Form_Opcje)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub

End Class

''' <summary>
''' The options panel: every parameter registered with MyApp_Par_Dodatkowe.AddNew with its
''' current value. A parameter with a value list offers only those values; "Zapisz" saves the
''' value with Rejestr_Zapisz.
''' </summary>
Public Class Form_Opcje
    Inherits Panel

    Public ListBox_Parametry As New ListBox With {.Location = New Point(6, 6), .Size = New Size(318, 134), .HorizontalScrollbar = True}
    Public ComboBox_Wartosc As New ComboBox With {.Location = New Point(6, 146), .Size = New Size(318, 21)}
    Public Button_Zapisz As New Button With {.Text = "Zapisz", .Location = New Point(6, 172), .Size = New Size(318, 24)}

    Public Sub New()
        Size = New Size(330, 202)
        BorderStyle = BorderStyle.FixedSingle
        BackColor = SystemColors.Control
        Controls.AddRange({ListBox_Parametry, ComboBox_Wartosc, Button_Zapisz})
        AddHandler ListBox_Parametry.SelectedIndexChanged, AddressOf Pokaz_Wartosc
        AddHandler Button_Zapisz.Click, Sub() If ListBox_Parametry.SelectedIndex >= 0 Then Rejestr_Zapisz(ListBox_Parametry.Text, ComboBox_Wartosc.Text, 0)
    End Sub

    Public Sub Wczytaj()
        ListBox_Parametry.Items.Clear()
        For Each p In MyApp_Par_Dodatkowe
            ListBox_Parametry.Items.Add(p.Nazwa)
        Next
        ComboBox_Wartosc.Items.Clear()
        ComboBox_Wartosc.Text = ""
    End Sub

    Private Sub Pokaz_Wartosc(sender As Object, e As EventArgs)
        Dim p = MyApp_Par_Dodatkowe(ListBox_Parametry.SelectedIndex)
        ComboBox_Wartosc.Items.Clear()
        ComboBox_Wartosc.DropDownStyle = If(p.Wartosci Is Nothing, ComboBoxStyle.DropDown, ComboBoxStyle.DropDownList)
        If p.Wartosci IsNot Nothing Then ComboBox_Wartosc.Items.AddRange(p.Wartosci)
        ComboBox_Wartosc.Text = Rejestr_Odczytaj(p.Nazwa)
        If p.Wartosci IsNot Nothing Then ComboBox_Wartosc.SelectedItem = ComboBox_Wartosc.Text
    End Sub

End Class
