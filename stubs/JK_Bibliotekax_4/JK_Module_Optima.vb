' Stand-in for the maker's library JK_Bibliotekax_4, which cannot be had here: its login to the
' ERP and its counterparty helpers, over the ERP's stand-in (stubs/CDN).

Public Module JK_Module_Optima

    Public Enum JK_KNT_Aktualizuj_z_GUS_Enum
        Aktualizuj
    End Enum

    ''' <summary>The login of JK_CDN_Logowanie_OPT, until Wylogowanie.</summary>
    Friend Zalogowany As CDNBase.Login

    ''' <summary>
    ''' Logs in to the company named by the combo's text (the first company when it is blank, whose
    ''' name it then shows) and puts the login into Login; for an unknown company it shows the
    ''' error and gives False. (The other arguments are not used by this stand-in.)
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(ByVal Moduly As String, ByVal Bazy As ComboBox, ByVal Aplikacja As CDNBase.Application, ByRef Login As Object,
                                         ByVal Parametr1 As Boolean, ByVal Parametr2 As Object, ByVal Parametr3 As Boolean) As Boolean
        If Bazy.Text.Trim = "" Then Bazy.Text = CDNBase.Application.Firmy.FirstOrDefault
        Try
            Zalogowany = Aplikacja.Zaloguj(Bazy.Text)
            Login = Zalogowany
            Return True
        Catch ex As Exception
            JK_Komunikat(_Tlo.Czerwone, _Ikona.Blad, "Błąd logowania!", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>Ends the login. (The arguments are not used by this stand-in.)</summary>
    Public Sub Wylogowanie(ByVal Parametr1 As Object, ByVal Parametr2 As Boolean)
        If Zalogowany IsNot Nothing Then Zalogowany.Wyloguj()
        Zalogowany = Nothing
    End Sub

    ''' <summary>
    ''' With Nieokreslony, the company's counterparty !NIEOKREŚLONY!; else a new counterparty made
    ''' from the Podmiot (its NIP as code and NIP, a generated code without one), saved in a session
    ''' of its own and read back. (The VAT entry is not used by this stand-in.)
    ''' </summary>
    Public Function JK_OPT_Dodaj_KNT_dla_VAT(ByVal Login As CDNBase.Login, ByVal Sesja As CDNBase.AdoSession, ByVal Vat As Object, ByVal Nieokreslony As Boolean, ByVal Podmiot As JK_Struktury.Podmiot) As CDNHeal.Kontrahent
        If Nieokreslony Then Return Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
        Dim sesja_KNT = Login.CreateSession
        Dim knt As CDNHeal.Kontrahent = sesja_KNT.CreateObject("CDN.Kontrahenci").AddNew
        Dim nip = (Podmiot.Nip & "").Replace(" ", "").Replace("-", "").Trim
        knt.Akronim = If(nip = "", CStr(Now.Ticks), nip)
        knt.NipE = nip
        knt.Nazwa1 = Mid(Podmiot.Nazwa & "", 1, 50)
        knt.Nazwa2 = Mid(Podmiot.Nazwa & "", 51, 50)
        knt.Nazwa3 = Mid(Podmiot.Nazwa & "", 101, 50)
        With Podmiot.Adres
            knt.Adres.Ulica = (.Ulica & " " & .NrDomu & If(.NrLokalu & "" <> "", "/" & .NrLokalu, "")).Trim
            knt.Adres.KodPocztowyZKreska = .KodPocztowy & ""
            knt.Adres.Miasto = .Miasto & ""
        End With
        sesja_KNT.Save()
        Return sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & knt.Akronim.Replace("'", "''") & "'")
    End Function

    ''' <summary>The podmiot with its name and address fields replaced by the registry's non-empty ones. (The mode is not used by this stand-in.)</summary>
    Public Function JK_Aktualizuj_Podmiot_z_Podmiotu(ByVal Podmiot As JK_Struktury.Podmiot, ByVal Z_Rejestru As JK_Struktury.Podmiot, ByVal Tryb As JK_KNT_Aktualizuj_z_GUS_Enum) As JK_Struktury.Podmiot
        Podmiot.Nazwa = Niepusty(Z_Rejestru.Nazwa, Podmiot.Nazwa)
        Podmiot.Adres.KodPocztowy = Niepusty(Z_Rejestru.Adres.KodPocztowy, Podmiot.Adres.KodPocztowy)
        Podmiot.Adres.Miasto = Niepusty(Z_Rejestru.Adres.Miasto, Podmiot.Adres.Miasto)
        Podmiot.Adres.Ulica = Niepusty(Z_Rejestru.Adres.Ulica, Podmiot.Adres.Ulica)
        Podmiot.Adres.NrDomu = Niepusty(Z_Rejestru.Adres.NrDomu, Podmiot.Adres.NrDomu)
        Podmiot.Adres.NrLokalu = Niepusty(Z_Rejestru.Adres.NrLokalu, Podmiot.Adres.NrLokalu)
        Return Podmiot
    End Function

    Private Function Niepusty(ByVal Nowy As String, ByVal Stary As String) As String
        Return If((Nowy & "").Trim <> "", Nowy, Stary)
    End Function

End Module
