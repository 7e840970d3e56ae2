' Stand-in for the ERP's CDNBase COM library, which cannot be had here (there is no COM): it logs
' in to a company database, kept as one XML file per company in the Firmy folder beside the
' program, and gives sessions whose Save writes their new and changed records back to that file.

Namespace CDNBase

    Public Class Application

        Friend Shared ReadOnly Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firmy")

        ''' <summary>The companies' names, one XML file each in the Firmy folder, sorted.</summary>
        Public Shared Function Firmy() As String()
            If Not Directory.Exists(Folder) Then Return New String() {}
            Dim nazwy = Directory.GetFiles(Folder, "*.xml").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToArray
            Array.Sort(nazwy, StringComparer.OrdinalIgnoreCase)
            Return nazwy
        End Function

        ''' <summary>Logs in to the named company (case ignored), reading its file; throws for an unknown one.</summary>
        Public Function Zaloguj(ByVal Firma As String) As Login
            Dim nazwa = Firmy().FirstOrDefault(Function(f) String.Equals(f, Firma.Trim, StringComparison.OrdinalIgnoreCase))
            If nazwa Is Nothing Then Throw New ArgumentException("Nie ma firmy: " & Firma)
            Return New Login(nazwa, New Baza(Path.Combine(Folder, nazwa & ".xml")))
        End Function

    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Login

        Public ReadOnly Property Firma As String
        Private ReadOnly Baza As Baza
        Private Wylogowany As Boolean

        Friend Sub New(ByVal Firma As String, ByVal Baza As Baza)
            Me.Firma = Firma
            Me.Baza = Baza
        End Sub

        Public Function CreateSession() As AdoSession
            If Wylogowany Then Throw New InvalidOperationException("Wylogowano z firmy: " & Firma)
            Return New AdoSession(Baza)
        End Function

        ''' <summary>The company's table of that name, as it stands now.</summary>
        Public Function Tabela(ByVal Nazwa As String) As DataTable
            If Not Baza.Dane.Tables.Contains(Nazwa) Then Throw New ArgumentException("Nie ma tabeli: " & Nazwa)
            Return Baza.Dane.Tables(Nazwa)
        End Function

        Public Sub Wyloguj()
            Wylogowany = True
        End Sub

    End Class

    Public Class AdoSession

        Private ReadOnly Baza As Baza
        Private ReadOnly Rekordy As New List(Of Rekord)

        Friend Sub New(ByVal Baza As Baza)
            Me.Baza = Baza
        End Sub

        ''' <summary>The collection "CDN.name" over the company's table of that name.</summary>
        Public Function CreateObject(ByVal Nazwa As String) As Object
            Dim tabela = Mid(Nazwa, 5)
            If Not Nazwa.StartsWith("CDN.") OrElse Not Baza.Dane.Tables.Contains(tabela) Then Throw New ArgumentException("Nieznany obiekt: " & Nazwa)
            Return New Kolekcja(Me, Baza.Dane.Tables(tabela))
        End Function

        Friend Function Dodaj(ByVal Rekord As Rekord) As Rekord
            Rekordy.Add(Rekord)
            Return Rekord
        End Function

        Public Sub Save()
            For Each rekord In Rekordy
                rekord.Zapisz()
            Next
            Baza.Zapisz()
        End Sub

    End Class

    Public Class Kolekcja

        Private ReadOnly Sesja As AdoSession
        Private ReadOnly Tabela As DataTable

        Friend Sub New(ByVal Sesja As AdoSession, ByVal Tabela As DataTable)
            Me.Sesja = Sesja
            Me.Tabela = Tabela
        End Sub

        ''' <summary>The first record that the filter (a DataTable.Select expression) matches; throws when none does.</summary>
        Public Function Item(ByVal Filtr As String) As Object
            Dim wiersze = Tabela.Select(Filtr)
            If wiersze.Length = 0 Then Throw New KeyNotFoundException("Brak rekordu: " & Filtr)
            Dim rekord = Nowy()
            rekord.Wczytaj_Wiersz(wiersze(0))
            Return Sesja.Dodaj(rekord)
        End Function

        Public Function AddNew() As Object
            Return Sesja.Dodaj(Nowy())
        End Function

        Private Function Nowy() As Rekord
            Dim rekord As Rekord
            Select Case Tabela.TableName
                Case "Kontrahenci" : rekord = New CDNHeal.Kontrahent
                Case "RejestryVat" : rekord = New CDNRVAT.VAT
                Case Else : rekord = New Rekord
            End Select
            rekord.Tabela = Tabela
            Return rekord
        End Function

    End Class

    ''' <summary>
    ''' A record of a company table as a session holds it: read from its row, and written back only
    ''' by the session's Save, as a new row or, when its values changed, into its row.
    ''' </summary>
    Public Class Rekord

        Friend Tabela As DataTable
        Friend Wiersz As DataRow
        Private Stan As Object()

        Friend ReadOnly Property ID As Integer
            Get
                Return If(Wiersz Is Nothing, 0, CInt(Wiersz(0)))
            End Get
        End Property

        Friend Sub Wczytaj_Wiersz(ByVal Wiersz As DataRow)
            Me.Wiersz = Wiersz
            Wczytaj(Wiersz)
            Stan = Wiersz.ItemArray
        End Sub

        Protected Overridable Sub Wczytaj(ByVal Wiersz As DataRow)
        End Sub

        Protected Overridable Sub Przepisz(ByVal Wiersz As DataRow)
        End Sub

        Friend Overridable Sub Zapisz()
            If Wiersz Is Nothing Then
                Dim nowy = Tabela.NewRow
                nowy(0) = If(Tabela.Rows.Count = 0, 0, CInt(Tabela.Compute("Max(" & Tabela.Columns(0).ColumnName & ")", ""))) + 1
                Przepisz(nowy)
                Tabela.Rows.Add(nowy)
                Wiersz = nowy
            Else
                Dim kopia = Tabela.NewRow
                kopia.ItemArray = Stan
                Przepisz(kopia)
                If Not kopia.ItemArray.SequenceEqual(Stan) Then Przepisz(Wiersz)
            End If
            Stan = Wiersz.ItemArray
        End Sub

    End Class

    ''' <summary>One company's database: its tables, read from and written to its XML file.</summary>
    Friend Class Baza

        ' Each table: its columns, the first its id; # marks a whole number, $ an amount, @ a date.
        Private Shared ReadOnly Schemat As String() = {
            "Kontrahenci:Knt_KntID#,Knt_Kod,Knt_Nip,Knt_NipKraj,Knt_NipE,Knt_Nazwa1,Knt_Nazwa2,Knt_Nazwa3,Knt_Ulica,Knt_KodPocztowy,Knt_Miasto,Knt_Finalny#,Knt_KontoOdb,Knt_KontoDost",
            "FormyPlatnosci:FPl_FPlID#,FPl_Nazwa",
            "Kategorie:Kat_KatID#,Kat_KodSzczegol,Kat_Opis",
            "RejestryVat:VaN_VaNID#,VaN_Typ#,VaN_Rejestr,VaN_Dokument,VaN_KntID#,VaN_KntKod,VaN_KntNazwa1,VaN_KntNazwa2,VaN_KntNazwa3,VaN_KntUlica,VaN_KntKodPocztowy,VaN_KntMiasto,VaN_NipE,VaN_JPK_FA#,VaN_DataZap@,VaN_DataOpe@,VaN_DataWys@,VaN_Termin@,VaN_FormaPlatnosci,VaN_CzyZaplacono#,VaN_Korekta#,VaN_KatID#,VaN_KategoriaOpis,VaN_NrKSeF,VaN_KodyJPK",
            "RejestryVatElementy:VaT_VaTID#,VaT_VaNID#,VaT_Stawka$,VaT_Flaga#,VaT_Odliczenia#,VaT_Netto$,VaT_VAT$,VaT_KatID#,VaT_KatOpis"}

        Friend ReadOnly Dane As New DataSet("Firma")
        Private ReadOnly Plik As String

        Friend Sub New(ByVal Plik As String)
            Me.Plik = Plik
            For Each opis In Schemat
                Dim tabela = Dane.Tables.Add(opis.Split(":"c)(0))
                For Each nazwa In opis.Split(":"c)(1).Split(","c)
                    Dim typ = GetType(String)
                    Select Case nazwa.Last
                        Case "#"c : typ = GetType(Integer)
                        Case "$"c : typ = GetType(Decimal)
                        Case "@"c : typ = GetType(Date)
                    End Select
                    Dim kolumna = tabela.Columns.Add(nazwa.TrimEnd("#"c, "$"c, "@"c), typ)
                    If typ Is GetType(Date) Then
                        kolumna.DateTimeMode = DataSetDateTime.Unspecified
                    Else
                        kolumna.DefaultValue = If(typ Is GetType(String), "", Convert.ChangeType(0, typ))
                    End If
                Next
                tabela.PrimaryKey = {tabela.Columns(0)}
            Next
            Dane.ReadXml(Plik, XmlReadMode.IgnoreSchema)
            ' A value the file leaves out takes its column's default.
            For Each tabela As DataTable In Dane.Tables
                For Each wiersz As DataRow In tabela.Rows
                    For Each kolumna As DataColumn In tabela.Columns
                        If wiersz.IsNull(kolumna) Then wiersz(kolumna) = kolumna.DefaultValue
                    Next
                Next
            Next
        End Sub

        Friend Sub Zapisz()
            Dane.WriteXml(Plik)
        End Sub

    End Class

End Namespace
