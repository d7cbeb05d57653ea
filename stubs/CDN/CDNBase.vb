' Stand-in for the host ERP's object API (namespace CDNBase), not the host itself: it keeps each
' registered company's data as plain XML (firma.xml) in the company's folder. Only the members
' that the program and its library call are here.
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

Namespace CDNBase

    ''' <summary>Registers a company in the host's company register: CDN.exe COMPANY FOLDER</summary>
    Public Module Program
        Public Function Main(ByVal args As String()) As Integer
            If args.Length <> 2 Then
                Console.Error.WriteLine("usage: mono CDN.exe COMPANY FOLDER")
                Return 2
            End If
            Firma.Zarejestruj(args(0), args(1))
            Console.WriteLine("Zarejestrowano firmę " & args(0) & ": " & Path.GetFullPath(args(1)))
            Return 0
        End Function
    End Module

    Public Class Application
        ''' <summary>Logs into a registered company; an unregistered one fails.</summary>
        Public Function Login(ByVal firma As String, ByVal moduly As String) As Login
            Dim folder As Object = Nothing
            Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(CDNBase.Firma.Klucz)
                If k IsNot Nothing Then folder = k.GetValue(firma)
            End Using
            If folder Is Nothing Then Throw New Exception("Firma '" & firma & "' nie jest zarejestrowana.")
            Return New Login With {.Folder = folder.ToString}
        End Function
    End Class

    Public Class Login
        Friend Folder As String
        Public Function CreateSession() As Session
            Return New Session With {.Folder = Folder}
        End Function
    End Class

    Public Class Session
        Friend Folder As String
        ' The objects this session made or read: Save writes them to the company's data file.
        Friend Obiekty As New List(Of Obiekt)

        Public Function CreateObject(ByVal nazwa As String) As Kolekcja
            Return New Kolekcja With {.Sesja = Me, .Nazwa = nazwa}
        End Function

        Public Sub Save()
            Dim dane = Firma.Wczytaj(Folder)
            For Each o In Obiekty
                dane.Umiesc(o)
            Next
            dane.Zapisz(Folder)
        End Sub
    End Class

    Public Class Kolekcja
        Friend Sesja As Session
        Friend Nazwa As String

        ' The filter fields, and the members they stand for.
        Private Shared ReadOnly Pola As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Knt_Kod", "Akronim"}, {"Knt_Nip", "NipE"}, {"FPl_Nazwa", "Nazwa"}}

        Private Function Lista(ByVal dane As Firma) As IEnumerable(Of Obiekt)
            Select Case Nazwa
                Case "CDN.Kontrahenci" : Return dane.Kontrahenci
                Case "CDN.RejestryVat" : Return dane.RejestryVat
                Case "CDN.FormyPlatnosci" : Return dane.FormyPlatnosci
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & Nazwa)
        End Function

        ''' <summary>The saved object that fits a filter Field='value'; throws when none does.</summary>
        Public Function Item(ByVal filtr As String) As Object
            Dim m = Regex.Match(filtr, "^\s*(\w+)\s*=\s*'(.*)'\s*$")
            If Not m.Success OrElse Not Pola.ContainsKey(m.Groups(1).Value) Then Throw New ArgumentException("Błędny filtr: " & filtr)
            Dim wartosc = m.Groups(2).Value.Replace("''", "'")
            Dim znaleziony = Lista(Firma.Wczytaj(Sesja.Folder)).FirstOrDefault(
                Function(o) String.Equals(CStr(CallByName(o, Pola(m.Groups(1).Value), CallType.Get)), wartosc, StringComparison.OrdinalIgnoreCase))
            If znaleziony Is Nothing Then Throw New Exception("Nie znaleziono: " & filtr)
            Sesja.Obiekty.Add(znaleziony)
            Return znaleziony
        End Function

        Public Function AddNew() As Object
            Dim nowy As Obiekt
            Select Case Nazwa
                Case "CDN.Kontrahenci" : nowy = New CDNHeal.KontrahentClass
                Case "CDN.RejestryVat" : nowy = New CDNRVAT.VATClass With {.Folder = Sesja.Folder}
                Case Else : Throw New ArgumentException("Nie można dodać: " & Nazwa)
            End Select
            Sesja.Obiekty.Add(nowy)
            Return nowy
        End Function
    End Class

    ''' <summary>A saved object of a company, with its id (0 until it is saved).</summary>
    Public Class Obiekt
        Public ID As Integer
    End Class

    Public Class FormaPlatnosci
        Inherits Obiekt
        Public Nazwa As String = ""
    End Class

    ''' <summary>A company's data, kept as firma.xml in its folder.</summary>
    Public Class Firma
        Public Const Klucz As String = "Software\CDN\Firmy"

        Public Kontrahenci As New List(Of CDNHeal.KontrahentClass)
        Public RejestryVat As New List(Of CDNRVAT.VATClass)
        Public FormyPlatnosci As New List(Of FormaPlatnosci)

        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(Firma))

        Public Shared Function Wczytaj(ByVal folder As String) As Firma
            Dim plik = Path.Combine(folder, "firma.xml")
            If Not File.Exists(plik) Then Return New Firma
            Using s = File.OpenRead(plik)
                Dim dane = CType(Serializer.Deserialize(s), Firma)
                dane.RejestryVat.ForEach(Sub(v) v.Folder = folder)
                Return dane
            End Using
        End Function

        Public Sub Zapisz(ByVal folder As String)
            Using s = File.Create(Path.Combine(folder, "firma.xml"))
                Serializer.Serialize(s, Me)
            End Using
        End Sub

        ''' <summary>Puts a new object in with the next id, or a read one in place of its saved copy.</summary>
        Friend Sub Umiesc(ByVal o As Obiekt)
            Dim lista As IList = If(TypeOf o Is CDNHeal.KontrahentClass, CType(Kontrahenci, IList), If(TypeOf o Is CDNRVAT.VATClass, RejestryVat, FormyPlatnosci))
            Dim obiekty = lista.Cast(Of Obiekt).ToList
            If o.ID = 0 Then o.ID = If(obiekty.Count = 0, 0, obiekty.Max(Function(x) x.ID)) + 1
            Dim i = obiekty.FindIndex(Function(x) x.ID = o.ID)
            If i < 0 Then lista.Add(o) Else lista(i) = o
        End Sub

        ''' <summary>
        ''' Registers a company and makes its folder. A new company holds the customer
        ''' !NIEOKREŚLONY! (id 1) and the payment form "przelew".
        ''' </summary>
        Public Shared Sub Zarejestruj(ByVal nazwa As String, ByVal folder As String)
            folder = Directory.CreateDirectory(folder).FullName
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz)
                k.SetValue(nazwa, folder)
            End Using
            If File.Exists(Path.Combine(folder, "firma.xml")) Then Return
            Dim dane As New Firma
            dane.Kontrahenci.Add(New CDNHeal.KontrahentClass With {.ID = 1, .Akronim = "!NIEOKREŚLONY!", .Nazwa1 = "!NIEOKREŚLONY!"})
            dane.FormyPlatnosci.Add(New FormaPlatnosci With {.ID = 1, .Nazwa = "przelew"})
            dane.Zapisz(folder)
        End Sub
    End Class

End Namespace
