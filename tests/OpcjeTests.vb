Imports JK_Bibliotekax_4

Public Class OpcjeTests

    <Fact>
    Public Sub Opcje_pokazuja_parametry_i_zapisuja_format_daty()
        ' The options window belongs to the shared main form, and the toolbar button shows it.
        Dim opcje = Okno._Form_Opcje
        Dim format_daty = "Format daty <MM-dd-yyyy / dd-MM-yyyy / yyyy-MM-dd>"
        Okno.TSB_Opcje.PerformClick()
        Try
            Assert.True(opcje.Visible)
            ' The list holds each name from MyApp_Par_Dodatkowe, in the same order.
            Assert.Equal(MyApp_Par_Dodatkowe.Select(Function(p) p.Nazwa), opcje.ListBox_Parametry.Items.Cast(Of String))
            ' A value never saved shows as its registered default.
            opcje.ListBox_Parametry.SelectedItem = "Oznaczenie dla Qualification = B2B"
            Assert.Equal("B2B", opcje.ComboBox_Wartosc.Text)

            opcje.ListBox_Parametry.SelectedItem = format_daty
            Assert.Equal({"MM-dd-yyyy", "dd-MM-yyyy", "yyyy-MM-dd"}, opcje.ComboBox_Wartosc.Items.Cast(Of String))
            ' A DropDownList combo limits the format to the three offered values.
            Assert.Equal(ComboBoxStyle.DropDownList, opcje.ComboBox_Wartosc.DropDownStyle)
            opcje.ComboBox_Wartosc.SelectedItem = "MM-dd-yyyy"
            opcje.Button_Zapisz.PerformClick()
            ' Saving writes the chosen format to the registry, and the test reads it back from
            ' there.
            Assert.Equal("MM-dd-yyyy", Rejestr_Odczytaj(format_daty))
        Finally
            ' Restores the format that the import tests expect, then clicks the toolbar button
            ' again.
            Rejestr_Zapisz(format_daty, "yyyy-MM-dd", 0)
            Okno.TSB_Opcje.PerformClick()
        End Try
    End Sub

End Class
