' Stand-in for the ERP's CDNHeal COM library, which cannot be had here: the counterparty record of
' a company database (table Kontrahenci), with its NIP and address.
Namespace CDNHeal

    Public Class Kontrahent
        Inherits CDNBase.Rekord

        Private Nip As String = ""
        Private _NipE As String = ""

        Public Property Akronim As String = ""
        Public Property Finalny As Integer
        Public Property Nazwa1 As String = ""
        Public Property Nazwa2 As String = ""
        Public Property Nazwa3 As String = ""
        Public Property KontoOdb As String = ""
        Public Property KontoDost As String = ""
        Public ReadOnly Property NumerNIP As New NumerNIP
        Public ReadOnly Property Adres As New Adres

        ''' <summary>The NIP as shown; setting it also sets the NIP that lookups compare (Knt_Nip), without spaces and dashes.</summary>
        Public Property NipE As String
            Get
                Return _NipE
            End Get
            Set(ByVal value As String)
                _NipE = value
                Nip = value.Replace(" ", "").Replace("-", "")
            End Set
        End Property

        Protected Overrides Sub Wczytaj(ByVal w As DataRow)
            Akronim = w!Knt_Kod : Nip = w!Knt_Nip : NumerNIP.NIPKraj = w!Knt_NipKraj : _NipE = w!Knt_NipE
            Nazwa1 = w!Knt_Nazwa1 : Nazwa2 = w!Knt_Nazwa2 : Nazwa3 = w!Knt_Nazwa3
            Adres.Ulica = w!Knt_Ulica : Adres.KodPocztowyZKreska = w!Knt_KodPocztowy : Adres.Miasto = w!Knt_Miasto
            Finalny = w!Knt_Finalny : KontoOdb = w!Knt_KontoOdb : KontoDost = w!Knt_KontoDost
        End Sub

        Protected Overrides Sub Przepisz(ByVal w As DataRow)
            w!Knt_Kod = Akronim : w!Knt_Nip = Nip : w!Knt_NipKraj = NumerNIP.NIPKraj : w!Knt_NipE = _NipE
            w!Knt_Nazwa1 = Nazwa1 : w!Knt_Nazwa2 = Nazwa2 : w!Knt_Nazwa3 = Nazwa3
            w!Knt_Ulica = Adres.Ulica : w!Knt_KodPocztowy = Adres.KodPocztowyZKreska : w!Knt_Miasto = Adres.Miasto
            w!Knt_Finalny = Finalny : w!Knt_KontoOdb = KontoOdb : w!Knt_KontoDost = KontoDost
        End Sub

    End Class

    Public Class NumerNIP

        Public Property NIPKraj As String = ""

        ''' <summary>
        ''' 1 when the NIP is valid, else 0: a Polish one (country "" or "PL") is ten digits whose
        ''' weighted sum modulo 11 is the last digit; a foreign one is non-empty letters and digits.
        ''' </summary>
        Public Function SprawdzNIP(ByVal Kraj As String, ByVal NIP As String) As Integer
            Dim numer = (NIP & "").Replace(" ", "").Replace("-", "")
            If (Kraj & "").Trim.ToUpper = "" OrElse Kraj.Trim.ToUpper = "PL" Then
                If Not numer Like "##########" Then Return 0
                Dim wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}
                Return If(Enumerable.Range(0, 9).Sum(Function(i) wagi(i) * Val(numer(i))) Mod 11 = Val(numer(9)), 1, 0)
            End If
            Return If(numer <> "" AndAlso numer.All(Function(z) z Like "[A-Za-z0-9]"), 1, 0)
        End Function

    End Class

    Public Class Adres
        Public Property Ulica As String = ""
        Public Property KodPocztowyZKreska As String = ""
        Public Property Miasto As String = ""
    End Class

End Namespace
