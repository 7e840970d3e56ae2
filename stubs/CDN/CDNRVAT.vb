' Stand-in for the ERP's CDNRVAT COM library, which cannot be had here: a VAT register entry
' (table RejestryVat) and its elements (table RejestryVatElementy), written to the company database
' when the session that added the entry saves.
Namespace CDNRVAT

    Public Class VAT
        Inherits CDNBase.Rekord

        Public Property Podmiot As CDNHeal.Kontrahent
        Public Property NipE As String = ""
        Public Property JPK_FA As Integer
        Public Property Dokument As String = ""
        Public Property Typ As Integer
        Public Property Rejestr As String = ""
        Public Property DataZap As Date
        Public Property DataOpe As Date
        Public Property DataWys As Date
        Public Property Termin As Date
        Public Property FormaPlatnosci As Object
        Public Property CzyZaplacono As Integer
        Public Property Korekta As Integer
        Public Property Kategoria As Object
        Public Property KategoriaOpis As String = ""
        Public Property NrKSeF As String = ""
        Public ReadOnly Property Elementy As New Elementy(Me)
        Private ReadOnly KodyJPK As New List(Of String)

        Public Sub DodajKodJPKV7Bezwarunkowo(ByVal Kod As String)
            KodyJPK.Add(Kod)
        End Sub

        ''' <summary>"" when the company holds no entry with this document number, type and counterparty; else their document numbers.</summary>
        Public Function SprawdzDuplikatVATEx(ByVal Tryb As Integer) As String
            Return String.Join(", ", Tabela.Rows.Cast(Of DataRow).Where(Function(w) w!VaN_Dokument = Dokument AndAlso w!VaN_Typ = Typ AndAlso w!VaN_KntID = Podmiot.ID).Select(Function(w) w!VaN_Dokument))
        End Function

        Friend Overrides Sub Zapisz()
            MyBase.Zapisz()
            For Each element In Elementy.Lista
                element.Zapisz()
            Next
        End Sub

        Protected Overrides Sub Przepisz(ByVal w As DataRow)
            w!VaN_Typ = Typ : w!VaN_Rejestr = Rejestr : w!VaN_Dokument = Dokument : w!VaN_NipE = NipE : w!VaN_JPK_FA = JPK_FA
            ' The entry keeps the counterparty's code, names and address as they are now.
            w!VaN_KntID = Podmiot.ID : w!VaN_KntKod = Podmiot.Akronim
            w!VaN_KntNazwa1 = Podmiot.Nazwa1 : w!VaN_KntNazwa2 = Podmiot.Nazwa2 : w!VaN_KntNazwa3 = Podmiot.Nazwa3
            w!VaN_KntUlica = Podmiot.Adres.Ulica : w!VaN_KntKodPocztowy = Podmiot.Adres.KodPocztowyZKreska : w!VaN_KntMiasto = Podmiot.Adres.Miasto
            w!VaN_DataZap = Data(DataZap) : w!VaN_DataOpe = Data(DataOpe) : w!VaN_DataWys = Data(DataWys) : w!VaN_Termin = Data(Termin)
            w!VaN_FormaPlatnosci = If(FormaPlatnosci Is Nothing, "", CType(FormaPlatnosci, CDNBase.Rekord).Wiersz!FPl_Nazwa)
            w!VaN_CzyZaplacono = CzyZaplacono : w!VaN_Korekta = Korekta
            w!VaN_KatID = If(Kategoria Is Nothing, 0, CType(Kategoria, CDNBase.Rekord).ID) : w!VaN_KategoriaOpis = KategoriaOpis
            w!VaN_NrKSeF = NrKSeF : w!VaN_KodyJPK = String.Join(",", KodyJPK)
        End Sub

        ''' <summary>A date that was never set is stored as none.</summary>
        Friend Shared Function Data(ByVal Dzien As Date) As Object
            Return If(Dzien = Nothing, DBNull.Value, CObj(Dzien))
        End Function

    End Class

    Public Class Elementy

        Private ReadOnly Naglowek As VAT
        Friend ReadOnly Lista As New List(Of VATElement)

        Friend Sub New(ByVal Naglowek As VAT)
            Me.Naglowek = Naglowek
        End Sub

        Public Function AddNew() As VATElement
            Dim element As New VATElement With {.Naglowek = Naglowek, .Tabela = Naglowek.Tabela.DataSet.Tables("RejestryVatElementy")}
            Lista.Add(element)
            Return element
        End Function

    End Class

    Public Class VATElement
        Inherits CDNBase.Rekord

        Friend Naglowek As VAT
        Public Property Stawka As Decimal
        Public Property Flaga As Integer
        Public Property Odliczenia As Integer
        Public Property Netto As Decimal
        Public Property VAT As Decimal
        Public Property Kategoria As Object
        Public Property KatOpis As String = ""

        ''' <summary>The id of the element's category (a CDN.Kategorie record), 0 without one.</summary>
        Public ReadOnly Property KatID As Integer
            Get
                Return If(Kategoria Is Nothing, 0, CType(Kategoria, CDNBase.Rekord).ID)
            End Get
        End Property

        Protected Overrides Sub Przepisz(ByVal w As DataRow)
            w!VaT_VaNID = Naglowek.ID : w!VaT_Stawka = Stawka : w!VaT_Flaga = Flaga : w!VaT_Odliczenia = Odliczenia
            w!VaT_Netto = Netto : w!VaT_VAT = VAT : w!VaT_KatID = KatID : w!VaT_KatOpis = KatOpis
        End Sub

    End Class

End Namespace
