''' <summary>The rules of writing row-table documents (Dodaj_Vat, rows in tbl_Faktury).</summary>
Public Class TestyTabeli

    <Fact>
    Public Sub Rejestr_z_komorki_9_druga_i_trzecia_para_kwot_i_NIP_bez_przedrostka()
        Test(Sub()
                 ' Cell 9 holds an amount here, and the entry goes to ZAKUP. The PL prefix is
                 ' dropped to reach counterparty 2, and rates follow VAT over net: 23/100 gives 23
                 ' and 4/50 gives 8.
                 tbl_Faktury.Add(New ArrayList From {"PL1234563218", "Hurtownia", "00-001", "", "Prosta 1", "R/1", "2024-02-01", "100.00", "23.00", "50.00", "4.00"})
                 ' With SPRZEDAZ in cell 9, the second pair moves to cells 11 and 12, and 2/40
                 ' gives 5.
                 tbl_Faktury.Add(New ArrayList From {"1234563218", "Hurtownia", "00-001", "", "Prosta 1", "R/2", "2024-02-01", "100.00", "23.00", "SPRZEDAZ", "", "40.00", "2.00"})
                 ' Dodaj_Vat is one of the writers that need this login first.
                 Zaloguj()
                 Dodaj_Vat()
                 Dim zapisy = Rekordy("RejestryVat")
                 Assert.Equal({"1", "ZAKUP", "2"}, {zapisy(0).<VaN_Typ>.Value, zapisy(0).<VaN_Rejestr>.Value, zapisy(0).<VaN_KntID>.Value})
                 Assert.Equal({"23", "8"}, Elementy(zapisy(0)).Select(Function(e) e.<VaT_Stawka>.Value))
                 Assert.Equal({"2", "SPRZEDAŻ"}, {zapisy(1).<VaN_Typ>.Value, zapisy(1).<VaN_Rejestr>.Value})
                 Assert.Equal({"23", "5"}, Elementy(zapisy(1)).Select(Function(e) e.<VaT_Stawka>.Value))
             End Sub)
    End Sub

End Class
