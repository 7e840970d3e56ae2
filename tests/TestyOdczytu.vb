''' <summary>The rules and error paths of reading a JPK_V7 file (Wczytaj_PLIK_VAT7_New).</summary>
Public Class TestyOdczytu

    <Fact>
    Public Sub Znaczniki_z_przedrostkiem_i_bez_daja_te_same_wiersze()
        Test(Sub()
                 Dim wiersz = Sprzedaz("A/1", "1234563218")
                 ' Item 2 of the result is the list of rows. With an empty prefix Plik_JPK leaves
                 ' every tag bare; with "tns:" its regex puts the prefix before each opening and
                 ' closing tag name.
                 Dim bez As ArrayList = Wczytaj_PLIK_VAT7_New(Plik_JPK(wiersz, Przedrostek:=""), Okno)(2)
                 Dim z As ArrayList = Wczytaj_PLIK_VAT7_New(Plik_JPK(wiersz, Przedrostek:="tns:"), Okno)(2)
                 ' Column 5 of a row holds the DowodSprzedazy text.
                 Assert.Equal("A/1", CType(bez.Cast(Of ArrayList).Single, ArrayList)(5))
                 ' The two row lists must match element for element, so the prefix changes nothing
                 ' in what is read.
                 Assert.Equal(bez, z)
             End Sub)
    End Sub

    <Fact>
    Public Sub Pola_wiersza_NIP_daty_znaczniki_i_kwoty()
        Test(Sub()
                 Dim pola = "<DataSprzedazy>2024-01-30</DataSprzedazy><TypDokumentu>FP</TypDokumentu><GTU_01>1</GTU_01><GTU_02></GTU_02><MPP>1</MPP>" &
                            "<K_20>23.00</K_20><K_19>100.00</K_19><K_37>5.00</K_37><K_45>7.00</K_45>"
                 ' The NIP " brak " and the issue date in the compact form 20240131 exercise the
                 ' NIP cleaning and the date reading.
                 Dim wynik = Wczytaj_PLIK_VAT7_New(Plik_JPK(Sprzedaz("A/1", " brak ", pola).Replace("2024-01-15", "20240131")), Okno)
                 Dim wiersz As ArrayList = CType(wynik(2), ArrayList)(0)
                 Assert.Equal("", wiersz(0))
                 Assert.Equal({"2024-01-31", "2024-01-30"}, {wiersz(6), wiersz(7)})
                 ' Flags come in file order as pairs of an index and a name, and the empty GTU_02
                 ' gives no pair.
                 Assert.Equal(New ArrayList From {New Object() {3, "FP"}, New Object() {0, "GTU_01"}, New Object() {1, "MPP"}}, wiersz(8))
                 ' Amounts start at column 10. Each is an array whose item 1 is the field name,
                 ' and they keep file order (K_20 before K_19), while K_37 gives none.
                 Assert.Equal({"K_20", "K_19", "K_45"}, wiersz.GetRange(10, wiersz.Count - 10).Cast(Of String()).Select(Function(k) k(1)))
                 ' A list of texts to remove that ends with its separator.
                 Dim ustawienia = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ustawienia.txt")
                 Dim tresc = File.ReadAllText(ustawienia)
                 File.WriteAllText(ustawienia, tresc.Replace("=Brak^BR AK^B RAK", "=Brak^"))
                 _Czyszczenie_NIPu = Nothing
                 Try
                     wynik = Wczytaj_PLIK_VAT7_New(Plik_JPK(Sprzedaz("A/1", " brak ")), Okno)
                     Assert.Equal("OK", wynik(1))
                     Assert.Equal("", CType(wynik(2), ArrayList)(0)(0))
                 Finally
                     ' The shared settings file is put back in Finally, so other tests get its old
                     ' text even when an assertion fails.
                     File.WriteAllText(ustawienia, tresc)
                     _Czyszczenie_NIPu = Nothing
                 End Try
             End Sub)
    End Sub

    <Fact>
    Public Sub Bledy_dekodowania_i_odczytu_daja_wynik_bledu_i_komunikat()
        Test(Sub()
                 ' A random name in the temp folder, so the file does not exist.
                 Dim wynik = Wczytaj_PLIK_VAT7_New(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".xml"), Okno)
                 Assert.Equal("Błąd odczytu pliku!", wynik(1))
                 Assert.Null(wynik(3))
                 Assert.StartsWith("Błąd odczytu pliku!", Komunikaty)
                 Dim bez_podmiotu = Plik_JPK(Sprzedaz("A/1", "1234563218"))
                 ' Renaming both tags of Podmiot1 keeps the XML well formed but leaves no Podmiot1
                 ' element.
                 File.WriteAllText(bez_podmiotu, File.ReadAllText(bez_podmiotu).Replace("Podmiot1", "Podmiot"))
                 wynik = Wczytaj_PLIK_VAT7_New(bez_podmiotu, Okno)
                 Assert.Equal({"", "Błąd dekodowania danych w pliku!"}, {wynik(0), wynik(1)})
                 Assert.Null(wynik(3))
                 ' Komunikaty keeps growing through one test, so this box's text follows the first
                 ' one after a line break.
                 Assert.Contains(ControlChars.NewLine & "Błąd dekodowania danych w pliku!", Komunikaty)
                 Assert.Equal("Rozpocznij import", Okno.Button_Zapisz.Text)
             End Sub)
    End Sub

End Class
