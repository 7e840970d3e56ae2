' The tests share one Windows Forms thread and one default Form1, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs each test on the one Windows Forms thread, against a fresh copy of the sample company, and
''' builds JPK_V7 files; reads back the company's file; closes the modal boxes the code opens.
''' </summary>
Friend Module Pomocnik

    Private Watek_Okien As Form
    Friend ReadOnly Folder_Firm As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firmy")
    Friend Firma As String
    ''' <summary>The titles and texts of the modal boxes that the test's code opened, and that the test closed.</summary>
    Friend Komunikaty As String

    ''' <summary>The program's main window, as the modules reach it (the default instance of this thread).</summary>
    Friend ReadOnly Property Okno As Form1
        Get
            Return Global.JK_ImportVAT_JPK_VAT.My.MyProject.Forms.Form1
        End Get
    End Property

    ''' <summary>
    ''' Runs the test on the Windows Forms thread with a fresh copy of the company DEMO chosen in
    ''' Form1 and the modules' rows emptied; a Windows Forms timer closes each modal box it opens.
    ''' </summary>
    Friend Sub Test(ByVal Cialo As Action)
        If Watek_Okien Is Nothing Then
            Dim gotowe As New ManualResetEvent(False)
            Dim watek As New Thread(Sub()
                                        Watek_Okien = New Form
                                        Dim uchwyt = Watek_Okien.Handle
                                        gotowe.Set()
                                        Application.Run()
                                    End Sub) With {.IsBackground = True}
            watek.SetApartmentState(ApartmentState.STA)
            watek.Start()
            gotowe.WaitOne()
        End If
        Dim blad As Exception = Nothing
        Watek_Okien.Invoke(Sub()
                               Try
                                   Firma = "T" & Guid.NewGuid.ToString("N")
                                   File.Copy(Path.Combine(Folder_Firm, "DEMO.xml"), Path.Combine(Folder_Firm, Firma & ".xml"))
                                   Okno.ComboBox_Bazy_Wielofirmowosc.Text = Firma
                                   Okno.RadioButton_Dodaj.Checked = True
                                   Okno.CheckBox_GUS.Checked = False
                                   czy_VAT7 = False
                                   tbl_Faktury.Clear()
                                   tbl_FakturyVAT7.Clear()
                                   tbl_FakturyPlatnosci.Clear()
                                   pDokumenty_VAT.Dokumenty_VAT = {}
                                   Komunikaty = ""
                                   Using zegar As New System.Windows.Forms.Timer With {.Interval = 200}
                                       AddHandler zegar.Tick, Sub()
                                                                  For Each pudelko In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
                                                                      Komunikaty &= pudelko.Text & ": " & String.Join(" ", pudelko.Controls.Cast(Of Control).Select(Function(c) c.Text)) & ControlChars.NewLine
                                                                      pudelko.Close()
                                                                  Next
                                                              End Sub
                                       zegar.Start()
                                       Cialo()
                                   End Using
                               Catch ex As Exception
                                   blad = ex
                               End Try
                           End Sub)
        If blad IsNot Nothing Then ExceptionDispatchInfo.Capture(blad).Throw()
    End Sub

    ''' <summary>A JPK_V7 file of the company 1112223332 with these sales and purchase rows, every tag with the prefix.</summary>
    Friend Function Plik_JPK(ByVal Sprzedaz As String, Optional ByVal Zakupy As String = "", Optional ByVal Przedrostek As String = "tns:") As String
        Dim plik = Path.GetTempFileName
        Dim tresc = "<JPK><Naglowek><Rok>2024</Rok></Naglowek><Podmiot1 rola=""Podatnik""><OsobaNiefizyczna><NIP>1112223332</NIP><PelnaNazwa>Firma</PelnaNazwa></OsobaNiefizyczna></Podmiot1><Ewidencja>" &
                    Sprzedaz & "<SprzedazCtrl><PodatekNalezny>0</PodatekNalezny></SprzedazCtrl>" & Zakupy & "<ZakupCtrl><PodatekNaliczony>0</PodatekNaliczony></ZakupCtrl></Ewidencja></JPK>"
        File.WriteAllText(plik, Regex.Replace(tresc, "<(/?)(\w)", "<$1" & Przedrostek & "$2"))
        Return plik
    End Function

    ''' <summary>A sales row of the document to the NIP, dated 2024-01-15, with these fields (by default net 100, VAT 23).</summary>
    Friend Function Sprzedaz(ByVal Dowod As String, ByVal Nip As String, Optional ByVal Pola As String = "<K_19>100.00</K_19><K_20>23.00</K_20>") As String
        Return "<SprzedazWiersz><LpSprzedazy>1</LpSprzedazy><NrKontrahenta>" & Nip & "</NrKontrahenta><NazwaKontrahenta>Nabywca " & Nip & "</NazwaKontrahenta><DowodSprzedazy>" & Dowod &
               "</DowodSprzedazy><DataWystawienia>2024-01-15</DataWystawienia>" & Pola & "</SprzedazWiersz>"
    End Function

    ''' <summary>Reads the file as Form1 does and writes its rows as "Rozpocznij import" does.</summary>
    Friend Sub Importuj(ByVal Plik As String)
        Okno.Wczytaj(Plik)
        Zapisz_PLIK()
    End Sub

    ''' <summary>Logs in to the test's company as Zapisz_PLIK does, for the writers that nothing else logs in for.</summary>
    Friend Sub Zaloguj()
        Assert.True(JK_Bibliotekax_4.JK_Module_Optima.JK_CDN_Logowanie_OPT("KB;KP", Okno.ComboBox_Bazy_Wielofirmowosc, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False))
    End Sub

    ''' <summary>The company's records of the table (e.g. RejestryVat), as its file holds them now.</summary>
    Friend Function Rekordy(ByVal Tabela As String) As List(Of XElement)
        Return XDocument.Load(Path.Combine(Folder_Firm, Firma & ".xml")).Root.Elements(Tabela).ToList
    End Function

    ''' <summary>The VAT elements of the entry.</summary>
    Friend Function Elementy(ByVal Zapis As XElement) As List(Of XElement)
        Return Rekordy("RejestryVatElementy").Where(Function(e) e.<VaT_VaNID>.Value = Zapis.<VaN_VaNID>.Value).ToList
    End Function

    ''' <summary>The counterparty of the entry, as the company's table holds it.</summary>
    Friend Function Kontrahent(ByVal Zapis As XElement) As XElement
        Return Rekordy("Kontrahenci").Single(Function(k) k.<Knt_KntID>.Value = Zapis.<VaN_KntID>.Value)
    End Function

    ''' <summary>Runs the body and gives the log it writes (the status window's lines also go to standard output).</summary>
    Friend Function Log(ByVal Cialo As Action) As String
        Dim wyjscie = Console.Out
        Dim zapis As New StringWriter
        Console.SetOut(zapis)
        Try
            Cialo()
        Finally
            Console.SetOut(wyjscie)
        End Try
        Return zapis.ToString
    End Function

End Module
