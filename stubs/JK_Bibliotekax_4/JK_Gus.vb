' Stand-in for the maker's library JK_Bibliotekax_4, which cannot be had here: in place of the GUS
' registry service, which cannot be reached, it reads a local registry file, Rejestr_GUS.txt beside
' the program, one "NIP;name;postal code;city;street;house;flat" line a counterparty.

Public Module JK_Gus

    Public Enum ParWyszukiwaniaWiele
        Nipy
    End Enum

    ''' <summary>A Podmiot for each asked NIP found in the registry file; an empty list when none is found.</summary>
    Public Function JK_GUS_PobierzDaneWielePodstawowe(ByVal Wartosci As String(), ByVal Parametr As ParWyszukiwaniaWiele, ByVal Opcje As Object) As List(Of JK_Struktury.Podmiot)
        Dim wynik As New List(Of JK_Struktury.Podmiot)
        Dim plik = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Rejestr_GUS.txt")
        If Not File.Exists(plik) Then Return wynik
        For Each linia In File.ReadAllLines(plik)
            Dim pola = linia.Split(";"c).Select(Function(p) p.Trim).ToArray
            If pola.Length >= 7 AndAlso Wartosci.Contains(pola(0)) Then
                wynik.Add(New JK_Struktury.Podmiot With {.Nip = pola(0), .Nazwa = pola(1),
                          .Adres = New JK_Struktury.Adres_Class With {.KodPocztowy = pola(2), .Miasto = pola(3), .Ulica = pola(4), .NrDomu = pola(5), .NrLokalu = pola(6)}})
            End If
        Next
        Return wynik
    End Function

End Module
