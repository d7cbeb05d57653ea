' Copies the rows of the shared _DataTable into sales VAT register entries through the CDN COM
' objects and reports progress to the status form and TSL_Status. Zapisz_PLIK logs in, then runs
' Dodaj_Vat, which builds one entry per run of adjacent rows sharing the document number in _K5.
' When receipt grouping is checked, it then runs Dodaj_VatPA, which sums the rows without a NIP
' into one month-end entry. Both methods reuse the module-level JK_OPT_Sesja: each entry gets a
' fresh session, is filled, and is then saved.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_NIP
Imports JK_Bibliotekax_4.JK_Module_Optima.Administrator
Imports JK_Bibliotekax_4.JK_Module_Optima.Optima
Imports JK_Bibliotekax_4.JK_Progress

Module Module_OPT_Vat

    Public GenerujDokumenty_BLAD As Boolean = False
    Public Podmioty
    Public JK_Progres As New JK_Progress

    ''' <summary>
    ''' Source rows for both Dodaj_Vat and Dodaj_VatPA, read through columns _k1 to _K13.
    ''' </summary>
    Public _DataTable As New DataTable
    Public _load As Boolean = True
    Public _Nip_Nieokreslony As String = ""

    Public tbl_Faktury As New ArrayList
    Public liczba_faktur As Integer = 0
    Public demo As Boolean = True

    Public Sub Zapisz_PLIK()

        ' Logs out before logging in again, so any earlier session is closed first.
        Wylogowanie()

        ' Nothing is generated unless the login with the "KB;KP" module list succeeds. The save
        ' button is disabled only on that path, so after a failed login it stays enabled.
        If JK_CDN_Logowanie_OPT("KB;KP", Form1.ComboBox_Bazy_Wielofirmowosc, New CDNBase.Application, JK_OPT_Login) = True Then
            Dim licznik As Integer = 0
            ' Dodaj_Vat takes its counter ByVal, so licznik is still 0 here and Dodaj_VatPA starts
            ' its "(n z m)" numbering from zero again.
            Dodaj_Vat(licznik)
            If (Form1.CheckBox_GrupujParagon.Checked = True) Then
                Dodaj_VatPA(licznik)
            End If
            Wylogowanie()
            Form1.Button_Zapisz.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Walks the selected rows in table order. A change of _K5 closes the previous entry (transport
    ''' element, duplicate check, save) and opens a new one with its contractor, dates and register.
    ''' Every row with a nonzero _K10 then adds a rate element to the entry that is currently open.
    ''' </summary>
    Public Sub Dodaj_Vat(licznik As Integer)

        If _DataTable.Rows.Count > 0 Then

            Dim liczba As Integer = _DataTable.Rows.Count

            ' liczba counts every table row, even when grouping limits processing to rows with a
            ' NIP, so the progress count can stop below it.
            Form_Status_Dodaj_Opis(IIf(Module_JK_Licencja._Czy_Wersja_Demo = True, "#C", "") & "Liczba pozycji dokumentów do przeniesienia: " & liczba & IIf(Module_JK_Licencja._Czy_Wersja_Demo = True, " - wersja DEMO przenosi max 10 dokumentów.", ""))

            Dim Drows As DataRow()
            ' With grouping on, rows with a null _K7 are left for Dodaj_VatPA. Without it, those
            ' rows are posted here under the unspecified contractor.
            If (Form1.CheckBox_GrupujParagon.Checked = True) Then
                Drows = _DataTable.Select("not [_K7] is null")
            Else
                Drows = _DataTable.Select
            End If

            Form1.TSL_Status.TextAlign = ContentAlignment.MiddleLeft
            Form1.TSL_Status.Font = New Drawing.Font(Form1.TSL_Status.Font.SystemFontName, 8, FontStyle.Regular)

            ' pom_gen is the document number of the entry now open. pom_Base and pom_VatValue hold
            ' the transport amounts, which each row overwrites, so only the last row of a document
            ' counts.
            Dim pom_gen As String = ""

            Dim pom_Base As Double = 0
            Dim pom_VatValue As Double = 0

            Dim _VATS As CDNRVAT.VATClass
            Dim Kontrahent As CDNHeal.Kontrahent

            For Each Row In Drows

                licznik = licznik + 1
                Try

                    ' Only adjacent rows are grouped. If rows with the same _K5 are not adjacent,
                    ' each run opens its own entry, which the duplicate check below may then
                    ' reject.
                    If pom_gen <> JK_Null(Row("_K5"), "").ToString.Trim() Then


                        If (pom_gen <> "") Then
                            If pom_Base <> 0 Then
                                Dim oVatElement As CDNRVAT.VATElement
                                oVatElement = _VATS.Elementy.AddNew()
                                ' The rate is derived from the amounts: a base of 200 with VAT of
                                ' 16 gives 16*100/200 = 8.
                                oVatElement.Stawka = CInt(Math.Round(pom_VatValue * 100 / pom_Base, 0, MidpointRounding.AwayFromZero))
                                oVatElement.Odliczenia = 1
                                oVatElement.RodzajZakupu = 1
                                oVatElement.KatOpis = "Transport"
                                oVatElement.Netto = pom_Base
                                oVatElement.VAT = pom_VatValue
                            End If

                            Try

                                ' The session is saved only when SprawdzDuplikatVATEx returns an
                                ' empty string. Otherwise the list of matching documents is logged
                                ' and the entry is dropped with its session.
                                Dim DupliDoc As String = _VATS.SprawdzDuplikatVATEx(0)
                                If DupliDoc = "" Then
                                    JK_OPT_Sesja.Save()
                                Else
                                    Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & DupliDoc)
                                End If
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ex.Message)
                            End Try
                        End If

                        Form_Status_Dodaj_Opis("(" & licznik & " z " & liczba & " ) Generuję zapisy VAT dla kontrahenta: " & IIf(JK_Null(Row("_K7"), "").ToString.Trim() = "", "Paragon", JK_Null(Row("_K7"), "")))
                        Form1.TSL_Status.Text = "(" & licznik & " z " & liczba & " ) Generuję zapisy VAT dla kontrahenta: " & vbCrLf & IIf(JK_Null(Row("_K7"), "").ToString.Trim() = "", "Paragon", JK_Null(Row("_K7"), ""))
                        My.Application.DoEvents()


                        pom_gen = JK_Null(Row("_K5"), "").ToString.Trim()
                        ' Each document gets a new session, so one Save covers exactly one VAT
                        ' entry.
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession
                        '_K6 stawka VAT
                        '_K7 nip 
                        '_K8 nazwa kontrahenta
                        '_K4 Miasto

                        If JK_Null(Row("_K7"), "").ToString.Trim() <> "" Then
                            ' Spaces and dashes are removed, and a doubled "PLPL" prefix collapses
                            ' to "PL". Only that branch upper-cases the text.
                            Dim _Nip As String = JK_Null(Row("_K7"), "").ToString.Replace(" ", "").Replace("-", "").Trim()
                            If InStr(_Nip.ToUpper, "PLPL") > 0 Then
                                _Nip = _Nip.ToUpper.Replace("PLPL", "PL")
                            End If

                            Dim pom_nip_kraj As String = JK_NIP_oddaj_Kraj(_Nip).Trim
                            Dim pom_Nip_liczby As String = _Nip

                            ' When JK_NIP_oddaj_Kraj finds a country prefix, the first two
                            ' characters are cut off, because contractors are matched on the bare
                            ' number.
                            If pom_nip_kraj <> "" Then
                                pom_Nip_liczby = Mid(_Nip, 3)
                            End If


                            Try
                                ' Single quotes are doubled for the filter string. If the lookup
                                ' throws, a contractor is created from the row through Dodaj_KNT.
                                Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & pom_Nip_liczby.Trim().Replace("'", "''") & "'")
                            Catch ex As Exception
                                Kontrahent = Dodaj_KNT(Row, Form1.RadioButton_Nieokreslony.Checked, Form1.pom_TYP_PLIKU <> "CSV", CStr(Row("_K4") & "").Trim, _Nip, CStr(Row("_K9") & ""), "", "", CStr(Row("_K4") & ""))

                            End Try

                        Else
                            ' Without a NIP, the entry falls back to the contractor with PodID 1
                            ' and takes its name and address from the row.
                            Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & CStr(Row("_K9") & "").Trim() & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                        End If

                        _VATS = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                        _VATS.JPK_FA = 1

                        _VATS.Typ = 2
                        _VATS.Rejestr = "SPRZEDAŻ"
                        Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & _VATS.Rejestr)

                        ' Only the first 10 characters of _K3 are used. The registry setting
                        ' decides how they are rearranged into yyyy-MM-dd. Any other setting
                        ' leaves the text as it is for CDate.
                        Dim pom_Data As String = Mid(Row("_K3").ToString, 1, 10)
                        Dim Data_Format = JK_Rejestry.Rejestr_Odczytaj("Format daty <MM-dd-yyyy / dd-MM-yyyy / yyyy-MM-dd>").ToString.Trim.ToUpper
                        If Data_Format = "MM-DD-YYYY" Then
                            ' For MM-dd-yyyy, the characters at positions 7-10, 1-2 and 4-5 become
                            ' year, month and day.
                            pom_Data = Mid(pom_Data, 7, 4) & "-" & Mid(pom_Data, 1, 2) & "-" & Mid(pom_Data, 4, 2)
                        ElseIf Data_Format = "YYYY-MM-DD" Then
                            pom_Data = Mid(pom_Data, 1, 4) & "-" & Mid(pom_Data, 6, 2) & "-" & Mid(pom_Data, 9, 2)
                        End If
                        ' CDate parses with the current culture, and the same date fills the
                        ' entry, operation and issue dates.
                        _VATS.DataZap = Format(CDate(pom_Data), "yyyy-MM-dd")
                        _VATS.DataOpe = Format(CDate(pom_Data), "yyyy-MM-dd")
                        _VATS.DataWys = Format(CDate(pom_Data), "yyyy-MM-dd")

                        _VATS.Dokument = Row("_K5")

                        If JK_Null(Row("_K7"), "").ToString.Trim() <> "" Then
                            _VATS.Podmiot = Kontrahent
                            _VATS.NipE = Kontrahent.NipE

                        Else

                            _VATS.PodID = 1

                            ' _K9 is preferred over _K8. The name is split into three 50-character
                            ' fields, and anything past 150 characters is lost.
                            Dim _pomNazwa As String = IIf(CStr(Row("_K9") & "").Trim <> "", CStr(Row("_K9") & "").Trim, CStr(Row("_K8") & "").Trim)

                            _VATS.Nazwa1 = Mid(_pomNazwa.Trim, 1, 50)
                            _VATS.Nazwa2 = Mid(_pomNazwa.Trim, 51, 50)
                            _VATS.Nazwa3 = Mid(_pomNazwa.Trim, 101, 50)

                            ' These checks run in order, so a later match overrides an earlier
                            ' one. A _k2 equal to Qualification_PL ends at Export 0 even after the
                            ' country code was set from the document number.
                            If Mid(_VATS.Dokument, 1, 2).ToUpper.Trim <> "PL" And Row("_k2").ToString.Trim.ToUpper <> Qualification_Export.ToUpper Then
                                _VATS.KntNumerNIP.NIPKraj = Mid(_VATS.Dokument, 1, 2).ToUpper.Trim
                                _VATS.Export = 3
                            End If
                            If Row("_k2").ToString.Trim.ToUpper = Qualification_Export.ToUpper Then
                                _VATS.Export = 1
                            End If
                            If Row("_k2").ToString.Trim.ToUpper = Qualification_PL.ToUpper Then
                                _VATS.Export = 0
                            End If

                            _VATS.Finalny = 1

                            ' The first 40 characters of _K4 go to Ulica and the next 80 go to
                            ' Dodatkowe.
                            _VATS.PodAdres.Ulica = Mid(CStr(Row("_K4") & "").Trim, 1, 40)
                            _VATS.PodAdres.Dodatkowe = Mid(CStr(Row("_K4") & "").Trim, 41, 80)

                        End If

                        ' The payment form is looked up by the name "przelew" for every entry.
                        _VATS.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")

                    End If

                    ' Amounts are swapped from dot to comma before CDbl, to match a comma decimal
                    ' separator. An empty _K10 makes CDbl throw, so the row is only logged by the
                    ' catch below.
                    If CDbl(CStr(Row("_K10") & "").Replace(".", ",").Trim) <> 0 Then
                        Dim oVatElement As CDNRVAT.VATElement
                        oVatElement = _VATS.Elementy.AddNew()
                        oVatElement.Stawka = CDbl(JK_Null(Row("_K6"), "0").ToString)
                        oVatElement.Odliczenia = 1
                        oVatElement.RodzajZakupu = 1
                        oVatElement.Netto = CDbl(CStr(Row("_K10") & "").Replace(".", ",").Trim)
                        oVatElement.VAT = CDbl(CStr(Row("_K11") & "").Replace(".", ",").Trim)
                    End If
                    If CDbl(CStr(Row("_K12") & "").Replace(".", ",").Trim) <> 0 Then
                        ' The transport amounts are scaled by _k1 and rounded to 2 places. For
                        ' example, _K12 "12.5" with _k1 "3" gives 37.5.
                        pom_Base = Math.Round(CDbl(CStr(Row("_K12") & "").Replace(".", ",").Trim) * CDbl(CStr(Row("_k1") & "").Replace(".", ",").Trim), 2, MidpointRounding.AwayFromZero)
                        pom_VatValue = Math.Round(CDbl(CStr(Row("_K13") & "").Replace(".", ",").Trim) * CDbl(CStr(Row("_k1") & "").Replace(".", ",").Trim), 2, MidpointRounding.AwayFromZero)
                    Else
                        pom_Base = 0
                        pom_VatValue = 0
                    End If

                Catch ex As Exception
                    ' An error in one row is logged, with its inner message when present, and the
                    ' loop moves on to the next row.
                    If Not IsNothing(ex.InnerException) = True Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message & "")

                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message)
                    End If

                End Try


            Next
            ' The last document has no following _K5 change to close it, so it is finished here
            ' the same way as inside the loop.
            If pom_Base <> 0 Then
                Dim oVatElement As CDNRVAT.VATElement
                oVatElement = _VATS.Elementy.AddNew()
                oVatElement.Stawka = CInt(Math.Round(pom_VatValue * 100 / pom_Base, 0, MidpointRounding.AwayFromZero))
                oVatElement.Odliczenia = 1
                oVatElement.RodzajZakupu = 1
                oVatElement.KatOpis = "Transport"
                oVatElement.Netto = pom_Base
                oVatElement.VAT = pom_VatValue
            End If
            Try
                Dim DupliDoc As String = _VATS.SprawdzDuplikatVATEx(0)
                If DupliDoc = "" Then
                    JK_OPT_Sesja.Save()
                Else
                    Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & DupliDoc)
                End If
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ex.Message)
            End Try


            If Module_JK_Licencja._Czy_Wersja_Demo = True Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")
            End If
            My.Application.DoEvents()
        End If

        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""

    End Sub
    ''' <summary>
    ''' Takes licznik ByRef and sums the selected rows into one entry. That entry's date, name and
    ''' rate come from the first row.
    ''' </summary>
    Public Sub Dodaj_VatPA(ByRef licznik As Integer)

        If _DataTable.Rows.Count > 0 Then

            Dim liczba As Integer = _DataTable.Rows.Count

            Form_Status_Dodaj_Opis(IIf(Module_JK_Licencja._Czy_Wersja_Demo = True, "#C", "") & "Liczba dokumentów do przeniesienia: " & liczba & IIf(Module_JK_Licencja._Czy_Wersja_Demo = True, " - wersja DEMO przenosi max 10 dokumentów.", ""))

            Dim Drows As DataRow()
            If (Form1.CheckBox_GrupujParagon.Checked = True) Then
                ' Selects the complement of Dodaj_Vat's filter: receipt rows with a null NIP.
                Drows = _DataTable.Select("[_K7] is null")
            Else
                Drows = _DataTable.Select
            End If

            Dim pom_pbase As Double
            Dim pom_vatvalue As Double
            For Each Row In Drows

                licznik = licznik + 1
                Form_Status_Dodaj_Opis("(" & licznik & " z " & liczba & " ) Generuję zapisy VAT dla kontrahenta: " & IIf(JK_Null(Row("_K9"), "").ToString.Trim() = "", "Paragon", JK_Null(Row("_K9"), "")))
                Form1.TSL_Status.Text = "(" & licznik & " z " & liczba & " ) Generuję zapisy VAT dla kontrahenta: " & IIf(JK_Null(Row("_K9"), "").ToString.Trim() = "", "Paragon", JK_Null(Row("_K9"), ""))
                My.Application.DoEvents()
                ' Empty amounts count as 0. Non-empty ones are converted from dot to comma before
                ' CDbl.
                pom_pbase += CDbl(IIf(CStr(Row("_K10") & "").Replace(".", ",").Trim = "", 0, CStr(Row("_K10") & "").Replace(".", ",").Trim))
                pom_vatvalue += CDbl(IIf(CStr(Row("_K11") & "").Replace(".", ",").Trim = "", 0, CStr(Row("_K11") & "").Replace(".", ",").Trim))
            Next
            Try
                JK_OPT_Sesja = JK_OPT_Login.CreateSession
                Dim Vat1 As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew


                ' Passes Nothing as the row and an empty NIP, so a new contractor is created on
                ' every call and its name is replaced just below.
                Dim Kontrahent As CDNHeal.Kontrahent = Dodaj_KNT(Nothing, False, Form1.pom_TYP_PLIKU <> "CSV", CStr(Drows(0)("_K4") & "").Trim, "", CStr(IIf(CStr(Drows(0)("_K9") & "").Trim = "", CStr(Drows(0)("_K8") & ""), CStr(Drows(0)("_K9") & ""))), "", "", CStr(Drows(0)("_K4") & ""))
                ' The first day of the month plus one month minus one day gives the last day of
                ' that month. The "yyyy-MM" text names the month of the first row.
                Kontrahent.Nazwa1 = "Paragony z " & Format(CDate(Format(CDate(Drows(0)("_K3")), "yyyy-MM-01")).AddMonths(+1).AddDays(-1), "yyyy-MM")
                Kontrahent.Nazwa2 = ""
                Kontrahent.Nazwa3 = ""
                Kontrahent.Adres2 = ""
                Vat1.Podmiot = Kontrahent
                Vat1.NipE = Kontrahent.NipE
                Vat1.Dokument = "Paragony z " & Format(CDate(Format(CDate(Drows(0)("_K3")), "yyyy-MM-01")).AddMonths(+1).AddDays(-1), "yyyy-MM")


                Vat1.JPK_FA = 1


                Vat1.Typ = 2
                Vat1.Rejestr = "SPRZEDAŻ"
                Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & Vat1.Rejestr)

                ' All three dates are set to the month-end of the first row's date. For any day in
                ' April, that is the 30th.
                Vat1.DataZap = CDate(Format(CDate(Mid(Drows(0)("_K3").ToString, 1, 10)), "yyyy-MM-01")).AddMonths(+1).AddDays(-1)
                Vat1.DataOpe = CDate(Format(CDate(Mid(Drows(0)("_K3").ToString, 1, 10)), "yyyy-MM-01")).AddMonths(+1).AddDays(-1)
                Vat1.DataWys = CDate(Format(CDate(Mid(Drows(0)("_K3").ToString, 1, 10)), "yyyy-MM-01")).AddMonths(+1).AddDays(-1)

                Vat1.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")


                Dim oVatElement As CDNRVAT.VATElement
                oVatElement = Vat1.Elementy.AddNew()
                ' _K6 holds the rate as a percent, as in Dodaj_Vat. Only the first row's rate is
                ' used for the whole sum.
                oVatElement.Stawka = CDbl(IIf(CStr(Drows(0)("_K6") & "").Replace(".", ",").Trim = "", 0, CStr(Drows(0)("_K6") & "").Replace(".", ",").Trim))
                oVatElement.Odliczenia = 1
                ' Unlike Dodaj_Vat, which uses 1, this entry uses purchase type 4.
                oVatElement.RodzajZakupu = 4
                oVatElement.Netto = pom_pbase
                oVatElement.VAT = pom_vatvalue
                ' Saved without the duplicate check that Dodaj_Vat runs.
                JK_OPT_Sesja.Save()

            Catch ex As Exception
                ' This also catches an empty Drows, where Drows(0) throws before anything is
                ' saved.
                If Not IsNothing(ex.InnerException) = True Then
                    Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message & "")

                Else
                    Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message)
                End If

            End Try
            If Module_JK_Licencja._Czy_Wersja_Demo = True Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")
            End If
            My.Application.DoEvents()
        End If

        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""

    End Sub

End Module
