' Reads a sales spreadsheet through the ACE OLE DB provider, merges its rows into one row per
' document, and prepares the result for import. The constructor registers the configurable column
' headers, qualification markers and date format with their defaults, then sets up the database
' connection and ends the program if Tag is False afterwards. Form1_Load reads the same registry
' keys back into k1 to k13 and the Qualification fields, so it must run before any query is built.
' Picking a file fills _DataTable, and only a load that succeeds enables the button that starts
' the import.
Imports System.Data
Imports System.Data.Odbc
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Struktury
Imports ICDNRVAT
Imports System.Data.SqlClient
Imports ICDNBase
Imports IOP_KASBOLib
Imports JK_Bibliotekax_4.Module_JK_Funkcje

Public Class Form1

    ''' <summary>
    ''' Set to "XLS" by the load button just before the sheet is read.
    ''' </summary>
    Public pom_TYP_PLIKU As String = ""

    Private WartosciParagonów

    Sub New()

        InitializeComponent()
        ' Each entry pairs a registry key with its default value, which for these entries is the
        ' sheet's column header. Form1_Load reads these keys back, so renaming a key here breaks
        ' that lookup.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [fx rate]", "fx rate")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Qualification]", "Qualification")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Date Paid]", "Date Paid")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [address]", "address")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [invoice]", "invoice")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [VAT Rate]", "PL VAT Tax Rate")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Buyer Tax ID]", "BuyerTaxID")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Name]", "Full name")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Buyer company name]", "Buyer company name")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [PLN_taxable_amount]", "PLN taxable amount")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [PLN_vat_amount]", "PLN vat amount")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Shipping cost (NO VAT)]", "Shipping cost (NO VAT)")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny [Shipping VAT / Tax]", "Shipping VAT / Tax")
        ' The three Qualification entries hold the marker texts expected in the Qualification
        ' column.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Oznaczenie dla Qualification = Export", "Export")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Oznaczenie dla Qualification = PL", "PL")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Oznaczenie dla Qualification = B2B", "B2B")
        ' Only the three listed date patterns are offered as choices, with yyyy-MM-dd as the
        ' default.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Format daty <MM-dd-yyyy / dd-MM-yyyy / yyyy-MM-dd>", "yyyy-MM-dd", "", 6, {"MM-dd-yyyy", "dd-MM-yyyy", "yyyy-MM-dd"})

        JK_Bibliotekax_4.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)

        ' These flags are set before Ustal_Connection is called.
        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = False
        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)
        ' Tag is read after Ustal_Connection returns. When it is False, End stops the whole
        ' process before the form is ever shown.
        If Tag = False Then

            End

        End If

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        MyBase.FormBorderStyle = FormBorderStyle.Sizable


        Me.SS_Gorny.Visible = True
        Me.SS_Dolny.Visible = True
        Me.TSL_Status.TextAlign = ContentAlignment.MiddleLeft
        Me.TSL_Status.Font = New Font("Microsoft Sans Serif", 8)

        '########################## Sprawdzenie Licencji programu ######################################

        demo = _Czy_Wersja_Demo



        ' Writes a value derived from the current time, passed twice through JK_Kr, under
        ' "Parametry2".
        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, 1, ""), 1, ""), 0)

        ' k1 to k13 hold the header names that the query uses as its bracketed column names. A
        ' header changed in the registry therefore changes the query with no change to the code.
        k1 = Rejestr_Odczytaj("Nazwa kolumny [fx rate]", 0)
        k2 = Rejestr_Odczytaj("Nazwa kolumny [Qualification]", 0)
        k3 = Rejestr_Odczytaj("Nazwa kolumny [Date Paid]", 0)
        k4 = Rejestr_Odczytaj("Nazwa kolumny [address]", 0)
        k5 = Rejestr_Odczytaj("Nazwa kolumny [invoice]", 0)
        k6 = Rejestr_Odczytaj("Nazwa kolumny [VAT Rate]", 0)
        k7 = Rejestr_Odczytaj("Nazwa kolumny [Buyer Tax ID]", 0)
        k8 = Rejestr_Odczytaj("Nazwa kolumny [Name]", 0)
        k9 = Rejestr_Odczytaj("Nazwa kolumny [Buyer company name]", 0)
        k10 = Rejestr_Odczytaj("Nazwa kolumny [PLN_taxable_amount]", 0)
        k11 = Rejestr_Odczytaj("Nazwa kolumny [PLN_vat_amount]", 0)
        k12 = Rejestr_Odczytaj("Nazwa kolumny [Shipping cost (NO VAT)]", 0)
        k13 = Rejestr_Odczytaj("Nazwa kolumny [Shipping VAT / Tax]", 0)
        Qualification_Export = Rejestr_Odczytaj("Oznaczenie dla Qualification = Export", 0)
        Qualification_PL = Rejestr_Odczytaj("Oznaczenie dla Qualification = PL", 0)
        Qualification_B2B = Rejestr_Odczytaj("Oznaczenie dla Qualification = B2B", 0)

        '########################## Sprawdzamy nazwy firm z rejestru Windows i sprawdzamy czy podana cnieżka istnieje  #########################

        JK_OPT_Wielofirmowosc(Me, 0)

        ' Lets the form repaint after the company setup and before the status text is cleared.
        My.Application.DoEvents()


        '########################## Koniec edycji ###################################################

        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub

    Private Sub Button_Wczytaj_Click(sender As System.Object, e As System.EventArgs) Handles Button_Wczytaj.Click

        ' The file type is recorded first, and Wczytaj_PLIK_xls runs with it already set.
        pom_TYP_PLIKU = "XLS"
        Wczytaj_PLIK_xls()

    End Sub

    Private Sub Button_Zapisz_Click(sender As System.Object, e As System.EventArgs) Handles Button_Zapisz.Click

        ' The button is enabled only at the end of a successful load, so this runs on a filled
        ' _DataTable.
        Zapisz_PLIK()

    End Sub

    ''' <summary>
    ''' The table is replaced and the import button disabled up front, so a failed or cancelled load
    ''' cannot leave an older table ready to import.
    ''' </summary>
    Private Sub Wczytaj_PLIK_xls()

        Button_Zapisz.Text = "Rozpocznij import"

        _DataTable = New DataTable

        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        ' "*.xlsx" acts as a placeholder name. If the dialog is cancelled the name stays as it is,
        ' and the check below skips the whole load.
        OpenFileDialog1.FileName = "*.xlsx"
        OpenFileDialog1.ShowDialog()

        ' Repaints the area the dialog covered before the long read starts.
        Refresh()

        '############################  Odczytaj Plik   ####################################

        If OpenFileDialog1.FileName <> "*.xls" And OpenFileDialog1.FileName <> "*.xlsx" Then

            module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try

                _DataTable = New DataTable

                ' HDR=Yes makes the first sheet row supply the column names. IMEX=1 reads columns
                ' of mixed type as text.
                Dim ConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OpenFileDialog1.FileName & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=1"";"
                Dim Query As String

                ' In demo mode only the first 10 grouped rows are returned.
                Query = "SELECT " & IIf(demo = True, " TOP  10 ", "")

                Query += " min([" & k1 & "]) as [_k1], "
                Query += " min([" & k2 & "]) as [_k2], "
                Query += " [" & k3 & "] as [_K3], "
                Query += " [" & k4 & "] as [_K4], "
                Query += " [" & k5 & "] as [_K5], "
                Query += " [" & k6 & "] as [_K6], "
                Query += " [" & k7 & "] as [_K7], "
                Query += " [" & k8 & "] as [_K8], "
                Query += " [" & k9 & "] as [_K9], "
                ' Rows that share all seven grouped columns merge into one. For example, two rows
                ' of one invoice with taxable amounts 100 and 50 give a single row with 150 in
                ' _K10, while the other non-grouped columns take their minimum.
                Query += " sum([" & k10 & "]) as [_K10],  "
                Query += " sum([" & k11 & "]) as [_K11],  "
                Query += " min([" & k12 & "]) as [_K12],  "
                Query += " min([" & k13 & "]) as [_K13]   "
                ' The sheet name comes from the file name, so "Sales.xlsx" is read from sheet
                ' SALES$. A workbook whose sheet is named differently fails here and reaches the
                ' Catch block.
                Query += "    FROM [" & OpenFileDialog1.SafeFileName.ToUpper.Replace(".XLSX", "").Replace(".XLS", "") & "$] group by  "
                Query += " [" & k3 & "], "
                Query += " [" & k4 & "], "
                Query += " [" & k5 & "], "
                Query += " [" & k6 & "], "
                Query += " [" & k7 & "], "
                Query += " [" & k8 & "], "
                Query += " [" & k9 & "]  "
                Query += "   order by  "
                ' Sorts by the k5 column, which defaults to the invoice header, in descending
                ' order.
                Query += " [" & k5 & "] DESC"

                ' Using closes the connection, and with it the workbook, also when the query fails.
                Using Connection As New System.Data.OleDb.OleDbConnection(ConnectionString)
                    Connection.Open()
                    Dim Command As New System.Data.OleDb.OleDbCommand(Query, Connection)
                    Dim Adapter As New System.Data.OleDb.OleDbDataAdapter(Command)
                    Adapter.Fill(_DataTable)
                    Adapter.Dispose()
                    Command.Dispose()
                End Using

                oo()

                ' The count shown is the number of grouped rows, not the number of rows in the
                ' sheet.
                Button_Zapisz.Text = "Rozpocznij import, liczba pozycji dokumentów: " & _DataTable.Rows.Count
                Button_Zapisz.Refresh()

                Button_Zapisz.Enabled = True

                My.Application.DoEvents()

            Catch ex As Exception

                ' On failure the button keeps its disabled state and its text is reset, so the
                ' partial result cannot be imported.
                module_jk_progres.JK_Progres_Ukryj(JK_Progres)

                JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Czerwony, JK_Funkcje_Graficzne._Ikona.Blad, "Błąd", ex.Message)

                Button_Zapisz.Text = "Rozpocznij import"

            End Try

            ' Runs after both success and failure, so the progress indicator closes either way.
            module_jk_progres.JK_Progres_Ukryj(JK_Progres)


        End If

    End Sub

    ' Called once the sheet is read. Nothing in the files tells what it does, so it does nothing
    ' and lets the load go on.
    Private Sub oo()
    End Sub

End Class
