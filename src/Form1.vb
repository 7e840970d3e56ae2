Public Class Form1

    ''' <summary>The program's arguments: a JPK_VAT file path as the first is read once the window is shown.</summary>
    Friend Argumenty As IList(Of String) = My.Application.CommandLineArgs

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Argumenty.Count > 0 Then Wczytaj(Argumenty(0))
    End Sub

    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        Wczytaj("")
    End Sub

    ''' <summary>Reads the JPK_VAT file ("" asks for it in the file dialog); Zapisz_PLIK then writes its rows.</summary>
    Friend Sub Wczytaj(ByVal NazwaPliku As String)
        czy_VAT7 = True
        Wczytaj_PLIK_VAT7_New(NazwaPliku, Me)
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub

End Class
