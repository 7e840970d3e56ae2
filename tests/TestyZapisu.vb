''' <summary>The rules and error paths of writing the read rows (Zapisz_PLIK with czy_VAT7 → Dodaj_Vat_V7).</summary>
Public Class TestyZapisu

    ''' <summary>
    ''' Single fails on no match or on two, so every lookup also checks that the document was
    ''' written once.
    ''' </summary>
    Private Function Zapis(ByVal Dokument As String) As XElement
        Return Rekordy("RejestryVat").Single(Function(z) z.<VaN_Dokument>.Value = Dokument)
    End Function

    <Fact>
    Public Sub Kontrahent_istniejacy_nowy_krajowy_zagraniczny_i_z_blednym_NIP()
        Test(Sub()
                 ' Four rows: A/1 has a NIP already in DEMO, A/2 a new Polish NIP, A/3 a German
                 ' TIN, and A/4 a NIP that the log reports as wrong.
                 Dim dziennik = Log(Sub() Importuj(Plik_JPK(Sprzedaz("A/1", "1234563218") & Sprzedaz("A/2", "7778889998") &
                                                        Sprzedaz("A/3", "811234567", "<KodKrajuNadaniaTIN>DE</KodKrajuNadaniaTIN><K_19>1</K_19><K_20>0</K_20>") & Sprzedaz("A/4", "1234567890"))))
                 Assert.Equal("2", Zapis("A/1").<VaN_KntID>.Value)
                 Dim knt = {"A/2", "A/3", "A/4"}.Select(Function(d) Kontrahent(Zapis(d))).ToList
                 ' A new Polish counterparty uses its NIP as its code and has no country.
                 Assert.Equal({"7778889998", "7778889998", ""}, {knt(0).<Knt_Kod>.Value, knt(0).<Knt_Nip>.Value, knt(0).<Knt_NipKraj>.Value})
                 ' A foreign counterparty gets the code DE811234567 (country, then TIN), while Nip
                 ' keeps the bare TIN.
                 Assert.Equal({"DE811234567", "811234567", "DE"}, {knt(1).<Knt_Kod>.Value, knt(1).<Knt_Nip>.Value, knt(1).<Knt_NipKraj>.Value})
                 ' A wrong NIP leaves Nip empty and gives a code of ten or more digits.
                 Assert.Matches("^\d{10,}$", knt(2).<Knt_Kod>.Value)
                 Assert.Equal("", knt(2).<Knt_Nip>.Value)
                 Assert.Contains("Błędny NIP: 1234567890", dziennik)
             End Sub)
    End Sub

    <Fact>
    Public Sub Nowy_kontrahent_jako_nieokreslony_niesie_nazwe_z_dokumentu()
        Test(Sub()
                 Okno.RadioButton_Nieokreslony.Checked = True
                 Importuj(Plik_JPK(Sprzedaz("A/1", "7778889998")))
                 Dim zapis = Rekordy("RejestryVat").Single
                 ' The entry points to !NIEOKREŚLONY! but keeps the buyer name from the document.
                 Assert.Equal({"!NIEOKREŚLONY!", "Nabywca 7778889998"}, {zapis.<VaN_KntKod>.Value, zapis.<VaN_KntNazwa1>.Value})
                 ' No counterparty is added, so Kontrahenci still holds only the two DEMO records.
                 Assert.Equal({"!NIEOKREŚLONY!", "Hurtownia Przykładowa Sp. z o.o."}, Rekordy("Kontrahenci").Select(Function(k) k.<Knt_Nazwa1>.Value))
             End Sub)
    End Sub

    <Fact>
    Public Sub Stawka_zaokraglona_od_zera_zerowy_VAT_korekta_i_kody_JPK()
        Test(Sub()
                 Importuj(Plik_JPK(Sprzedaz("B/1", "1234563218", "<TypDokumentu>FP</TypDokumentu><GTU_01>1</GTU_01><K_19>10.00</K_19><K_20>2.25</K_20>") &
                                   Sprzedaz("B/2", "1234563218", "<K_13>100.00</K_13><K_14>0.00</K_14>") &
                                   Sprzedaz("B/3", "1234563218", "<K_19>-100.00</K_19><K_20>-23.00</K_20>") &
                                   Sprzedaz("B/4", "1234563218", "<K_19>n/d</K_19><K_20>92.00</K_20><K_17>400.00</K_17><K_18>32.00</K_18>")))
                 ' B/1: 2.25/10 = 22.5% rounds away from zero to 23. B/2: K_13 with K_14 0.00
                 ' gives 0. B/3: -23/-100 is still 23. B/4: the n/d net gives no element, so the
                 ' only one is 32/400 = 8.
                 Assert.Equal({"23", "0", "23", "8"}, {"B/1", "B/2", "B/3", "B/4"}.Select(Function(d) Elementy(Zapis(d)).Single.<VaT_Stawka>.Value))
                 ' Only the negative B/3 is marked as a correction.
                 Assert.Equal({"0", "0", "1"}, {"B/1", "B/2", "B/3"}.Select(Function(d) Zapis(d).<VaN_Korekta>.Value))
                 ' GTU flags come before the document type in the joined codes.
                 Assert.Equal("GTU_01,FP", Zapis("B/1").<VaN_KodyJPK>.Value)
             End Sub)
    End Sub

    <Fact>
    Public Sub Ten_sam_plik_drugi_raz_nie_zapisuje_nic_nowego()
        Test(Sub()
                 Dim plik = Plik_JPK(Sprzedaz("A/1", "1234563218") & Sprzedaz("A/2", "7778889998"))
                 Importuj(plik)
                 ' Only the second import of the same file is logged, so its duplicate message can
                 ' be checked.
                 Dim dziennik = Log(Sub() Importuj(plik))
                 Assert.Equal(2, Rekordy("RejestryVat").Count)
                 ' Three counterparties: the two DEMO ones plus the one made for A/2, which is not
                 ' added again.
                 Assert.Equal(3, Rekordy("Kontrahenci").Count)
                 Assert.Contains("duplikacja z dokumentem(ami): A/2", dziennik)
             End Sub)
    End Sub

    <Fact>
    Public Sub Wersja_DEMO_z_jedenastu_dokumentow_zapisuje_dziesiec()
        Test(Sub()
                 ' Eleven rows, D/1 to D/11, all for the existing NIP.
                 Dim dziennik = Log(Sub() Importuj(Plik_JPK(String.Concat(Enumerable.Range(1, 11).Select(Function(i) Sprzedaz("D/" & i, "1234563218"))))))
                 Assert.Equal(10, Rekordy("RejestryVat").Count)
                 Assert.Contains("Wersja DEMO przenosi max 10 dokumentów!", dziennik)
             End Sub)
    End Sub

    <Fact>
    Public Sub Platnosc_z_tabeli_ustawia_forme_termin_rejestr_KSeF_i_kategorie()
        Test(Sub()
                 ' Document numbers match without regard to case, so c/1 serves C/1. The cells
                 ' used here are number, due date, form, category code, category text, register
                 ' and KSeF number.
                 tbl_FakturyPlatnosci.Add(New Object() {"c/1", #2/15/2024#, "gotówka", "TOWARY", "Zakup towarów", 0, "SPRZEDAŻ-2", "KSEF-1"})
                 ' An empty date, an empty form, the unknown category NIEMA and no register
                 ' exercise the defaults.
                 tbl_FakturyPlatnosci.Add(New Object() {"C/2", DBNull.Value, "", "NIEMA", "", 1, DBNull.Value, "KSEF-2"})
                 Dim dziennik = Log(Sub() Importuj(Plik_JPK(Sprzedaz("C/1", "1234563218") & Sprzedaz("C/2", "1234563218"))))
                 Dim pierwszy = Zapis("C/1")
                 Assert.Equal({"gotówka", "2024-02-15T00:00:00", "SPRZEDAŻ-2", "KSEF-1", "1", "Zakup towarów"},
                              {pierwszy.<VaN_FormaPlatnosci>.Value, pierwszy.<VaN_Termin>.Value, pierwszy.<VaN_Rejestr>.Value, pierwszy.<VaN_NrKSeF>.Value, pierwszy.<VaN_KatID>.Value, pierwszy.<VaN_KategoriaOpis>.Value})
                 ' The category also reaches the VAT element.
                 Assert.Equal("1", Elementy(pierwszy).Single.<VaT_KatID>.Value)
                 Dim drugi = Zapis("C/2")
                 ' The defaults are form przelew, register SPRZEDAŻ and category 0, while the KSeF
                 ' number is still taken.
                 Assert.Equal({"przelew", "SPRZEDAŻ", "KSEF-2", "0"}, {drugi.<VaN_FormaPlatnosci>.Value, drugi.<VaN_Rejestr>.Value, drugi.<VaN_NrKSeF>.Value, drugi.<VaN_KatID>.Value})
                 Assert.Contains("Brak kategorii NIEMA", dziennik)
             End Sub)
    End Sub

    <Fact>
    Public Sub Nieznana_firma_pokazuje_blad_nie_zapisuje_nic_i_zostawia_przycisk()
        Test(Sub()
                 Okno.Wczytaj(Plik_JPK(Sprzedaz("A/1", "1234563218")))
                 ' The company name is changed after the read, so the login in Zapisz_PLIK fails.
                 Okno.ComboBox_Bazy_Wielofirmowosc.Text = "NIEMA_TAKIEJ"
                 Zapisz_PLIK()
                 Assert.StartsWith("Błąd logowania!", Komunikaty)
                 Assert.Contains("NIEMA_TAKIEJ", Komunikaty)
                 Assert.True(Okno.Button_Zapisz.Enabled)
                 ' Rekordy reads the test company's own file, which has no entries.
                 Assert.Empty(Rekordy("RejestryVat"))
             End Sub)
    End Sub

End Class
