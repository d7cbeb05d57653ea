Imports JK_Bibliotekax_4

Public Class ImportTests

    Private Function Importuj(ByVal arkusz As String, Optional ByVal folder As String = Nothing) As CDNBase.Firma
        If folder Is Nothing Then folder = Nowa_Firma()
        Wczytaj(arkusz)
        ' The save click may raise modal windows; Odpowiedz closes each one so that the click
        ' returns.
        Odpowiedz(Sub() Okno.Button_Zapisz.PerformClick())
        Return CDNBase.Firma.Wczytaj(folder)
    End Function

    ''' <summary>
    ''' Single fails the test when no entry, or more than one, carries the document number.
    ''' </summary>
    Private Function Zapis(ByVal dane As CDNBase.Firma, ByVal dokument As String) As CDNRVAT.VATClass
        Return dane.RejestryVat.Single(Function(v) v.Dokument = dokument)
    End Function

    <Fact>
    Public Sub Import_zaklada_kontrahentow_i_zapisy_VAT()
        Dim folder = Nowa_Firma()
        Dim dane = Importuj("sales.xlsx", folder)
        ' After a finished import the save button is expected to be disabled again.
        Assert.False(Okno.Button_Zapisz.Enabled)

        Dim pl = dane.Kontrahenci.Single(Function(k) k.Akronim = "PL5261040828")
        Dim de = dane.Kontrahenci.Single(Function(k) k.Akronim = "DE123456789")
        Assert.Equal({"5261040828", "0"}, {pl.NipE, CStr(pl.Export)})
        Assert.Equal({"123456789", "1"}, {de.NipE, CStr(de.Export)})
        Assert.Equal(3, dane.RejestryVat.Count)
        Assert.All(dane.RejestryVat, Sub(v) Assert.Equal("SPRZEDAŻ", v.Rejestr))

        Dim fv3 = Zapis(dane, "FV/003")
        Assert.Equal(pl.ID, fv3.PodID)
        Assert.Equal(#1/15/2026#, fv3.DataZap)
        ' The expected strings assume the current culture writes decimals with a comma; 40 net at
        ' 23 % gives 9,2 VAT.
        Assert.Equal({"23||300,5|69,12", "23|Transport|40|9,2"}, fv3.Elementy.Select(Function(e) e.Stawka & "|" & e.KatOpis & "|" & e.Netto & "|" & Math.Round(e.VAT, 2)))
        Assert.Equal(de.ID, Zapis(dane, "FV/002").PodID)
        Dim fv1 = Zapis(dane, "FV/001")
        ' FV/001 goes to customer 1 while keeping its own name in Nazwa1.
        Assert.Equal({"1", "Anna Nowak"}, {CStr(fv1.PodID), fv1.Nazwa1})

        ' The same sheet again: nothing new is saved, the duplicates are reported.
        dane = Importuj("sales.xlsx", folder)
        Assert.Equal(3, dane.RejestryVat.Count)
        ' Three customers are the seeded id 1 plus the PL and DE ones from the first import, so
        ' the second import added none.
        Assert.Equal(3, dane.Kontrahenci.Count)
        Assert.Contains("duplikacja z dokumentem(ami): FV/003", Status())
    End Sub

    <Fact>
    Public Sub Import_z_kontrahentem_nieokreslonym_nie_zaklada_kontrahentow()
        ' The form is shared by all tests, so the option is set back in Finally.
        Okno.RadioButton_Nieokreslony.Checked = True
        Try
            Dim dane = Importuj("sales.xlsx")
            Assert.Single(dane.Kontrahenci)
            Assert.All(dane.RejestryVat, Sub(v) Assert.Equal(1, v.PodID))
            Assert.Equal("Firma ABC", Zapis(dane, "FV/003").Nazwa1)
        Finally
            Okno.RadioButton1.Checked = True
        End Try
    End Sub

    <Fact>
    Public Sub Grupowanie_paragonow_laczy_wiersze_bez_NIP_w_jeden_zapis()
        Okno.CheckBox_GrupujParagon.Checked = True
        Try
            Dim dane = Importuj("sales.xlsx")
            ' Sorted so that the check does not rely on the save order; FV/001 no longer has an
            ' entry of its own.
            Assert.Equal({"FV/002", "FV/003", "Paragony z 2026-01"}, dane.RejestryVat.Select(Function(v) v.Dokument).OrderBy(Function(d) d))
            Dim paragony = Zapis(dane, "Paragony z 2026-01")
            Assert.Equal(#1/31/2026#, paragony.DataZap)
            ' One element: 50 net at 23 % gives 11,5 VAT.
            Assert.Equal({"23|50|11,5"}, paragony.Elementy.Select(Function(e) e.Stawka & "|" & e.Netto & "|" & e.VAT))
        Finally
            Okno.CheckBox_GrupujParagon.Checked = False
        End Try
    End Sub

    <Fact>
    Public Sub Bledny_NIP_daje_kontrahenta_nieokreslonego()
        Dim dane = Importuj("nip.xlsx")
        Assert.Single(dane.Kontrahenci)
        Dim fv = Zapis(dane, "FV/101")
        ' The entry falls back to customer 1 but keeps the name from the sheet.
        Assert.Equal({"1", "Zieliński Sp. z o.o."}, {CStr(fv.PodID), fv.Nazwa1})
    End Sub

    <Fact>
    Public Sub Format_daty_MM_dd_yyyy_czyta_wlasciwa_date()
        Dim format_daty = "Format daty <MM-dd-yyyy / dd-MM-yyyy / yyyy-MM-dd>"
        ' The date format is kept in the registry; Finally puts back yyyy-MM-dd, which the other
        ' tests run with.
        Rejestr_Zapisz(format_daty, "MM-dd-yyyy", 0)
        Try
            Assert.Equal(#1/16/2026#, Zapis(Importuj("daty.xlsx"), "FV/201").DataZap)
        Finally
            Rejestr_Zapisz(format_daty, "yyyy-MM-dd", 0)
        End Try
    End Sub

End Class
