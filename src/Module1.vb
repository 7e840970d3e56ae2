' Imports sales and purchase rows from an XML VAT register file by scanning its text for tags,
' with no XML parser. Wczytaj_PLIK_VAT7_New asks for a file when no name is given, then finds the
' tag prefix and takes the company's tax number from the Podmiot1 section. It then cuts the text
' into row pieces and walks each piece element by element, filling a fixed-slot list for every
' row. Counterparty tax numbers pass through Czyszczenie_NIPu, which removes text fragments read
' once from the registry and cached in a module field. Each call resets and refills the shared
' tbl_FakturyVAT7 and liczba_faktur and shows a progress window, which every exit path hides.
Imports System.Text
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne

Module Module1
    ''' <summary>
    ''' Stays Nothing until the first Czyszczenie_NIPu call fills it from the registry, so the
    ''' setting is read once; resetting it to Nothing makes the next call read it again.
    ''' </summary>
    Public _Czyszczenie_NIPu() As String = Nothing
    ''' <summary>
    ''' Upper-cases the number, then deletes each configured fragment in list order and trims after
    ''' each one; both sides are upper-cased, so case does not matter. Example: if the setting holds
    ''' "Brak^BR AK", the input " brak " becomes " BRAK ", and removing "BRAK" and trimming leaves
    ''' "".
    ''' </summary>
    Private Function Czyszczenie_NIPu(ByVal _NIP As String) As String
        'Czyszczenie NIPu
        If IsNothing(_Czyszczenie_NIPu) = True Then _Czyszczenie_NIPu = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Usuń teksty w NIP-ie (Brak^BR AK^B RAK)", False).ToString.Trim.Split("^")
        Dim _t As String = _NIP.ToUpper
        ' A blank number is returned at once, without trimming, so it may still hold whitespace.
        If _t.Trim = "" Then Return _t
        ' An empty fragment, as a list ending with "^" gives, removes nothing.
        For Each _Mask As String In _Czyszczenie_NIPu
            If _Mask <> "" Then _t = _t.Replace(_Mask.ToUpper, "").Trim
        Next
        Return _t
    End Function
    ''' <summary>
    ''' Returns {company NIP, "OK", tbl_FakturyVAT7} on success and a four-item array {NIP, message,
    ''' "|" &amp; detail, Nothing} on error. If the file dialog is cancelled, nothing is assigned
    ''' and the result is Nothing. _Form is late bound and must expose Button_Zapisz,
    ''' OpenFileDialog1 and Refresh.
    ''' </summary>
    Public Function Wczytaj_PLIK_VAT7_New(ByVal _NazwaPliku As String, ByVal _Form As Object) As Object()
        ' The shared count and list are reset first, so a second import replaces the rows of the
        ' first.
        liczba_faktur = 0
        _Form.Button_Zapisz.Text = "Rozpocznij import " & _NazwaPliku
        tbl_FakturyVAT7 = New ArrayList
        Dim _Blad As Boolean = False
        Dim _Przechodz_dalej As Boolean = True
        Dim _NipFirmy As String = ""
        '----------------------------------------------------------------------------------------------------------
        If _NazwaPliku.Trim = "" Then
            _Form.Button_Zapisz.Enabled = False
            _Form.OpenFileDialog1.Filter = "Plik XML|*.xml"
            _Form.OpenFileDialog1.FileName = "*.xml"
            ' Cancelling sets _Przechodz_dalej to False, which skips all the work and leaves the
            ' save button disabled.
            _Przechodz_dalej = _Form.OpenFileDialog1.ShowDialog = DialogResult.OK
            _NazwaPliku = _Form.OpenFileDialog1.FileName
        End If
        '----------------------------------------------------------------------------------------------------------
        _Form.Refresh()
        If _Przechodz_dalej = True Then
            ' From here on, each exit path hides this progress window.
            Call JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(_Form, JK_Progres)
            Try
                Dim _Kodowanie As Encoding = Encoding.GetEncoding("Windows-1250")
                ' The whole file is read into memory as one string, and every later step searches
                ' that string.
                Dim objReader As New System.IO.StreamReader(_NazwaPliku)
                Try
                    Dim _ZawartoscPliku As String = objReader.ReadToEnd()
                    '--------
                    Dim _Typ_kodowania_adresu As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Typ kodowania adresu", False).ToString.Trim
                    '--------
                    Dim _Przedr As String = ""
                    ' The checks run in order, so the last prefix found wins; with none found the
                    ' prefix stays empty and unprefixed tags are matched.
                    If InStr(_ZawartoscPliku, "<tns:SprzedazWiersz") > 0 Or InStr(_ZawartoscPliku, "<tns:ZakupWiersz") > 0 Then _Przedr = "tns:"
                    If InStr(_ZawartoscPliku, "<etd:SprzedazWiersz") > 0 Or InStr(_ZawartoscPliku, "<etd:ZakupWiersz") > 0 Then _Przedr = "etd:"
                    If InStr(_ZawartoscPliku, "<nsvat:SprzedazWiersz") > 0 Or InStr(_ZawartoscPliku, "<nsvat:ZakupWiersz") > 0 Then _Przedr = "nsvat:"
                    ' Takes the text from the first "Podmiot1" up to "PelnaNazwa>", then from just
                    ' after the first "NIP>" up to the next "<". Example:
                    ' "Podmiot1><tns:NIP>1234567890</tns:NIP><tns:PelnaNazwa>" gives "1234567890".
                    ' If "Podmiot1" is absent, InStr returns 0, Mid throws on start 0, and the
                    ' catch at the end of this block reports a decoding error.
                    Dim _t1 As String = Mid(_ZawartoscPliku, InStr(_ZawartoscPliku, "Podmiot1"))
                    _t1 = Mid(_t1, 1, InStr(_t1, "PelnaNazwa>"))
                    _t1 = Mid(_t1, InStr(_t1, "NIP>") + 4)
                    _t1 = Mid(_t1, 1, InStr(_t1, "<") - 1)
                    _NipFirmy = _t1
                    '--------
                    Dim w1 As Integer = 0
                    '--------
                    Dim _lista_faktur_do_zwrotu As New ArrayList
                    Try
                        Dim _lista_faktur As New ArrayList
                        Dim _t2 As String = _ZawartoscPliku
                        ' Sales rows are taken only from text before the SprzedazCtrl tag, without
                        ' its "<", which a file without a prefix would read as one more tag. If that
                        ' tag is missing, Mid gets length 0, the text is empty and no sales rows
                        ' are read.
                        _t2 = Mid(_t2, 1, Math.Max(InStr(_t2, "<" & _Przedr & "SprzedazCtrl>") - 1, 0))
                        ' Splitting on the opening row tag without its ">" leaves the text before
                        ' the first row as the first piece. The RemoveAt on the next line drops
                        ' that piece, so each remaining piece is one row's body.
                        _lista_faktur.AddRange(JK_Split(_t2, "<" & _Przedr & "SprzedazWiersz", StringSplitOptions.RemoveEmptyEntries))
                        If _lista_faktur.Count > 0 Then _lista_faktur.RemoveAt(0)
                        '----
                        _t2 = _ZawartoscPliku
                        _t2 = Mid(_t2, 1, Math.Max(InStr(_t2, "<" & _Przedr & "ZakupCtrl>") - 1, 0))
                        Dim _lista_faktur_B As New ArrayList
                        _lista_faktur_B.AddRange(JK_Split(_t2, "<" & _Przedr & "ZakupWiersz", StringSplitOptions.RemoveEmptyEntries))
                        If _lista_faktur_B.Count > 0 Then _lista_faktur_B.RemoveAt(0)
                        '------------------------------------------------------------------------
                        _lista_faktur_do_zwrotu.AddRange(_lista_faktur)
                        _lista_faktur_do_zwrotu.AddRange(_lista_faktur_B)
                        '------------------------------------------------------------------------
                    Catch ex As Exception
                        oo()
                    End Try
                    oo()
                    For Each _Faktura As String In _lista_faktur_do_zwrotu
                        ' Slots 0 to 9 hold: 0 counterparty number, 1 name, 3 country code, 5
                        ' document number, 6 issue or purchase date, 7 sale date, 8 marker list
                        ' and 9 "Zakup" or "Sprzedaz". Slots 2 and 4 are not set here. Amounts are
                        ' appended from index 10 on.
                        Dim _Faktura_Pozycja As New ArrayList
                        For i1 As Integer = 0 To 9
                            _Faktura_Pozycja.Add(Nothing)
                        Next
                        '----
                        Dim lista_pozycji_15_30 As New ArrayList
                        '--------
                        w1 += 1
                        ' Integer division minus real division is zero only for multiples of ten:
                        ' w1 = 20 gives 2 - 2.0 = 0, and w1 = 25 gives 2 - 2.5 = -0.5. The label
                        ' and DoEvents therefore run on every tenth row.
                        If w1 \ 10 - w1 / 10 = 0 Then
                            JK_Progres.Label.Text = "Wczytywanie faktur sprzedaży / zakupu: " & w1
                            My.Application.DoEvents()
                        End If
                        '--------
                        If _Faktura.Trim <> "" Then
                            Try
                                Dim _tw_Faktura As String = _Faktura.Trim
                                ' Each pass jumps past the next "<" plus prefix, takes the element
                                ' name up to ">" and the value up to the next closing tag. The
                                ' remaining text keeps that closing tag, but it does not match "<"
                                ' & prefix when the prefix is non-empty. With an empty prefix,
                                ' closing tags also match and give names starting with "/", which
                                ' fall to Case Else.
                                While True
                                    Dim _ts As Integer = InStr(_tw_Faktura, "<" & _Przedr)
                                    If _ts > 0 Then
                                        _tw_Faktura = Mid(_tw_Faktura, _ts + Len("<" & _Przedr)) 'Ucinanie początku elementu <...>komórka
                                        '----
                                        Dim _ts2 As Integer = InStr(_tw_Faktura, ">") 'Szukaj koniec
                                        If _ts2 + 1 < _tw_Faktura.Length Then
                                            oo()
                                        Else
                                            oo()
                                        End If
                                        '----
                                        Dim _NazwaPola As String = Mid(_tw_Faktura, 1, _ts2 - 1).Trim 'Ucinanie początku elementu <...>
                                        ' Example: remaining text "K_19>1000.00</tns:K_19>..."
                                        ' gives the name "K_19". The value part
                                        ' "1000.00</tns:K_19>..." has "</tns:" at position 8, so
                                        ' the value is cut to "1000.00".
                                        Dim _Wartosc As String = Mid(_tw_Faktura, _ts2 + 1).Trim 'Ucinanie początku elementu <...>komórka
                                        Dim _ts3 = InStr(_Wartosc, "</" & _Przedr)
                                        ' An empty element such as "<tns:K_10></tns:K_10>" has its
                                        ' closing tag at position 1 and is skipped.
                                        ' Whitespace-only values are skipped too, because the
                                        ' value was trimmed.
                                        If _ts3 > 1 Then 'Szukaj koniec elementu 
                                            _Wartosc = Mid(_Wartosc, 1, InStr(_Wartosc, "</" & _Przedr) - 1).Trim  'Ucinaj element
                                            ' CDATA wrappers are removed. Entity references such
                                            ' as &amp; are kept as written.
                                            If InStr(_Wartosc, "<![CDATA[") > 0 Then
                                                _Wartosc = _Wartosc.Replace("<![CDATA[", "").Replace("]]>", "")
                                                _Wartosc = _Wartosc.Trim
                                            End If
                                            Select Case _NazwaPola
                                                ' The row kind comes from which ordinal-number
                                                ' element the row holds; the number itself is not
                                                ' kept.
                                                Case "LpZakupu" : _Faktura_Pozycja(9) = "Zakup"
                                                Case "LpSprzedazy" : _Faktura_Pozycja(9) = "Sprzedaz"
                                                Case "NrKontrahenta", "NrDostawcy" : _Faktura_Pozycja(0) = Czyszczenie_NIPu(_Wartosc.Trim)
                                                Case "KodKrajuNadaniaTIN" : _Faktura_Pozycja(3) = _Wartosc
                                                Case "NazwaKontrahenta", "NazwaDostawcy" : _Faktura_Pozycja(1) = _Wartosc
                                                Case "DowodSprzedazy", "DowodZakupu" : _Faktura_Pozycja(5) = _Wartosc
                                                Case "DataWystawienia", "DataZakupu"
                                                    If _Wartosc.Length < 10 Then oo()
                                                    ' A date with no "-" is read as YYYYMMDD and
                                                    ' rebuilt, so "20240131" becomes "2024-01-31". Mid
                                                    ' on shorter text returns shorter pieces rather than
                                                    ' failing: "2024" becomes "2024--". The date is
                                                    ' stored as text.
                                                    _Faktura_Pozycja(6) = IIf(InStr(_Wartosc, "-") > 0, _Wartosc, Mid(_Wartosc, 1, 4) & "-" & Mid(_Wartosc, 5, 2) & "-" & Mid(_Wartosc, 7, 2))
                                                Case "DataSprzedazy"
                                                    If _Wartosc.Length < 10 Then oo()
                                                    _Faktura_Pozycja(7) = IIf(InStr(_Wartosc, "-") > 0, _Wartosc, Mid(_Wartosc, 1, 4) & "-" & Mid(_Wartosc, 5, 2) & "-" & Mid(_Wartosc, 7, 2))
                                                ' Marker entries are {kind, text}: 3 holds the
                                                ' document type value, 0 a GTU code and 1 a
                                                ' procedure marker. For kinds 0 and 1 only the
                                                ' element name is stored, not its value.
                                                Case "TypDokumentu" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {3, _Wartosc.Trim})
                                                Case "GTU_01" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_01"})
                                                Case "GTU_02" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_02"})
                                                Case "GTU_03" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_03"})
                                                Case "GTU_04" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_04"})
                                                Case "GTU_05" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_05"})
                                                Case "GTU_06" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_06"})
                                                Case "GTU_07" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_07"})
                                                Case "GTU_08" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_08"})
                                                Case "GTU_09" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_09"})
                                                Case "GTU_10" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_10"})
                                                Case "GTU_11" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_11"})
                                                Case "GTU_12" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_12"})
                                                Case "GTU_13" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {0, "GTU_13"})
                                                Case "SW" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "SW"})
                                                Case "EE" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "EE"})
                                                Case "TP" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "TP"})
                                                Case "TT_WNT" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "TT_WNT"})
                                                Case "TT_D" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "TT_D"})
                                                Case "MR_T" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "MR_T"})
                                                Case "MR_UZ" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "MR_UZ"})
                                                Case "I_42" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "I_42"})
                                                Case "I_63" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "I_63"})
                                                Case "B_SPV" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "B_SPV"})
                                                Case "B_SPV_DOSTAWA" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "B_SPV_DOSTAWA"})
                                                Case "B_MPV_PROWIZJA" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "B_MPV_PROWIZJA"})
                                                Case "MPP" : If _Wartosc.Trim <> "" Then lista_pozycji_15_30.Add(New Object() {1, "MPP"})
                                                ' Amounts stay as text and are appended in file
                                                ' order as {value, name} pairs. K_10 to K_36 and
                                                ' K_40 to K_47 are kept; other K_ names fall to Case
                                                ' Else.
                                                Case "K_10" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_11" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_12" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_13" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_14" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_15" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_16" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_17" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_18" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_19" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_20" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_21" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_22" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_23" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_24" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_25" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_26" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_27" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_28" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_29" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_30" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_31" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_32" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_33" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_34" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_35" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_36" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_40" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_41" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_42" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_43" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_44" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_45" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_46" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                Case "K_47" : _Faktura_Pozycja.Add(New String() {_Wartosc, _NazwaPola})
                                                ' Any element not listed above is ignored.
                                                Case Else
                                            End Select
                                        End If
                                    Else
                                        Exit While
                                    End If
                                End While
                                oo()
                            Catch ex As Exception
                                ' A decoding error in one row stops the whole import and returns
                                ' the error array. Rows added before it stay in tbl_FakturyVAT7
                                ' and in liczba_faktur.
                                JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                                Call JK_Komunikat(_Tlo.Czerwone, _Ikona.Blad, "Błąd dekodowania danych w pliku!", "|" & ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                                _Form.Button_Zapisz.Text = "Rozpocznij import"
                                Wczytaj_PLIK_VAT7_New = {_NipFirmy, "Błąd dekodowania danych w pliku!", "|" & ex.Message, Nothing}
                                _Blad = True
                            End Try
                            If _Blad = True Then
                                Exit For
                            End If
                            '-------------------
                            _Faktura_Pozycja(8) = lista_pozycji_15_30
                            '--------
                            tbl_FakturyVAT7.Add(_Faktura_Pozycja)
                            liczba_faktur += 1
                        Else
                            Exit For
                        End If
                    Next
                    '-------------------------------------------------------------------
                    If _Blad = True Then
                        Call JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                        objReader.Close()
                        Exit Function
                    End If
                    ' The button is enabled again only on this success path, and it shows the row
                    ' count.
                    _Form.Button_Zapisz.Text = "Rozpocznij import, liczba faktur: " & liczba_faktur
                    _Form.Button_Zapisz.Refresh()
                    _Form.Button_Zapisz.Enabled = True
                    Wczytaj_PLIK_VAT7_New = {_NipFirmy, "OK", tbl_FakturyVAT7}
                    My.Application.DoEvents()
                Catch ex As Exception
                    JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                    Call JK_Komunikat(_Tlo.Czerwone, _Ikona.Blad, "Błąd dekodowania danych w pliku!", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                    _Form.Button_Zapisz.Text = "Rozpocznij import"
                    Wczytaj_PLIK_VAT7_New = {_NipFirmy, "Błąd dekodowania danych w pliku!", "|" & ex.Message, Nothing}
                End Try
                objReader.Close()
            Catch ex As Exception
                JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                Call JK_Komunikat(_Tlo.Czerwone, _Ikona.Blad, "Błąd odczytu pliku!", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                _Form.Button_Zapisz.Text = "Rozpocznij import"
                Wczytaj_PLIK_VAT7_New = {_NipFirmy, "Błąd odczytu pliku!", "|" & ex.Message, Nothing}
            End Try
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
        End If
    End Function
End Module
