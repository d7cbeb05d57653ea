' Stand-in for the host ERP's object API (namespace CDNRVAT): the entries of the VAT registers.
Namespace CDNRVAT

    Public Class VAT
        Inherits CDNBase.Obiekt
        Friend Folder As String

        Public JPK_FA As Integer
        Public Typ As Integer
        Public Rejestr As String = ""
        Public DataZap As Date
        Public DataOpe As Date
        Public DataWys As Date
        Public Dokument As String = ""
        ' The customer's id; 1 (!NIEOKREŚLONY!) with the entry's own name and address where
        ' no customer record is given.
        Public PodID As Integer
        Public NipE As String = ""
        Public Nazwa1 As String = ""
        Public Nazwa2 As String = ""
        Public Nazwa3 As String = ""
        Public KntNumerNIP As New CDNHeal.NumerNIP
        Public Export As Integer
        Public Finalny As Integer
        Public PodAdres As New CDNHeal.Adres
        Public FormaPlatnosci As CDNBase.FormaPlatnosci
        Public Elementy As New VATElementy

        ''' <summary>Records the customer and copies its name, tax ID and address into the entry.</summary>
        <Xml.Serialization.XmlIgnore>
        Public WriteOnly Property Podmiot As CDNHeal.Kontrahent
            Set(value As CDNHeal.Kontrahent)
                PodID = CType(value, CDNBase.Obiekt).ID
                Nazwa1 = value.Nazwa1 : Nazwa2 = value.Nazwa2 : Nazwa3 = value.Nazwa3
                NipE = value.NipE
                KntNumerNIP.NIPKraj = value.NumerNIP.NIPKraj
                Export = value.Export
                Finalny = value.Finalny
                PodAdres = value.Adres
            End Set
        End Property

        ''' <summary>"" or the document numbers of saved entries of this register with the same Dokument.</summary>
        Public Function SprawdzDuplikatVATEx(ByVal tryb As Integer) As String
            Return String.Join(", ", CDNBase.Firma.Wczytaj(Folder).RejestryVat.
                Where(Function(v) v.ID <> ID AndAlso v.Rejestr = Rejestr AndAlso v.Dokument = Dokument).Select(Function(v) v.Dokument))
        End Function
    End Class

    Public Class VATClass
        Inherits VAT
    End Class

    Public Class VATElement
        Public Stawka As Double
        Public Odliczenia As Integer
        Public RodzajZakupu As Integer
        Public KatOpis As String = ""
        Public Netto As Double
        Public VAT As Double
    End Class

    Public Class VATElementy
        Inherits List(Of VATElement)

        Public Function AddNew() As VATElement
            Dim element As New VATElement
            Add(element)
            Return element
        End Function
    End Class

End Namespace
