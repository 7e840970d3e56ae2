' Stand-in for the maker's library JK_Bibliotekax_4, which cannot be had here: its general
' functions, the settings reader and the NIP's country prefix.

Public Module JK_Funkcje

    Private Okno_Statusu As Form

    ''' <summary>
    ''' Appends the text as a line to the status window and shows it; a leading #C, #S or #P is
    ''' dropped and colours the line red, grey or purple, and "|" starts a new line. Each line also
    ''' goes to standard output. (The other arguments are not used by this stand-in.)
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal Opis As String, ByVal Parametr1 As Boolean, ByVal Parametr2 As String, ByVal Parametr3 As Boolean, ByVal Parametr4 As Boolean)
        Dim kolor = Color.Black
        Select Case Left(Opis, 2)
            Case "#C" : kolor = Color.Red
            Case "#S" : kolor = Color.Gray
            Case "#P" : kolor = Color.Purple
        End Select
        If kolor <> Color.Black Then Opis = Mid(Opis, 3)
        Opis = Opis.Replace("|", ControlChars.NewLine)
        Console.WriteLine(Opis)
        If Okno_Statusu Is Nothing OrElse Okno_Statusu.IsDisposed Then
            Okno_Statusu = New Form With {.Text = "Status", .Size = New Size(640, 420)}
            Okno_Statusu.Controls.Add(New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True})
        End If
        Dim pole = CType(Okno_Statusu.Controls(0), RichTextBox)
        pole.SelectionStart = pole.TextLength
        pole.SelectionColor = kolor
        pole.AppendText(Opis & ControlChars.NewLine)
        Okno_Statusu.Show()
    End Sub

    Public Function JK_Split(ByVal Tekst As String, ByVal Separator As String, ByVal Opcje As StringSplitOptions) As String()
        Return Tekst.Split(New String() {Separator}, Opcje)
    End Function

    ''' <summary>Does nothing: a place to set a breakpoint.</summary>
    Public Sub oo()
    End Sub

    Public Function JK_MIN(ByVal A As Integer, ByVal B As Integer) As Integer
        Return Math.Min(A, B)
    End Function

    ''' <summary>
    ''' The named columns of the logged-in company's table ("cdn.Kontrahenci": its counterparties),
    ''' filtered by the DataTable.Select expression and sorted ("" for none). (The last two
    ''' arguments are not used by this stand-in.)
    ''' </summary>
    Public Function Tabela_Select(ByVal Kolumny As String, ByVal Tabela As String, ByVal Warunek As String, ByVal Sortowanie As String, ByVal Parametr As Boolean, ByVal Ile As Integer) As DataTable
        Dim widok As New DataView(JK_Module_Optima.Zalogowany.Tabela(Mid(Tabela, InStr(Tabela, ".") + 1)), Warunek, Sortowanie, DataViewRowState.CurrentRows)
        Return widok.ToTable(False, Kolumny.Split(","c).Select(Function(k) k.Trim).ToArray)
    End Function

End Module

Public Module JK_Rejestry

    ''' <summary>
    ''' The value of the setting in the file Ustawienia.txt beside the program (name=value lines),
    ''' read at each call; "" when it is absent. (The flag is not used by this stand-in.)
    ''' </summary>
    Public Function Rejestr_Odczytaj(ByVal Nazwa As String, ByVal Parametr As Boolean) As String
        Dim plik = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ustawienia.txt")
        If Not File.Exists(plik) Then Return ""
        For Each linia In File.ReadAllLines(plik)
            If InStr(linia, "=") > 0 AndAlso Left(linia, InStr(linia, "=") - 1).Trim = Nazwa Then Return Mid(linia, InStr(linia, "=") + 1)
        Next
        Return ""
    End Function

End Module

Public Module JK_NIP

    ''' <summary>The two-letter country prefix of the NIP ("DE811234567" gives "DE"), else "".</summary>
    Public Function JK_NIP_oddaj_Kraj(ByVal NIP As String) As String
        Dim numer = (NIP & "").Trim
        Return If(numer Like "[A-Za-z][A-Za-z]*", Left(numer, 2).ToUpper, "")
    End Function

End Module
