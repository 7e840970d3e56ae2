' Turns imported invoice data into VAT register entries in the Optima database through its CDN COM
' objects. Zapisz_PLIK logs in and then hands off to one of two routines: Dodaj_Vat_New, which
' reads the structured documents in pDokumenty_VAT, or Dodaj_Vat_V7, which reads the ArrayList
' rows in tbl_FakturyVAT7 together with the per-document payment rows in tbl_FakturyPlatnosci.
' Dodaj_Vat and Dodaj_Vat7 follow the same pattern for the rows in tbl_Faktury. Each transfer
' routine opens a fresh session for every document, finds the contractor by NIP or creates one
' through Dodaj_KNT or a library helper, fills the header and elements, and saves only when the
' duplicate check returns an empty string. The login, session and table fields are module-level
' shared state, so the tables must be filled and JK_OPT_Login must be set before any transfer
' runs, and the demo flag caps each run at ten documents.
Imports CDNBase
Imports CDNHeal
Imports CDNRVAT
Imports JK_Bibliotekax_4
Imports OP_KASBOLib

Module Module_OPT1

    ' Zmienne jakie sa w module
    Public Podmioty As Object
    ''' <summary>
    ''' Session used only for contractor work in Dodaj_KNT and Uzyj_KNT_Nieokreslony. Each call
    ''' replaces it with a new session, so a contractor saved here is committed separately from the
    ''' VAT session that later refers to it.
    ''' </summary>
    Public sesja_KNT As CDNBase.AdoSession
    ''' <summary>
    ''' JK_OPT_Login is passed to the login call in Zapisz_PLIK and afterwards is only used to open
    ''' sessions. JK_OPT_Sesja is replaced by a new session for every document and is also read by
    ''' platnosci_z_XLS_pola_Dodatkowe, so that helper must run while the current document's session
    ''' is in place.
    ''' </summary>
    Public JK_OPT_Sesja As Object, JK_OPT_Login As Object     ' Sesja z bazą danych
    Public JK_OPT_Application As CDNBase.Application

    Public GenerujDokumenty_BLAD As Boolean = False
    Public JK_Progres As New JK_Progress
    Public _DataTable As New DataTable
    ''' <summary>
    ''' Copied onto newly created contractors in Dodaj_KNT as KontoOdb and KontoDost, but only when
    ''' non-blank. A blank value leaves those fields as the new record has them.
    ''' </summary>
    Public Domyslne_Konto_Przychodowe As String = ""
    Public Domyslne_Konto_Rozchodowe As String = ""
    Public _load As Boolean = True

    ''' <summary>
    ''' Placeholder NIP. A row or document whose NIP equals this (after trimming, and
    ''' case-insensitively everywhere except Dodaj_Vat7) skips the lookup by NIP. The same string is
    ''' the Knt_Kod of the contractor that Uzyj_KNT_Nieokreslony loads.
    ''' </summary>
    Public _Nip_Nieokreslony As String = "!NIEOKREŚLONY!"

    ''' <summary>
    ''' Input rows for Dodaj_Vat and Dodaj_Vat7. Each item is an ArrayList read by position: 0 NIP,
    ''' 1 name, 2 postal code, 4 street, 5 document number, 6 date, and net/VAT amount pairs from
    ''' cell 7 on.
    ''' </summary>
    Public tbl_Faktury As New ArrayList
    ''' <summary>
    ''' Structured documents for Dodaj_Vat_New. Its Dokumenty_VAT array drives both the GUS pass and
    ''' the transfer loop, and the GUS pass writes updated Podmiot values back into it.
    ''' </summary>
    Public pDokumenty_VAT As New JK_Struktury.Dokumenty_VAT_Class
    ''' <summary>
    ''' Rows for Dodaj_Vat_V7. Cells 0–2 and 4–6 are used as in tbl_Faktury, 3 is a NIP prefix, 7 is
    ''' an optional operation date, 8 is a list of JPK code pairs and 9 is the SPRZEDAZ marker. From
    ''' cell 10 on come net/VAT pairs whose cells each hold a collection with the amount first.
    ''' </summary>
    Public tbl_FakturyVAT7 As New ArrayList
    ''' <summary>
    ''' Payment rows matched to documents by the number in cell 0. The other cells give the due date
    ''' (1), payment form name (2), category code (3), category description (4), a paid flag where 0
    ''' clears CzyZaplacono (5), a register name (6) and a KSeF number (7).
    ''' </summary>
    Public tbl_FakturyPlatnosci As New ArrayList

    ''' <summary>
    ''' Used only in progress messages. The loops run over the collections themselves, so a mismatch
    ''' changes the "x z y" text but not how many documents are processed.
    ''' </summary>
    Public liczba_faktur As Integer = 0
    ''' <summary>
    ''' When True, each transfer routine stops after its tenth document, counting documents that
    ''' failed or were rejected as duplicates.
    ''' </summary>
    Public demo As Boolean = True
    ''' <summary>
    ''' Chooses the path in Zapisz_PLIK: False runs Dodaj_Vat_New and True runs Dodaj_Vat_V7.
    ''' </summary>
    Public czy_VAT7 As Boolean = False

    ''' <summary>
    ''' Logs in through the library helper with the database chosen in the form's combo box. Only if
    ''' that returns True does it run one transfer routine and disable the save button, so a second
    ''' click cannot start the same transfer again. A failed login leaves the button enabled.
    ''' </summary>
    Public Sub Zapisz_PLIK()

        If JK_Module_Optima.JK_CDN_Logowanie_OPT("KB;KP", Form1.ComboBox_Bazy_Wielofirmowosc, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False) = True Then
            If czy_VAT7 = False Then
                Dodaj_Vat_New()
            Else
                Dodaj_Vat_V7()
            End If
            Form1.Button_Zapisz.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Transfers the documents in pDokumenty_VAT. An optional GUS pass first refreshes the data of
    ''' contractors whose NIP is not yet in cdn.Kontrahenci. Each document then becomes one sales
    ''' VAT record with one element per position, and its errors are caught and logged so the loop
    ''' moves on. The logout at the end runs only when the array had at least one document.
    ''' </summary>
    Public Sub Dodaj_Vat_New()
        ' Przypisanie zmiennej JK_OPT_Sesja aktualnej sesji optima i sprawdzenierzystracji vat.

        Dim Licznik As Integer = 0


        If pDokumenty_VAT.Dokumenty_VAT.Length > 0 Then

            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & liczba_faktur, False, "", False, False)
            If demo = True Then JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)

            ' Settings are read once before the loop and reused for every document. Czy_oznaczac
            ' is 1 only when the stored text trims and upper-cases to TAK, so " tak " gives 1,
            ' while "NIE" or an empty value gives 0.
            Dim Forma_Platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Domyślna forma płatności", False).ToString.Trim
            Dim Czy_oznaczac As Integer = IIf(JK_Rejestry.Rejestr_Odczytaj("Czy oznaczać jako Zapłacono?", False).ToString.Trim.ToUpper = "TAK", 1, 0)
            Dim Rejestr_VAT_Sprzedaz As String = JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr sprzedaży", False).ToString.Trim
            Dim Rejestr_VAT_Zakup As String = JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr zakupu", False).ToString.Trim
            Dim dv_KNT As DataTable
            Dim indeks_dokumentu As Integer = 0

            If Form1.CheckBox_GUS.Checked Then

                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Aktualizacja danych z GUS...", False, "", False, False)
                Form1.TSL_Status.Text = "Aktualizacja danych z GUS..."

                ' Loads every contractor's ID and NIP once, so both loops below can test
                ' membership in memory with DataTable.Select instead of querying the database per
                ' document.
                dv_KNT = JK_Bibliotekax_4.Tabela_Select("Knt_KntID, Knt_Nip", "cdn.Kontrahenci", "", "", False, 0)

                ' Sprawdz czy sa NIPy do uaktualnienia nie znajdujace sie w bazie.
                Dim nipy As New List(Of String)

                For Each fs As JK_Struktury.Dokument_VAT_Class In pDokumenty_VAT.Dokumenty_VAT
                    If fs.Podmiot.Nip.Trim <> "" Then
                        ' Doubling single quotes keeps a NIP that contains an apostrophe a valid
                        ' string literal inside the Select filter expression.
                        If dv_KNT.Select(" Knt_Nip = '" & fs.Podmiot.Nip.Replace("'", "''") & "' ").Length = 0 Then
                            If Not nipy.Contains(fs.Podmiot.Nip) Then nipy.Add(fs.Podmiot.Nip.Trim)
                        End If
                    End If
                Next

                ' Pobierz dane z bazy GUS dla podmiotów które nie widnieją w bazie.
                Dim listaPodmiotow As List(Of JK_Struktury.Podmiot) = JK_Gus.JK_GUS_PobierzDaneWielePodstawowe(nipy.ToArray, JK_Gus.ParWyszukiwaniaWiele.Nipy, Nothing)

                ' GUS returns one list for all the missing NIPs, so this second pass matches each
                ' document back to its entry by exact NIP. Documents whose NIP already exists in
                ' the table, or that GUS did not return, keep their imported Podmiot.
                For indeks_dokumentu = 0 To pDokumenty_VAT.Dokumenty_VAT.Length - 1

                    ' Znajdź podmiot do zaktualizowania:
                    If If(pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nip, "").Trim <> "" Then
                        If dv_KNT.Select(" Knt_Nip = '" & pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nip.Replace("'", "''") & "' ").Length = 0 Then

                            If listaPodmiotow.Exists(Function(s) s.Nip = pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nip) Then

                                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("szukam w GUS: " & pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nip & " " & pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nazwa.Trim, False, "", False, False)
                                Form1.TSL_Status.Text = "Aktualizacja danych z GUS: " & pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nip.Trim & ControlChars.NewLine & pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nazwa.Trim
                                ' Replaces the document's Podmiot with what
                                ' JK_Aktualizuj_Podmiot_z_Podmiotu returns for the imported entity
                                ' and the matching GUS entity. The transfer loop below creates or
                                ' finds contractors from this returned value.
                                pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot = JK_Module_Optima.JK_Aktualizuj_Podmiot_z_Podmiotu(pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot, listaPodmiotow.Find(Function(s) s.Nip = pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nip), JK_Module_Optima.JK_KNT_Aktualizuj_z_GUS_Enum.Aktualizuj)
                                ' Each address part is guarded against Nothing before Trim.
                                ' Street, house number and unit are joined and then trimmed again,
                                ' so missing parts leave no trailing spaces in the log.
                                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("      wynik: " & pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Nazwa & ControlChars.NewLine & "             " & If(pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Adres.KodPocztowy, "").Trim & " " & If(pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Adres.Miasto, "").Trim & ", " & (If(pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Adres.Ulica, "").Trim & " " & If(pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Adres.NrDomu, "").Trim & " " & If(pDokumenty_VAT.Dokumenty_VAT(indeks_dokumentu).Podmiot.Adres.NrLokalu, "").Trim).Trim, False, "", False, False)

                            End If
                        End If
                    End If

                Next

                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Koniec aktualizacji danych z GUS.", False, "", False, False)
                Form1.TSL_Status.Text = "Koniec aktualizacji danych z GUS."

            End If

            ' Licznik counts attempts, not successes. It drives both the progress text and the
            ' demo cap, which is checked after the Try block.
            For Each fs As JK_Struktury.Dokument_VAT_Class In pDokumenty_VAT.Dokumenty_VAT

                Licznik += 1

                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("(" & Licznik & " z " & liczba_faktur & ") Generuję zapisy vat dla kontrahenta: " & fs.Podmiot.Nip & ControlChars.NewLine & fs.Podmiot.Nazwa.Trim & ControlChars.NewLine & "Dokument: " & fs.NrDokumentu, False, "", False, False)
                Form1.TSL_Status.Text = "(" & Licznik & " z " & liczba_faktur & ") Generuję zapisy dla: " & fs.Podmiot.Nip.Trim & ControlChars.NewLine & "Dokument: " & fs.NrDokumentu.Trim

                ' DoEvents lets the form repaint the status label and the log between documents,
                ' because the whole transfer runs on the UI thread.
                My.Application.DoEvents()

                Try
                    ' A fresh session per document means the Save below commits only this
                    ' document. When the duplicate check fails or an exception is thrown, the
                    ' session is replaced at the next iteration without Save being called.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession
                    Dim Vat As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    Dim TraElem As VATElement

                    Dim Knt As CDNHeal.Kontrahent

                    Dim wynik As String

                    ' Any NIP other than the placeholder is first looked up by exact Knt_Nip. If
                    ' that Item lookup throws, the library helper creates a contractor from
                    ' fs.Podmiot with its fourth argument False. The placeholder NIP goes straight
                    ' to the helper with True.
                    If _Nip_Nieokreslony.ToUpper <> fs.Podmiot.Nip.Trim.ToUpper Then

                        Try
                            Knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & fs.Podmiot.Nip.Replace("'", "''") & "'")
                        Catch ex As Exception
                            Knt = JK_Module_Optima.JK_OPT_Dodaj_KNT_dla_VAT(JK_OPT_Login, JK_OPT_Sesja, Vat, False, fs.Podmiot)
                        End Try
                    Else
                        Knt = JK_Module_Optima.JK_OPT_Dodaj_KNT_dla_VAT(JK_OPT_Login, JK_OPT_Sesja, Vat, True, fs.Podmiot)

                    End If

                    ' NipE is copied from the contractor rather than from the import, so it
                    ' reflects whatever NIP the found or created contractor carries.
                    Vat.Podmiot = Knt
                    Vat.NipE = Knt.NipE

                    Vat.JPK_FA = 1
                    Vat.Dokument = fs.NrDokumentu.Trim

                    ' Typ 2 and the sales register are fixed for every document on this path,
                    ' whatever the source position data contains.
                    Vat.Typ = 2
                    Vat.Rejestr = Rejestr_VAT_Sprzedaz

                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & Vat.Rejestr, False, "", False, False)

                    ' The issue date from the import fills all three date fields, so they are
                    ' equal on every record this routine creates.
                    Vat.DataZap = fs.DataWystawienia
                    Vat.DataOpe = fs.DataWystawienia
                    Vat.DataWys = fs.DataWystawienia
                    ' An exception from this payment-form lookup sends the whole document to the
                    ' outer Catch. The contractor lookup above is different, because it has its
                    ' own fallback.
                    Vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Forma_Platnosci.Replace("'", "''") & "'")
                    Vat.CzyZaplacono = Czy_oznaczac

                    ' One element per position. Rate and flag come straight from the position,
                    ' unlike the row-based routines, which derive the rate from the amounts.
                    For Each pozycja As JK_Struktury.Dokument_VAT_Class.Pozycja In fs.Pozycje

                        TraElem = Vat.Elementy.AddNew

                        TraElem.Stawka = pozycja.StawkaVAT
                        TraElem.Flaga = pozycja.StawkaVAT_Flaga
                        TraElem.Odliczenia = 1
                        TraElem.Netto = pozycja.Netto
                        TraElem.VAT = pozycja.VAT

                        ' Korekta is only ever set to 1 and never reset. A single negative net
                        ' element, for example -50,00 among positive ones, therefore marks the
                        ' whole record as a correction.
                        If TraElem.Netto < 0 Then Vat.Korekta = 1

                    Next

                    ' An empty string means no duplicate was found and the session is saved. Any
                    ' other text is the list of conflicting documents, which is logged instead of
                    ' saving.
                    wynik = Vat.SprawdzDuplikatVATEx(0)

                    If wynik = "" Then

                        JK_OPT_Sesja.Save()

                    Else
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & wynik, False, "", False, False)
                    End If


                Catch ex As Exception
                    ' Adds the inner exception's message when there is one. Either way the
                    ' document is skipped and the loop continues with the next one.
                    If Not IsNothing(ex.InnerException) Then
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.InnerException.Message, False, "", False, False)
                    Else
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ControlChars.NewLine & ex.Message, False, "", False, False)
                    End If

                End Try
                ' Because this check comes after the Try block, demo mode attempts exactly ten
                ' documents, whether each one saved, failed or was a duplicate.
                If Licznik >= 10 And demo Then
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                    Exit For
                End If

            Next

            ' Logs out once after the loop. This is not reached when there were no documents,
            ' while the status-label reset below always runs.
            JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()

        End If


        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""

    End Sub

    ''' <summary>
    ''' Row-based transfer over tbl_Faktures. Each ArrayList row becomes one VAT record with up to
    ''' three elements taken from fixed net/VAT cell pairs. Contractors are found by NIP or added
    ''' through Dodaj_KNT, and each document is saved in its own session after the duplicate check.
    ''' </summary>
    Public Sub Dodaj_Vat()
        ' Przypisanie zmiennej JK_OPT_Sesja aktualnej sesji optima i sprawdzenierzystracji vat.

        Dim Licznik As Integer = 0


        If tbl_Faktury.Count > 0 Then

            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & liczba_faktur, False, "", False, False)
            If demo = True Then JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)

            Dim Forma_Platnosci As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślna forma płatności", False).ToString.Trim
            Dim Czy_oznaczac As Integer = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Czy oznaczać jako Zapłacono?", False).ToString.Trim.ToUpper = "TAK", 1, 0)
            Dim Rejestr_VAT_Sprzedaz As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr sprzedaży", False).ToString.Trim
            Dim Rejestr_VAT_Zakup As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr zakupu", False).ToString.Trim

            For Each pom_tab_TraNag_row As ArrayList In tbl_Faktury

                Licznik += 1

                ' Cells 0, 1 and 5 are read without null guards and outside the Try block. Every
                ' row must therefore have non-Nothing values there, or the exception leaves this
                ' routine.
                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Generuję zapisy vat dla kontrahenta: " & pom_tab_TraNag_row(0).ToString.Trim & ControlChars.NewLine & pom_tab_TraNag_row(1).ToString.Trim & ControlChars.NewLine & "Dokument: " & pom_tab_TraNag_row(5).ToString.Trim, False, "", False, False)
                Form1.TSL_Status.Text = "Generuję zapisy dla: " & pom_tab_TraNag_row(0).ToString.Trim & ControlChars.NewLine & "Dokument: " & pom_tab_TraNag_row(5).ToString.Trim

                My.Application.DoEvents()

                Try
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession
                    Dim Vat As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    Dim TraElem As VATElement

                    Dim Knt As CDNHeal.Kontrahent

                    ' Spaces and dashes are removed before comparing with the placeholder, so the
                    ' placeholder written with spacing still matches.
                    If _Nip_Nieokreslony.ToUpper <> pom_tab_TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim.ToUpper Then
                        Try
                            ' Szukanie w tablicy kontrahentów przed przeniesieniem:
                            Dim Nip_kontrahent As String = pom_tab_TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim
                            ' Drops a two-character prefix when the first two characters are not
                            ' numeric. "AB1234" becomes "1234", while "1234" is kept as it is.
                            Nip_kontrahent = IIf(IsNumeric(Mid(Nip_kontrahent, 1, 2)) = False, Mid(Nip_kontrahent, 3), Nip_kontrahent)
                            ' If this lookup throws, Dodaj_KNT receives the whole row rather than
                            ' the stripped NIP, and rebuilds the NIP on its own.
                            Knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & Nip_kontrahent.Replace("'", "''") & "'")
                        Catch ex As Exception
                            Knt = Dodaj_KNT(pom_tab_TraNag_row)
                        End Try
                    Else
                        Knt = Dodaj_KNT(pom_tab_TraNag_row)
                    End If



                    Vat.Podmiot = Knt


                    Vat.NipE = Knt.NipE

                    Vat.JPK_FA = 1
                    Vat.Dokument = pom_tab_TraNag_row(5).ToString.Trim

                    ' Rows with more than nine cells take the type from cell 9. SPRZEDAZ (trimmed,
                    ' any case) gives Typ 2 and the sales register, and any other text gives Typ 1
                    ' and the purchase register. Shorter rows default to sales.
                    If pom_tab_TraNag_row.Count > 9 Then
                        If pom_tab_TraNag_row(9).ToString.Trim.ToUpper = "SPRZEDAZ" Then
                            Vat.Typ = 2
                            Vat.Rejestr = Rejestr_VAT_Sprzedaz
                        Else
                            Vat.Typ = 1
                            Vat.Rejestr = Rejestr_VAT_Zakup
                        End If
                    Else
                        oo()
                        Vat.Typ = 2
                        Vat.Rejestr = Rejestr_VAT_Sprzedaz
                    End If

                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & Vat.Rejestr, False, "", False, False)


                    ' The date cell is assigned as trimmed text and converted by the VAT object's
                    ' date properties. All three date fields receive the same value.
                    Vat.DataZap = pom_tab_TraNag_row(6).ToString.Trim
                    Vat.DataOpe = pom_tab_TraNag_row(6).ToString.Trim
                    Vat.DataWys = pom_tab_TraNag_row(6).ToString.Trim
                    Vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Forma_Platnosci.Replace("'", "''") & "'")
                    Vat.CzyZaplacono = Czy_oznaczac

                    Try
                        ' A net amount that cannot be parsed throws, and the exception is caught
                        ' and logged below. The document still goes on to the duplicate check and
                        ' save.
                        If pom_tab_TraNag_row(7).ToString.Replace(".", ",") <> 0 Then

                            TraElem = Vat.Elementy.AddNew

                            If pom_tab_TraNag_row(8).ToString.Replace(".", ",") <> 0 Then

                                ' Dots are swapped for commas so "81.30" is read as 81,30 by the
                                ' current-culture conversions this code expects. The rate is
                                ' VAT*100/net rounded to a whole number away from zero. Net 81,30
                                ' with VAT 18,70 gives about 23,001, stored as 23. Net -100 with
                                ' VAT -8 gives 8.
                                TraElem.Stawka = Math.Round(pom_tab_TraNag_row(8).ToString.Replace(".", ",") * 100 / pom_tab_TraNag_row(7).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)
                                ' Flaga is 2 in both branches, so an element with zero VAT differs
                                ' only by Stawka 0.
                                TraElem.Flaga = 2

                            Else

                                TraElem.Stawka = 0
                                TraElem.Flaga = 2

                            End If

                            TraElem.Odliczenia = 1
                            ' Netto and VAT come from the same converted strings that produced the
                            ' rate, so the stored amounts and the derived rate agree.
                            TraElem.Netto = pom_tab_TraNag_row(7).ToString.Replace(".", ",")
                            TraElem.VAT = pom_tab_TraNag_row(8).ToString.Replace(".", ",")
                            'Sprawdzanie VAT korygujący:
                            If TraElem.Netto < 0 Then
                                Vat.Korekta = 1
                            End If
                        End If
                    Catch ex As Exception
                        oo()
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd kwoty VAT, nie dodam jej do zapisu! " & ex.Message, False, "", False, False)
                    End Try

                    ' The second element is added only for rows of 10 or 11 cells. Longer rows
                    ' skip straight to the third pair, so cells 9 and 10 are then not read as
                    ' amounts.
                    If pom_tab_TraNag_row.Count > 9 And pom_tab_TraNag_row.Count <= 11 Then
                        '----------------------------------------------------------------------
                        'drugi zapis Vat

                        Try
                            If pom_tab_TraNag_row(9).ToString.Replace(".", ",") <> 0 Then

                                TraElem = Vat.Elementy.AddNew
                                If pom_tab_TraNag_row(10).ToString.Replace(".", ",") <> 0 Then          'Stawka

                                    TraElem.Stawka = Math.Round(pom_tab_TraNag_row(10).ToString.Replace(".", ",") * 100 / pom_tab_TraNag_row(9).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                                    TraElem.Flaga = 2

                                Else
                                    TraElem.Stawka = 0
                                    TraElem.Flaga = 2

                                End If

                                TraElem.Odliczenia = 1
                                TraElem.Netto = pom_tab_TraNag_row(9).ToString.Replace(".", ",")

                                TraElem.VAT = pom_tab_TraNag_row(10).ToString.Replace(".", ",")

                                'Sprawdzanie VAT korygujący:
                                If TraElem.Netto < 0 Then
                                    Vat.Korekta = 1
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd kwoty VAT, nie dodam jej do zapisu! " & ex.Message, False, "", False, False)
                        End Try
                        '----------------------------------------------------------------------
                    End If


                    ' The third element is added for rows with more than eleven cells, from the
                    ' pair (11,12). Each element block has its own Try, so a bad amount in one
                    ' pair leaves the other elements on the record.
                    If pom_tab_TraNag_row.Count > 11 Then
                        '----------------------------------------------------------------------
                        'trzeci zapis Vat
                        Try
                            If pom_tab_TraNag_row(11).ToString.Replace(".", ",") <> 0 Then

                                TraElem = Vat.Elementy.AddNew
                                If pom_tab_TraNag_row(12).ToString.Replace(".", ",") <> 0 Then          'Stawka

                                    TraElem.Stawka = Math.Round(pom_tab_TraNag_row(12).ToString.Replace(".", ",") * 100 / pom_tab_TraNag_row(11).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                                    TraElem.Flaga = 2

                                Else
                                    TraElem.Stawka = 0
                                    TraElem.Flaga = 2

                                End If

                                TraElem.Odliczenia = 1
                                TraElem.Netto = pom_tab_TraNag_row(11).ToString.Replace(".", ",")

                                TraElem.VAT = pom_tab_TraNag_row(12).ToString.Replace(".", ",")

                                'Sprawdzanie VAT korygujący:
                                If TraElem.Netto < 0 Then
                                    Vat.Korekta = 1
                                End If
                            End If
                        Catch ex As Exception
                            oo()
                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd kwoty VAT, nie dodam jej do zapisu! " & ex.Message, False, "", False, False)
                        End Try
                        '----------------------------------------------------------------------
                    End If

                    ' Same save rule as the other routines: the session is saved only when the
                    ' duplicate check returns an empty string.
                    Dim wynik As String = Vat.SprawdzDuplikatVATEx(0)

                    If wynik = "" Then

                        JK_OPT_Sesja.Save()

                    Else
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & wynik, False, "", False, False)
                    End If


                Catch ex As Exception
                    If Not IsNothing(ex.InnerException) Then
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.InnerException.Message, False, "", False, False)
                    Else
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ControlChars.NewLine & ex.Message, False, "", False, False)
                    End If

                End Try
                If Licznik >= 10 And demo Then
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                    Exit For
                End If

            Next

            JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()

        End If


        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""

    End Sub

    ''' <summary>
    ''' Transfers tbl_FakturyVAT7 rows. It resolves domestic and foreign contractors by a NIP with
    ''' an optional country prefix, adds one element per non-zero net/VAT column pair and attaches
    ''' JPK codes from cell 8. It then applies per-document overrides from tbl_FakturyPlatnosci for
    ''' payment form, due date, paid flag, register and KSeF number. The element loop runs before
    ''' those overrides, and the register is logged after them, so the log shows the final register.
    ''' </summary>
    Public Sub Dodaj_Vat_V7()

        ' The column bounds are reassigned for every row before the amount loop, so values from
        ' the previous row never carry over.
        Dim nr_kolumny_pierwszej As Integer = 0
        Dim nr_kolumny_ostatniej As Integer = 0
        Dim licznik As Integer = 0

        If tbl_FakturyVAT7.Count > 0 Then

            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & liczba_faktur, False, "", False, False)
            If demo = True Then JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)

            Dim Forma_Platnosci As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślna forma płatności", False).ToString.Trim
            Dim Czy_oznaczac As Integer = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Czy oznaczać jako Zapłacono?", False).ToString.Trim.ToUpper = "TAK", 1, 0)
            Dim Rejestr_VAT_Sprzedaz As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr sprzedaży", False).ToString.Trim
            Dim Rejestr_VAT_Zakup As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr zakupu", False).ToString.Trim

            For Each row_faktura As ArrayList In tbl_FakturyVAT7

                licznik += 1

                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Generuję zapis vat (" & licznik & " z " & liczba_faktur & ") dla kontrahenta: " & row_faktura(0).ToString.Trim & ControlChars.NewLine & row_faktura(1).ToString.Trim & ControlChars.NewLine & "Dokument: " & row_faktura(5).ToString.Trim, False, "", False, False)
                Form1.TSL_Status.Text = "Generuję zapis (" & licznik & " z " & liczba_faktur & ") dla: " & row_faktura(0).ToString.Trim & ControlChars.NewLine & row_faktura(5).ToString.Trim

                My.Application.DoEvents()

                Try
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession
                    Dim Vat As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    Dim TraElem As VATElement
                    Dim Knt As CDNHeal.Kontrahent

                    If _Nip_Nieokreslony.ToUpper <> row_faktura(0).ToString.Replace(" ", "").Replace("-", "").Trim.ToUpper Then
                        Try

                            ' Szukanie w tablicy kontrahentów przed przeniesieniem:
                            Dim Nip_kontrahent As String = row_faktura(0).ToString.Replace(" ", "").Replace("-", "").Trim
                            If Not (IsNothing(row_faktura(3))) Then
                                Nip_kontrahent = (row_faktura(3) & "").ToString.Trim & Nip_kontrahent
                            End If

                            'Sprawdzenie i rozbieie danych z kolumny NIP
                            Dim kraj_dost As String = If(JK_NIP.JK_NIP_oddaj_Kraj(Nip_kontrahent), "")

                            ' When JK_NIP_oddaj_Kraj returns a non-empty code, the lookup needs
                            ' both the NIP without that code and a matching Knt_NipKraj. For
                            ' example, "AB123" with code "AB" searches NIP "123" in country "AB".
                            ' Otherwise the whole string is used as the NIP.
                            If kraj_dost.Trim <> "" Then
                                'Kontrahent zagraniczny:
                                Knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & Nip_kontrahent.Replace(kraj_dost, "").Replace("'", "''") & "' and Knt_NipKraj = '" & kraj_dost.Replace("'", "''") & "' ")
                            Else
                                'Kontrahent krajowy:
                                Knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & Nip_kontrahent.Replace("'", "''") & "'  ")
                            End If


                        Catch ex As Exception
                            ' Any lookup failure falls through to Dodaj_KNT, which repeats the
                            ' prefix and country logic while it creates the contractor.
                            Knt = Dodaj_KNT(row_faktura)
                        End Try
                    Else

                        Knt = Dodaj_KNT(row_faktura)

                    End If

                    Vat.Podmiot = Knt
                    Vat.NipE = Knt.NipE

                    Vat.JPK_FA = 1
                    Vat.Dokument = row_faktura(5).ToString.Trim

                    ' Unlike Dodaj_Vat, cell 9 is read without a length check, so every row here
                    ' must have at least ten cells. SPRZEDAZ selects sales and any other text
                    ' selects purchase.
                    If row_faktura(9).ToString.Trim.ToUpper = "SPRZEDAZ" Then
                        Vat.Typ = 2
                        Vat.Rejestr = Rejestr_VAT_Sprzedaz
                    Else
                        Vat.Typ = 1
                        Vat.Rejestr = Rejestr_VAT_Zakup
                    End If

                    ' DataZap and DataWys both take cell 6. DataOpe is set only when cell 7 is
                    ' neither DBNull nor Nothing, and otherwise it stays as the new record has it.
                    Vat.DataZap = row_faktura(6).ToString.Trim
                    If Not IsDBNull(row_faktura(7)) AndAlso Not IsNothing(row_faktura(7)) Then
                        Vat.DataOpe = row_faktura(7).ToString.Trim
                    End If

                    Vat.DataWys = row_faktura(6).ToString.Trim
                    Vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Forma_Platnosci.Replace("'", "''") & "'")
                    Vat.CzyZaplacono = Czy_oznaczac

                    '-----------------------
                    'Pętla w zależności czy Zakup czy Sprzedaż


                    If row_faktura(9).ToString.Trim.ToUpper = "SPRZEDAZ" Then
                        ' The scan starts at column 10 and ends one below the JK_MIN result, with
                        ' 36 for sales and 17 for purchases. If JK_MIN returns 36, the pairs run
                        ' from (10,11) to (34,35), thirteen in all.
                        nr_kolumny_pierwszej = 10
                        nr_kolumny_ostatniej = (JK_MIN(36, row_faktura.Count) - 1)

                    Else

                        nr_kolumny_pierwszej = 10
                        nr_kolumny_ostatniej = (JK_MIN(17, row_faktura.Count) - 1)

                    End If


                    For x_kolumny = nr_kolumny_pierwszej To nr_kolumny_ostatniej
                        Try
                            ' Each amount cell is indexed with (0), so it holds a collection whose
                            ' first item is the amount, not a bare number. Reading both here makes a
                            ' pair without its VAT cell fail before any element is added.
                            Dim kwota_netto As String = row_faktura(x_kolumny)(0)
                            Dim kwota_vat As String = row_faktura(x_kolumny + 1)(0)

                            ' A pair whose net converts to zero adds no element. A zero VAT with a
                            ' non-zero net still adds an element, with Stawka 0.
                            If row_faktura(x_kolumny)(0).ToString.Replace(".", ",") <> 0 Then

                                TraElem = Vat.Elementy.AddNew 'aktualizacja wierszy do pozycji na dokumencie.
                                If row_faktura(x_kolumny + 1)(0).ToString.Replace(".", ",") <> 0 Then          'Stawka

                                    ' The rate is VAT*100/net rounded away from zero. For example,
                                    ' 115 on 500 gives 23, and 41,25 on 825 gives 5.
                                    TraElem.Stawka = Math.Round(row_faktura(x_kolumny + 1)(0).ToString.Replace(".", ",") * 100 / row_faktura(x_kolumny)(0).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                                    TraElem.Flaga = 2

                                Else

                                    TraElem.Stawka = 0
                                    TraElem.Flaga = 2

                                End If

                                TraElem.Odliczenia = 1
                                TraElem.Netto = row_faktura(x_kolumny)(0).ToString.Replace(".", ",")

                                TraElem.VAT = row_faktura(x_kolumny + 1)(0).ToString.Replace(".", ",")

                                'Sprawdzanie VAT korygujący:
                                If TraElem.Netto < 0 Then
                                    Vat.Korekta = 1
                                End If

                                'Uzupełnienie elementu VAT o Kategorie i Opis - Ukłądy wielofirmowe:
                                platnosci_z_XLS_pola_Dodatkowe(Vat.Dokument, TraElem)


                                ' After the helper has set the element's category from the
                                ' matching payment row, the header takes that category only when
                                ' KatID is non-zero. KategoriaOpis is copied every time, so the
                                ' header keeps the description of the last element added.
                                If TraElem.KatID <> 0 Then
                                    Vat.Kategoria = TraElem.Kategoria
                                End If
                                Vat.KategoriaOpis = TraElem.KatOpis

                            End If
                            oo()
                        Catch ex As Exception
                            oo()
                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd kwoty VAT, nie dodam jej do zapisu! " & ex.Message, False, "", False, False)
                        End Try
                        ' Together with the For loop's own step, this advances by two cells per
                        ' pass, also past a pair that failed, so each pass reads one net cell and
                        ' the VAT cell after it. Pairs start at (10, 11), then (12, 13), and so on.
                        x_kolumny = x_kolumny + 1
                    Next
                    oo()
                    'Atrybuty FP (jpk_v7) poze od wersji v7 do 19 pozycji (9 przyporządkowań)
                    If Not IsNothing(row_faktura(8)) Then
                        ' Each entry of cell 8 is a pair of kind and code. Every entry whose kind
                        ' is not 3 and whose code is non-blank is added as a JPK code, so several
                        ' codes can stack on one record.
                        For Each nr_kod_opis As Object In row_faktura(8)
                            If nr_kod_opis(0) <> 3 Then
                                If nr_kod_opis(1).ToString.Trim <> "" Then
                                    Vat.DodajKodJPKV7Bezwarunkowo(nr_kod_opis(1))

                                End If
                            End If


                        Next
                    End If

                    'Podstawa prawna i ZWR (MPP - ZWR )(MPP) frma płatnośći od 21 pozycji (przyporządkowanie)
                    If Not IsNothing(row_faktura(8)) Then

                        ' Kind-3 codes get a separate pass that looks only at the first entry of
                        ' cell 8. A kind-3 entry in any later position is added by neither loop.
                        Dim tbl_fp As ArrayList = row_faktura(8)

                        If tbl_fp.Count > 0 Then

                            If tbl_fp(0)(0) = 3 Then
                                Vat.DodajKodJPKV7Bezwarunkowo((tbl_fp(0)(1) & "").ToString)

                            End If
                        End If



                    End If

                    ' The first payment row whose cell 0 matches the document number (trimmed, any
                    ' case) and has a non-blank payment form overrides the form and sets Termin
                    ' from cell 1. Rows with a blank form are passed over, so a later row for the
                    ' same document can still match.
                    If tbl_FakturyPlatnosci.Count > 0 Then

                        For Each tbl_platnosc As Object() In tbl_FakturyPlatnosci

                            If Not IsDBNull(tbl_platnosc(2)) Then
                                If tbl_platnosc(2).Trim <> "" Then
                                    If Vat.Dokument.Trim.ToUpper = tbl_platnosc(0).Trim.ToUpper Then
                                        Vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & tbl_platnosc(2).Trim.Replace("'", "''") & "'")
                                        Vat.Termin = tbl_platnosc(1)


                                        '---------------
                                        'Uzupełnienie pola: Strona VAT -> Zapłacono
                                        '---------------
                                        If tbl_platnosc(5) = 0 Then
                                            ' The paid flag from the import can only clear
                                            ' CzyZaplacono. Any value other than 0 keeps the value
                                            ' taken from the settings.
                                            Vat.CzyZaplacono = 0
                                        End If

                                        '-----------------------
                                        'Blok dodający rejestr do adnotacji na vat jeżeli została przypisana do tej kolumny.
                                        '-----------------------
                                        If Not IsDBNull(tbl_platnosc(6)) Then
                                            If tbl_platnosc(6) <> "" Then
                                                ' A non-empty cell 6 replaces the register chosen
                                                ' from cell 9. This happens before the register is
                                                ' logged below.
                                                Vat.Rejestr = tbl_platnosc(6)
                                            End If
                                        End If

                                        Exit For
                                    End If
                                End If
                            End If

                        Next
                    End If
                    '-----------------------

                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & Vat.Rejestr, False, "", False, False)

                    '----------------------
                    'Wypełnienie pozycji Numer KSeF
                    If tbl_FakturyPlatnosci.Count > 0 Then

                        ' The KSeF lookup is a separate pass that takes the first row with a
                        ' matching number, whether or not that row has a payment form. A document
                        ' can therefore get a KSeF number without any payment override.
                        For Each tbl_platnosc As Object() In tbl_FakturyPlatnosci

                            If Vat.Dokument.Trim.ToUpper = tbl_platnosc(0).Trim.ToUpper Then

                                ' Prepending an empty string turns a Nothing cell into text before
                                ' Trim.
                                Vat.NrKSeF = ("" & tbl_platnosc(7)).Trim
                                Exit For
                            End If
                        Next
                    End If

                    'Przeniesienie elementu (Pozycji) na dokument.

                    Dim wynik As String = Vat.SprawdzDuplikatVATEx(0)

                    If wynik = "" Then

                        JK_OPT_Sesja.Save()

                    Else
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & wynik, False, "", False, False)
                    End If

                Catch ex As Exception
                    If Not IsNothing(ex.InnerException) Then
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.InnerException.Message, False, "", False, False)
                    Else
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ControlChars.NewLine & ex.Message, False, "", False, False)
                    End If

                End Try
                If licznik >= 10 And demo Then
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                    Exit For
                End If

            Next

            JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()

        End If


        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""

    End Sub

    ''' <summary>
    ''' Copies the category and category description from the first payment row whose document
    ''' number matches onto one VAT element. It stops at that first match even if it sets nothing. A
    ''' category code that the Item lookup cannot resolve is logged and left unset, and the element
    ''' is not dropped.
    ''' </summary>
    Private Sub platnosci_z_XLS_pola_Dodatkowe(ByVal rVAT_Dokument As String, ByRef rElement As CDNRVAT.VATElement)

        If tbl_FakturyPlatnosci.Count > 0 Then

            For Each tbl_platnosc As Object() In tbl_FakturyPlatnosci

                If rVAT_Dokument.Trim.ToUpper = tbl_platnosc(0).Trim.ToUpper Then

                    If Not IsDBNull(tbl_platnosc(3)) Then
                        If tbl_platnosc(3).ToString.Trim <> "" Then

                            Try
                                ' The category is resolved by Kat_KodSzczegol in JK_OPT_Sesja, the
                                ' current document's session, which is the session the record is
                                ' saved in.
                                rElement.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").item(" Kat_KodSzczegol = '" & tbl_platnosc(3).ToString.Trim.Replace("'", "''") & "' ")
                            Catch ex As Exception
                                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBrak kategorii " & tbl_platnosc(3).ToString.Trim & ", nie ustawie jej na zapisie!", False, "", False, False)
                            End Try
                        End If
                    End If

                    If Not IsDBNull(tbl_platnosc(4)) Then
                        If tbl_platnosc(4).ToString.Trim <> "" Then
                            ' The description is assigned only when non-blank, so an empty cell
                            ' keeps the KatOpis the element already had.
                            rElement.KatOpis = tbl_platnosc(4)
                        End If
                    End If
                    Exit For

                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns a contractor for the row. It uses the placeholder contractor when the form's
    ''' Nieokreślony option is checked or the row's NIP is the placeholder. Otherwise it adds a new
    ''' contractor, saves it in its own session and re-reads it by code. A failure while adding
    ''' falls back to the placeholder.
    ''' </summary>
    Private Function Dodaj_KNT(ByVal pom_tab_TraNag_row As Object) As CDNHeal.Kontrahent
        ' Dodanie kontrahenta do bazy:

        Dim Kontrahent_KNT As CDNHeal.Kontrahent = Nothing

        If Form1.RadioButton_Nieokreslony.Checked = True Or _Nip_Nieokreslony.ToUpper = (pom_tab_TraNag_row(0) & "").ToString.Replace(" ", "").Replace("-", "").Trim.ToUpper Then
            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PUżyję kontrahenta: " & _Nip_Nieokreslony.ToUpper, False, "", False, False)
            Kontrahent_KNT = Uzyj_KNT_Nieokreslony(Kontrahent_KNT, pom_tab_TraNag_row)

        Else
            ' The NIP is built as in Dodaj_Vat_V7: spaces and dashes are removed and cell 3 is
            ' prepended when it is not Nothing. The result of JK_NIP_oddaj_Kraj, with Nothing
            ' turned into an empty string, is taken as the country code.
            Dim NipKNT As String = (pom_tab_TraNag_row(0) & "").ToString.Replace(" ", "").Replace("-", "").Trim

            If Not IsNothing(pom_tab_TraNag_row(3)) Then
                NipKNT = (pom_tab_TraNag_row(3) & "").ToString.Trim & NipKNT
            End If

            Dim kraj_poczta As String = If(JK_NIP.JK_NIP_oddaj_Kraj(NipKNT), "")

            sesja_KNT = JK_OPT_Login.CreateSession

            Try
                sesja_KNT = JK_OPT_Login.CreateSession
                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
                Kontrahent_KNT = Podmioty.addNew

                If NipKNT <> "" Then

                    If kraj_poczta.Trim <> "" Then
                        ' A SprawdzNIP result of 0 is treated as an invalid NIP, which is logged
                        ' and blanked, and the contractor is then created without it. Foreign
                        ' numbers are checked without their prefix, so "AB123" is checked as "123"
                        ' for "AB".
                        If Kontrahent_KNT.NumerNIP.SprawdzNIP(kraj_poczta, NipKNT.Replace(kraj_poczta, "")) = 0 Then
                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłędny NIP: " & NipKNT & " !", False, "", False, False)
                            NipKNT = ""
                        End If
                    Else
                        If Kontrahent_KNT.NumerNIP.SprawdzNIP(kraj_poczta, NipKNT) = 0 Then
                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłędny NIP: " & NipKNT & " !", False, "", False, False)
                            NipKNT = ""
                        End If
                    End If

                    If (NipKNT) <> "" Then

                        ' A valid NIP also serves as the contractor code, so the re-read below by
                        ' Knt_Kod finds it. NipE gets the number without the country prefix, and
                        ' NIPKraj holds the prefix.
                        Kontrahent_KNT.Akronim = NipKNT
                        Kontrahent_KNT.NumerNIP.NIPKraj = kraj_poczta

                        If kraj_poczta.Trim <> "" Then
                            Kontrahent_KNT.NipE = NipKNT.Replace(kraj_poczta, "")
                        Else
                            Kontrahent_KNT.NipE = NipKNT
                        End If

                    Else
                        ' A NIP that failed validation leaves no code to use, so the current tick
                        ' count becomes the code and Finalny stays 0. A row with no NIP at all
                        ' gets a tick-count code as well, but with Finalny 1.
                        Kontrahent_KNT.Akronim = Now.Ticks

                    End If

                    Kontrahent_KNT.Finalny = 0
                Else
                    Kontrahent_KNT.Akronim = Now.Ticks
                    Kontrahent_KNT.Finalny = 1


                End If

                ' The name is split into three 50-character fields. A 120-character name fills
                ' Nazwa1 and Nazwa2 and puts its last 20 characters in Nazwa3, and anything beyond
                ' 150 characters is dropped.
                Kontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(1) & "").ToString, 1, 50)
                Kontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(1) & "").ToString, 51, 50)
                Kontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(1) & "").ToString, 101, 50)
                Kontrahent_KNT.Adres.Ulica = If((pom_tab_TraNag_row(4) & "").ToString, "")

                Kontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(2) & "").ToString
                Kontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row(3) & "").ToString

                If Domyslne_Konto_Przychodowe.Trim <> "" Then Kontrahent_KNT.KontoOdb = Domyslne_Konto_Przychodowe
                If Domyslne_Konto_Rozchodowe.Trim <> "" Then Kontrahent_KNT.KontoDost = Domyslne_Konto_Rozchodowe

                ' This Save commits the contractor in sesja_KNT separately from the VAT record.
                ' The contractor therefore remains even if the record is later rejected as a
                ' duplicate or fails.
                sesja_KNT.Save()

                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row(1) & "").ToString & " , NIP: " & NipKNT, False, "", False, False)

                ' Re-reads the saved contractor by Knt_Kod through the same session. The caller
                ' assigns the returned object to Vat.Podmiot in its own session.
                Kontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Kontrahent_KNT.Akronim.Replace("'", "''") & "'")

            Catch ex As Exception
                ' On failure the contractor is taken from the placeholder record instead, and the
                ' log message names the placeholder.
                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row(1) & "").ToString & " , NIP: " & NipKNT & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                Kontrahent_KNT = Uzyj_KNT_Nieokreslony(Kontrahent_KNT, pom_tab_TraNag_row)

            End Try

        End If

        Return Kontrahent_KNT

    End Function

    ''' <summary>
    ''' Loads the contractor whose Knt_Kod is the placeholder string in a fresh sesja_KNT and
    ''' overwrites its name and address with the row's values, using the same 50-character split.
    ''' The incoming rKontrahent_KNT is discarded, and this function does not call Save.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, ByVal pom_tab_TraNag_row As Object) As CDNHeal.Kontrahent

        sesja_KNT = JK_OPT_Login.CreateSession
        ' An exception from this lookup propagates out of Dodaj_KNT to the transfer routine's
        ' per-document Catch, which logs it and moves on to the next document.
        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & _Nip_Nieokreslony.Replace("'", "''") & "'")

        rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(1) & "").ToString, 1, 50)
        rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(1) & "").ToString, 51, 50)
        rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(1) & "").ToString, 101, 50)
        rKontrahent_KNT.Adres.Ulica = If((pom_tab_TraNag_row(4) & "").ToString, "")

        rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(2) & "").ToString
        rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row(3) & "").ToString

        Return rKontrahent_KNT

    End Function


    ' ------------------------------'
    '-----Wersje maturalne VAT-----'
    ' ------------------------------'

    Public Sub Dodaj_Vat7()
        ' Przypisanie zmiennej JK_OPT_Sesja aktualnej sesji optima i sprawdzenierzystracji vat.

        Dim Licznik As Integer = 0


        ' Same row format and steps as Dodaj_Vat, except that every record goes to the sales
        ' register with Typ 2 regardless of row length, and the placeholder NIP is compared with
        ' its exact case.
        If tbl_Faktury.Count > 0 Then

            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & liczba_faktur, False, "", False, False)
            If demo = True Then JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)

            Dim Forma_Platnosci As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślna forma płatności", False).ToString.Trim
            Dim Czy_oznaczac As Integer = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Czy oznaczać jako Zapłacono?", False).ToString.Trim.ToUpper = "TAK", 1, 0)
            Dim Rejestr_VAT_Sprzedaz As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr sprzedaży", False).ToString.Trim
            Dim Rejestr_VAT_Zakup As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Domyślny rejestr zakupu", False).ToString.Trim

            For Each pom_tab_TraNag_row As ArrayList In tbl_Faktury

                Licznik += 1

                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Generuję zapisy vat dla kontrahenta: " & pom_tab_TraNag_row(0).ToString.Trim & ControlChars.NewLine & pom_tab_TraNag_row(1).ToString.Trim & ControlChars.NewLine & "Dokument: " & pom_tab_TraNag_row(5).ToString.Trim, False, "", False, False)
                Form1.TSL_Status.Text = "Generuję zapisy dla: " & pom_tab_TraNag_row(0).ToString.Trim & ControlChars.NewLine & "Dokument: " & pom_tab_TraNag_row(5).ToString.Trim

                My.Application.DoEvents()

                Try
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession
                    Dim Vat As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    Dim TraElem As VATElement

                    Dim Knt As CDNHeal.Kontrahent

                    If _Nip_Nieokreslony <> pom_tab_TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim Then

                        Try
                            ' Szukanie w tablicy kontrahentów przed przeniesieniem:
                            Dim Nip_kontrahent As String = pom_tab_TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim
                            Nip_kontrahent = IIf(IsNumeric(Mid(Nip_kontrahent, 1, 2)) = False, Mid(Nip_kontrahent, 3), Nip_kontrahent)
                            Knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & Nip_kontrahent.Replace("'", "''") & "'")
                        Catch ex As Exception
                            Knt = Dodaj_KNT(pom_tab_TraNag_row)
                        End Try
                    Else
                        Knt = Dodaj_KNT(pom_tab_TraNag_row)
                    End If


                    Vat.Podmiot = Knt


                    Vat.NipE = Knt.NipE

                    Vat.JPK_FA = 1
                    Vat.Dokument = pom_tab_TraNag_row(5).ToString.Trim
                    ' Type and register are fixed here. On this path cell 9 is never a type marker
                    ' and is read only as the second net amount.
                    Vat.Typ = 2
                    Vat.Rejestr = Rejestr_VAT_Sprzedaz

                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & Vat.Rejestr, False, "", False, False)

                    Vat.DataZap = pom_tab_TraNag_row(6).ToString.Trim
                    Vat.DataOpe = pom_tab_TraNag_row(6).ToString.Trim
                    Vat.DataWys = pom_tab_TraNag_row(6).ToString.Trim
                    Vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Forma_Platnosci.Replace("'", "''") & "'")
                    Vat.CzyZaplacono = Czy_oznaczac

                    Try
                        If pom_tab_TraNag_row(7).ToString.Replace(".", ",") <> 0 Then

                            TraElem = Vat.Elementy.AddNew

                            If pom_tab_TraNag_row(8).ToString.Replace(".", ",") <> 0 Then

                                TraElem.Stawka = Math.Round(pom_tab_TraNag_row(8).ToString.Replace(".", ",") * 100 / pom_tab_TraNag_row(7).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)
                                TraElem.Flaga = 2

                            Else

                                TraElem.Stawka = 0
                                TraElem.Flaga = 2

                            End If

                            TraElem.Odliczenia = 1
                            TraElem.Netto = pom_tab_TraNag_row(7).ToString.Replace(".", ",")
                            TraElem.VAT = pom_tab_TraNag_row(8).ToString.Replace(".", ",")

                            If TraElem.Netto < 0 Then
                                Vat.Korekta = 1
                            End If

                        End If
                    Catch ex As Exception
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd kwoty VAT, nie dodam jej do zapisu! " & ex.Message, False, "", False, False)
                    End Try

                    ' As in Dodaj_Vat, rows of 10 or 11 cells add the (9,10) pair, while longer
                    ' rows skip it and add (11,12) instead.
                    If pom_tab_TraNag_row.Count > 9 And pom_tab_TraNag_row.Count <= 11 Then

                        Try
                            If pom_tab_TraNag_row(9).ToString.Replace(".", ",") <> 0 Then

                                TraElem = Vat.Elementy.AddNew
                                If pom_tab_TraNag_row(10).ToString.Replace(".", ",") <> 0 Then

                                    TraElem.Stawka = Math.Round(pom_tab_TraNag_row(10).ToString.Replace(".", ",") * 100 / pom_tab_TraNag_row(9).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                                    TraElem.Flaga = 2

                                Else
                                    TraElem.Stawka = 0
                                    TraElem.Flaga = 2

                                End If

                                TraElem.Odliczenia = 1
                                TraElem.Netto = pom_tab_TraNag_row(9).ToString.Replace(".", ",")

                                TraElem.VAT = pom_tab_TraNag_row(10).ToString.Replace(".", ",")

                                If TraElem.Netto < 0 Then
                                    Vat.Korekta = 1
                                End If
                            End If
                        Catch ex As Exception
                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd kwoty VAT, nie dodam jej do zapisu! " & ex.Message, False, "", False, False)
                        End Try

                    End If


                    If pom_tab_TraNag_row.Count > 11 Then

                        Try
                            If pom_tab_TraNag_row(11).ToString.Replace(".", ",") <> 0 Then

                                TraElem = Vat.Elementy.AddNew
                                If pom_tab_TraNag_row(12).ToString.Replace(".", ",") <> 0 Then

                                    TraElem.Stawka = Math.Round(pom_tab_TraNag_row(12).ToString.Replace(".", ",") * 100 / pom_tab_TraNag_row(11).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                                    TraElem.Flaga = 2

                                Else
                                    TraElem.Stawka = 0
                                    TraElem.Flaga = 2

                                End If

                                TraElem.Odliczenia = 1
                                TraElem.Netto = pom_tab_TraNag_row(11).ToString.Replace(".", ",")

                                TraElem.VAT = pom_tab_TraNag_row(12).ToString.Replace(".", ",")

                                If TraElem.Netto < 0 Then
                                    Vat.Korekta = 1
                                End If
                            End If
                        Catch ex As Exception
                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd kwoty VAT, nie dodam jej do zapisu! " & ex.Message, False, "", False, False)
                        End Try

                    End If

                    Dim wynik As String = Vat.SprawdzDuplikatVATEx(0)

                    If wynik = "" Then

                        JK_OPT_Sesja.Save()

                    Else
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & wynik, False, "", False, False)
                    End If


                Catch ex As Exception
                    If Not IsNothing(ex.InnerException) Then
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.InnerException.Message, False, "", False, False)
                    Else
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ControlChars.NewLine & ex.Message, False, "", False, False)
                    End If

                End Try
                ' As in the other routines, demo mode stops after ten attempted documents,
                ' counting failures and duplicates.
                If Licznik >= 10 And demo Then
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                    Exit For
                End If

            Next

            JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()

        End If


        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""

    End Sub

End Module
