' Stand-in for the maker's library JK_Bibliotekax_4, which cannot be had here: its structures of
' VAT documents and of counterparties (podmioty).

Public Class JK_Struktury

    Public Class Dokumenty_VAT_Class
        Public Dokumenty_VAT As Dokument_VAT_Class() = {}
    End Class

    Public Class Dokument_VAT_Class

        Public Podmiot As New JK_Struktury.Podmiot
        Public NrDokumentu As String = ""
        Public DataWystawienia As Date
        Public Pozycje As New List(Of Pozycja)

        Public Class Pozycja
            Public StawkaVAT As Decimal
            Public StawkaVAT_Flaga As Integer
            Public Netto As Decimal
            Public VAT As Decimal
        End Class

    End Class

    Public Class Podmiot
        Public Nip As String = ""
        Public Nazwa As String = ""
        Public Adres As New Adres_Class
    End Class

    Public Class Adres_Class
        Public KodPocztowy As String = ""
        Public Miasto As String = ""
        Public Ulica As String = ""
        Public NrDomu As String = ""
        Public NrLokalu As String = ""
    End Class

End Class
