''' <summary>One test a job of the program.</summary>
Public Class TestyZadan

    ''' <summary>
    ''' The sample file from the output's Dane folder, read by three of these tests.
    ''' </summary>
    Private ReadOnly Przyklad As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dane", "JPK_V7M.xml")

    <Fact>
    Public Sub Odczyt_pliku_JPK_V7_daje_NIP_firmy_i_wiersze()
        Test(Sub()
                 Dim wynik = Wczytaj_PLIK_VAT7_New(Przyklad, Okno)
                 ' Item 0 is the company NIP from Podmiot1, and item 1 is the status text.
                 Assert.Equal("1112223332", wynik(0))
                 Assert.Equal("OK", wynik(1))
                 Dim wiersze As ArrayList = wynik(2)
                 ' Column 9 names the section of each row.
                 Assert.Equal({"Sprzedaz", "Sprzedaz", "Zakup"}, wiersze.Cast(Of ArrayList).Select(Function(w) w(9)))
                 Dim pierwszy As ArrayList = wiersze(0)
                 Assert.Equal({"1234563218", "Hurtownia Przykładowa Sp. z o.o.", "FV/1/2024", "2024-01-15"}, {pierwszy(0), pierwszy(1), pierwszy(5), pierwszy(6)})
                 ' Amount columns are pairs of the value text and its field name.
                 Assert.Equal({"1000.00", "K_19"}, pierwszy(10))
                 Assert.Equal({"230.00", "K_20"}, pierwszy(11))
                 ' Column 3 holds the country code of the second row's counterparty.
                 Assert.Equal("DE", CType(wiersze(1), ArrayList)(3))
                 Assert.True(Okno.Button_Zapisz.Enabled)
                 ' After a good read the button is on, and its text ends with the row count.
                 Assert.Equal("Rozpocznij import, liczba faktur: 3", Okno.Button_Zapisz.Text)
             End Sub)
    End Sub

    <Fact>
    Public Sub Import_wczytanych_wierszy_zapisuje_je_w_rejestrach_VAT_firmy()
        Test(Sub()
                 Importuj(Przyklad)
                 Dim zapisy = Rekordy("RejestryVat")
                 Assert.Equal({"FV/1/2024", "FV/2/2024", "FZ/7/2024"}, zapisy.Select(Function(z) z.<VaN_Dokument>.Value))
                 Assert.Equal({"SPRZEDAŻ", "SPRZEDAŻ", "ZAKUP"}, zapisy.Select(Function(z) z.<VaN_Rejestr>.Value))
                 Assert.Equal({"2", "2", "1"}, zapisy.Select(Function(z) z.<VaN_Typ>.Value))
                 Assert.Equal("2024-01-14T00:00:00", zapisy(0).<VaN_DataOpe>.Value)
                 ' tbl_FakturyPlatnosci is empty here, and the entry still gets the form przelew.
                 Assert.Equal("przelew", zapisy(0).<VaN_FormaPlatnosci>.Value)
                 ' The first document has one VAT element: 23% of 1000.00 is 230.00.
                 Assert.Equal({"23", "1000.00", "230.00"}, Elementy(zapisy(0)).Select(Function(e) {e.<VaT_Stawka>.Value, e.<VaT_Netto>.Value, e.<VaT_VAT>.Value}).Single)
                 ' After the import the button turns off.
                 Assert.False(Okno.Button_Zapisz.Enabled)
             End Sub)
    End Sub

    <Fact>
    Public Sub Zapis_dokumentow_z_aktualizacja_z_GUS_bierze_nazwe_i_adres_z_rejestru()
        Test(Sub()
                 ' The document is built directly and handed over through pDokumenty_VAT, so no
                 ' file is read.
                 Dim dokument As New JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class With {.NrDokumentu = "FV/9/2024", .DataWystawienia = #1/20/2024#}
                 dokument.Podmiot.Nip = "7778889998"
                 dokument.Podmiot.Nazwa = "Nazwa z pliku"
                 dokument.Pozycje.Add(New JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja With {.StawkaVAT = 23, .StawkaVAT_Flaga = 2, .Netto = 50, .VAT = 11.5D})
                 pDokumenty_VAT.Dokumenty_VAT = {dokument}
                 ' With the GUS box on, the counterparty's name and address come from the register
                 ' rather than from the "Nazwa z pliku" the document carries.
                 Okno.CheckBox_GUS.Checked = True
                 Zapisz_PLIK()
                 Dim zapis = Rekordy("RejestryVat").Single
                 Assert.Equal({"FV/9/2024", "SPRZEDAŻ", "7778889998"}, {zapis.<VaN_Dokument>.Value, zapis.<VaN_Rejestr>.Value, zapis.<VaN_NipE>.Value})
                 Dim knt = Kontrahent(zapis)
                 Assert.Equal({"Przedsiębiorstwo Usługowe Rejestrowe Sp. z o.o.", "30-001", "Kraków", "Długa 12/3"}, {knt.<Knt_Nazwa1>.Value, knt.<Knt_KodPocztowy>.Value, knt.<Knt_Miasto>.Value, knt.<Knt_Ulica>.Value})
                 ' VAT 11.5D is 23% of 50 and is stored without trailing zeros.
                 Assert.Equal("11.5", Elementy(zapis).Single.<VaT_VAT>.Value)
             End Sub)
    End Sub

    <Fact>
    Public Sub Zapis_wierszy_tabeli_Dodaj_Vat()
        Test(Sub()
                 ' The row has nine cells and no register name. The entry goes to SPRZEDAŻ, and
                 ' 16/200 = 0.08 gives the rate 8.
                 tbl_Faktury.Add(New ArrayList From {"1234563218", "Hurtownia", "00-001", "", "Prosta 1", "R/1/2024", "2024-02-01", "200.00", "16.00"})
                 Zaloguj()
                 Dodaj_Vat()
                 Dim zapis = Rekordy("RejestryVat").Single
                 ' KntID 2 is the DEMO counterparty that already has NIP 1234563218.
                 Assert.Equal({"R/1/2024", "SPRZEDAŻ", "2", "2"}, {zapis.<VaN_Dokument>.Value, zapis.<VaN_Rejestr>.Value, zapis.<VaN_Typ>.Value, zapis.<VaN_KntID>.Value})
                 Assert.Equal("8", Elementy(zapis).Single.<VaT_Stawka>.Value)
             End Sub)
    End Sub

    <Fact>
    Public Sub Zapis_wierszy_tabeli_Dodaj_Vat7_zawsze_do_rejestru_sprzedazy()
        Test(Sub()
                 ' Cell 9 says ZAKUP, yet Dodaj_Vat7 writes the entry to SPRZEDAŻ with type 2.
                 tbl_Faktury.Add(New ArrayList From {"1234563218", "Hurtownia", "00-001", "", "Prosta 1", "R/2/2024", "2024-02-01", "100.00", "23.00", "ZAKUP"})
                 Zaloguj()
                 Dodaj_Vat7()
                 Dim zapis = Rekordy("RejestryVat").Single
                 Assert.Equal({"R/2/2024", "SPRZEDAŻ", "2"}, {zapis.<VaN_Dokument>.Value, zapis.<VaN_Rejestr>.Value, zapis.<VaN_Typ>.Value})
                 Assert.Equal("23", Elementy(zapis).Single.<VaT_Stawka>.Value)
             End Sub)
    End Sub

    <Fact>
    Public Sub Start_z_plikiem_w_argumencie_wczytuje_go_i_wlacza_import()
        Test(Sub()
                 ' A new Form1, separate from the default one behind Okno, is given the sample
                 ' path as its start argument.
                 Using glowne As New Form1 With {.Argumenty = {Przyklad}}
                     glowne.Show()
                     ' Pumps this thread's messages for up to 10 seconds until the button turns
                     ' on. The test already runs on the forms thread, so DoEvents is what lets the
                     ' form's own events run.
                     Dim koniec = Now.AddSeconds(10)
                     While Not glowne.Button_Zapisz.Enabled AndAlso Now < koniec
                         Application.DoEvents()
                     End While
                     Assert.True(glowne.Button_Zapisz.Enabled)
                     Assert.Equal("Rozpocznij import, liczba faktur: 3", glowne.Button_Zapisz.Text)
                     glowne.Close()
                 End Using
             End Sub)
    End Sub

End Class
