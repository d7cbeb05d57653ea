' Runs the program's main form as the program does, one test at a time, and answers its modal windows.
Imports JK_ImportVAT_XLS5

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Program

    Private _Form1 As Form1
    ' The companies that "Importuj do firmy" listed once Form1 had started.
    Public Firmy_Po_Starcie As String()

    ''' <summary>Form1's default instance, opened once against the company "Firma Testowa".</summary>
    Public ReadOnly Property Okno As Form1
        Get
            If _Form1 Is Nothing Then
                CDNBase.Firma.Zarejestruj("Firma Testowa", Path.Combine(Path.GetTempPath, "Firma Testowa " & Guid.NewGuid.ToString))
                _Form1 = JK_ImportVAT_XLS5.My.MyProject.Forms.Form1
                _Form1.Show()
                Firmy_Po_Starcie = _Form1.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String).ToArray
            End If
            Return _Form1
        End Get
    End Property

    ''' <summary>
    ''' Runs a step that opens modal windows: a timer, firing inside each window's own loop, hands
    ''' the first to the answer, and closes each. Returns the windows' titles and the texts of
    ''' their labels.
    ''' </summary>
    Public Function Odpowiedz(ByVal krok As Action, Optional ByVal odpowiedz_na_okno As Action(Of Form) = Nothing) As String
        Dim teksty As New List(Of String)
        Dim zamkniete As New HashSet(Of Form)
        Dim zegar As New Timer With {.Interval = 100}
        AddHandler zegar.Tick, Sub()
                                   Dim okno = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso Not zamkniete.Contains(f))
                                   If okno Is Nothing Then Return
                                   zamkniete.Add(okno)
                                   teksty.Add(okno.Text)
                                   teksty.AddRange(okno.Controls.OfType(Of Label).Select(Function(l) l.Text))
                                   If odpowiedz_na_okno IsNot Nothing AndAlso zamkniete.Count = 1 Then odpowiedz_na_okno(okno)
                                   okno.Close()
                               End Sub
        zegar.Start()
        Try
            krok()
        Finally
            zegar.Dispose()
        End Try
        Return String.Join("|", teksty)
    End Function

    ''' <summary>Loads a sheet of tests/data through "Otwórz plik (XLS)", the dialog answered with it.</summary>
    Public Function Wczytaj(ByVal arkusz As String) As String
        Return Odpowiedz(Sub() Okno.Button_Wczytaj.PerformClick(),
                         Sub(dialog) Okno.OpenFileDialog1.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", arkusz))
    End Function

    ''' <summary>Registers a new company in the host stand-in and selects it in "Importuj do firmy".</summary>
    Public Function Nowa_Firma() As String
        Dim nazwa = "Firma " & Guid.NewGuid.ToString
        Dim folder = Path.Combine(Path.GetTempPath, nazwa)
        CDNBase.Firma.Zarejestruj(nazwa, folder)
        JK_Bibliotekax_4.JK_OPT_Wielofirmowosc(Okno, 0)
        Okno.ComboBox_Bazy_Wielofirmowosc.SelectedItem = nazwa
        Return folder
    End Function

    ''' <summary>The status window's text.</summary>
    Public Function Status() As String
        Return Application.OpenForms("Form_Status").Controls(0).Text
    End Function

End Module
