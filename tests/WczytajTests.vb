Imports JK_ImportVAT_XLS5

Public Class WczytajTests

    <Fact>
    Public Sub Arkusz_daje_wiersz_na_dokument()
        Wczytaj("sales.xlsx")
        Dim dokumenty = Module_OPT_Vat._DataTable.Rows.Cast(Of DataRow).ToList
        ' There is one row per document, in the order FV/003, FV/002, FV/001; _K5 carries the
        ' document number.
        Assert.Equal({"FV/003", "FV/002", "FV/001"}, dokumenty.Select(Function(r) r("_K5").ToString))
        ' Two rows of FV/003: the amounts summed, the shipping counted once.
        Assert.Equal(300.5, CDbl(dokumenty(0)("_K10")))
        ' The comparison uses 6 decimal places because the summed amount is a Double.
        Assert.Equal(69.12, CDbl(dokumenty(0)("_K11")), 6)
        Assert.Equal(10.0, CDbl(dokumenty(0)("_K12")))
        Assert.True(Okno.Button_Zapisz.Enabled)
        ' The button's text is expected to report the number of document rows loaded.
        Assert.Equal("Rozpocznij import, liczba pozycji dokumentów: 3", Okno.Button_Zapisz.Text)
    End Sub

    <Fact>
    Public Sub Nieudane_wczytanie_zostawia_import_wylaczony()
        ' A cancelled dialog does nothing.
        Assert.DoesNotContain("Błąd", Odpowiedz(Sub() Okno.Button_Wczytaj.PerformClick()))
        Assert.False(Okno.Button_Zapisz.Enabled)
        ' A header without a configured column gives the message.
        Dim komunikat = Wczytaj("bad.xlsx")
        ' The message that is reported names the unmatched header, here "fx rate".
        Assert.Contains("fx rate", komunikat)
        Assert.False(Okno.Button_Zapisz.Enabled)
        ' After the failed load, the button's text carries no count.
        Assert.Equal("Rozpocznij import", Okno.Button_Zapisz.Text)
    End Sub

    <Fact>
    Public Sub Wersja_demo_bierze_dziesiec_najwyzszych_numerow()
        Wczytaj("demo.xlsx")
        Dim numery = Module_OPT_Vat._DataTable.Rows.Cast(Of DataRow).Select(Function(r) r("_K5").ToString)
        ' Range(3, 10) reversed gives 12 down to 3, so the expected numbers run from FV/012 down
        ' to FV/003, highest first.
        Assert.Equal(Enumerable.Range(3, 10).Reverse.Select(Function(i) "FV/0" & i.ToString("00")), numery)
    End Sub

End Class
