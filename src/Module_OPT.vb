' Picks or creates the Optima contractor (CDNHeal.Kontrahent) for one imported document row.
' Dodaj_KNT is the entry point: it either reuses the shared "!NIEOKREŚLONY!" contractor through
' Uzyj_KNT_Nieokreslony, or adds and saves a new contractor keyed by the cleaned NIP. It falls
' back to the shared contractor on an empty NIP, a failed NIP check or any exception. Both paths
' fill the name, the address and an Export flag chosen from the row's "_k2" value against
' Qualification_Export and Qualification_PL, so those must be set before either function runs.
Imports JK_Bibliotekax_4

Public Module Module_OPT
    ''' <summary>
    ''' None of these is read in this module; the row column "_k2" is read by name instead.
    ''' </summary>
    Public k1 As String '_k1
    Public k2 As String '_k2
    Public k3 As String '_k3
    Public k4 As String '_k4
    Public k5 As String '_k5
    Public k6 As String '_k6
    Public k7 As String '_k7
    Public k8 As String '_k8
    Public k9 As String '_k9
    Public k10 As String '_k10
    Public k11 As String '_k11
    Public k12 As String '_k12
    Public k13 As String '_k13

    ''' <summary>
    ''' Compared upper-cased against the trimmed, upper-cased "_k2" column, so this must not be
    ''' Nothing when the functions below run.
    ''' </summary>
    Public Qualification_Export As String 'ID klasyfikacji kontrahentów "EXPORT"
    Public Qualification_PL As String 'ID klasyfikacji kontrahentów "Order"
    Public Qualification_B2B As String 'ID klasyfikacji kontrahentów "B2B"

    ''' <summary>
    ''' Loads the existing "!NIEOKREŚLONY!" contractor in a new session and overwrites its data with
    ''' this document's data; no Save is called here.
    ''' </summary>
    Public Function Uzyj_KNT_Nieokreslony(ByVal pom_tab_TraNag_row1 As DataRow, ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, ByVal _NIP As String, ByVal _Nazwa As String, ByVal _KodPocztowy As String, ByVal _Miasto As String, ByVal _Ulica As String)

    Dim KNT_2 As CDNHeal.Kontrahent
    KNT_2 = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Login.CreateSession.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
    ' A 130-character name gives Nazwa1 characters 1–50, Nazwa2 51–100 and Nazwa3 101–130; Mid
    ' returns "" past the end, and text beyond 150 characters is dropped.
    KNT_2.Nazwa1 = Mid(_Nazwa.Trim, 1, 50) '- maks. 50 znaków
    KNT_2.Nazwa2 = Mid(_Nazwa.Trim, 51, 50) '- maks. 50 znaków
    KNT_2.Nazwa3 = Mid(_Nazwa.Trim, 101, 50) '- maks. 50 znaków
    If _NIP.Trim <> "" Then
        ' Export is only touched when a NIP is given, and later checks override earlier ones: NIP
        ' "DE123" with "_k2" equal to Qualification_PL first gets 3, then 0. A "PL" NIP with an
        ' unmatched "_k2" keeps the loaded value.
        If Mid(_NIP, 1, 2).ToUpper.Trim <> "PL" And pom_tab_TraNag_row1("_k2").ToString.Trim.ToUpper <> Qualification_Export.ToUpper Then
            KNT_2.Export = 3 'Oferta specjalna (0 - Krajowy, 1 - Eksport 2 - Oferta specjalna (Krajowy) 3 - Oferta specjalna (Eksport) )
        End If
        If pom_tab_TraNag_row1("_k2").ToString.Trim.ToUpper = Qualification_Export.ToUpper Then
            KNT_2.Export = 1 'Eksport
        End If
        If pom_tab_TraNag_row1("_k2").ToString.Trim.ToUpper = Qualification_PL.ToUpper Then
            KNT_2.Export = 0 'Krajowy
        End If
    End If

    KNT_2.Finalny = 1
    ' One combined text fills Ulica (first 40 chars) and Dodatkowe (next 80); postcode and city
    ' keep whatever the shared contractor already holds.
    If _czy_Dodatkowe = True Then
        KNT_2.Adres.Ulica = Mid(_Dodatkowe.Trim, 1, 40) '- maks. 40 znaków
        KNT_2.Adres.Dodatkowe = Mid(_Dodatkowe.Trim, 41, 80) '- maks. 80 znaków
    Else
        KNT_2.Adres.Ulica = _Ulica.Trim
        KNT_2.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
        KNT_2.Adres.Miasto = _Miasto.Trim
    End If

    Uzyj_KNT_Nieokreslony = KNT_2
    End Function

    ''' <summary>
    ''' Returns a Kontrahent as Object: a newly saved one reloaded by Akronim, or the shared one
    ''' from Uzyj_KNT_Nieokreslony.
    ''' </summary>
    Public Function Dodaj_KNT(ByVal pom_tab_TraNag_row1 As DataRow, ByVal _czy_Nieokreslony As Boolean, ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, ByVal _NIP As String, ByVal _Nazwa As String, ByVal _KodPocztowy As String, ByVal _Miasto As String, ByVal _Ulica As String)

    Dim KNT_2 As CDNHeal.Kontrahent
    If _czy_Nieokreslony = True Then
        Call Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
        KNT_2 = Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1, _czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
    Else

        ' Spaces and dashes go, so "PL 123-456-78-90" becomes "PL1234567890".
        Dim NIP_popr As String = _NIP.Replace(" ", "").Replace("-", "").Trim
        If NIP_popr <> "" Then
            Try
                Dim Nowa_sesja_opt As Object
                Nowa_sesja_opt = JK_Bibliotekax_4.JK_Module_Optima.JK_OPT_Login.CreateSession
                KNT_2 = Nowa_sesja_opt.CreateObject("CDN.Kontrahenci").addNew
                ' The "PL" strip only feeds the NIP check; the value is rebuilt from _NIP
                ' afterwards.
                If JK_NIP.JK_NIP_oddaj_Kraj(NIP_popr).Trim.ToUpper = "PL" Then NIP_popr = NIP_popr.ToUpper.Replace("PL", "")
                ' A result of 0 counts as invalid; the unsaved object from addNew is dropped by
                ' reassigning KNT_2.
                If KNT_2.NumerNIP.SprawdzNIP(JK_NIP.JK_NIP_oddaj_Kraj(NIP_popr).Trim, NIP_popr) = 0 Then
                    Call Form_Status_Dodaj_Opis("#PBłędny NIP: " & NIP_popr & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!", False, "", False, False)
                    NIP_popr = ""
                    KNT_2 = Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1, _czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                Else
                    ' Rebuilt so the Akronim keeps its country prefix, e.g. "PL1234567890".
                    NIP_popr = _NIP.Replace(" ", "").Replace("-", "").Trim
                    KNT_2.Akronim = NIP_popr '- maks. 20 znaków
                    KNT_2.KrajISO = JK_NIP.JK_NIP_oddaj_Kraj(NIP_popr)
                    KNT_2.NumerNIP.NIPKraj = JK_NIP.JK_NIP_oddaj_Kraj(NIP_popr)
                    ' With a non-empty KrajISO the first two characters are dropped:
                    ' "PL1234567890" gives "1234567890".
                    KNT_2.NipE = IIf(KNT_2.KrajISO.Trim <> "", Mid(NIP_popr, 3), NIP_popr)
                    KNT_2.Finalny = 0
                    If KNT_2.KrajISO.ToUpper.Trim <> "PL" And pom_tab_TraNag_row1("_k2").ToString.Trim.ToUpper <> Qualification_Export.ToUpper Then
                        KNT_2.Export = 3 'Oferta specjalna (0 - Krajowy, 1 - Eksport 2 - Oferta specjalna (Krajowy) 3 - Oferta specjalna (Eksport) )
                    End If
                    If pom_tab_TraNag_row1("_k2").ToString.Trim.ToUpper = Qualification_Export.ToUpper Then
                        KNT_2.Export = 1 'Eksport
                    End If
                    If pom_tab_TraNag_row1("_k2").ToString.Trim.ToUpper = Qualification_PL.ToUpper Then
                        KNT_2.Export = 0 'Krajowy
                    End If
                    KNT_2.Nazwa1 = Mid(_Nazwa.Trim, 1, 50) '- maks. 50 znaków
                    KNT_2.Nazwa2 = Mid(_Nazwa.Trim, 51, 50) '- maks. 50 znaków
                    KNT_2.Nazwa3 = Mid(_Nazwa.Trim, 101, 50) '- maks. 50 znaków
                    If _czy_Dodatkowe = True Then
                        KNT_2.Adres.Ulica = Mid(_Dodatkowe.Trim, 1, 40) '- maks. 40 znaków
                        KNT_2.Adres.Dodatkowe = Mid(_Dodatkowe.Trim, 41, 80) '- maks. 80 znaków
                    Else
                        KNT_2.Adres.Ulica = _Ulica.Trim
                        KNT_2.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
                        KNT_2.Adres.Miasto = _Miasto.Trim
                    End If
                    ' Reloading by code after Save returns the stored record; quotes are doubled
                    ' so the filter string stays valid.
                    Nowa_sesja_opt.Save
                    Call Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & NIP_popr, False, "", False, False)
                    KNT_2 = Nowa_sesja_opt.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & KNT_2.Akronim.Replace("'", "''") & "'")
                End If
            Catch ex As Exception
                ' Any failure in the session, addNew, the setters or Save ends here and uses the
                ' shared contractor.
                Call Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & NIP_popr & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                KNT_2 = Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1, _czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
            End Try
        Else
            ' Reached when the NIP is empty after removing spaces and dashes.
            Call Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
            KNT_2 = Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1, _czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
        End If
    End If

    Dodaj_KNT = KNT_2

    End Function

End Module
