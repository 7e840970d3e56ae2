' Stand-in for the maker's library JK_Bibliotekax_4, which cannot be had here: its message box and
' its progress window.

Public Module JK_Funkcje_Graficzne

    Public Enum _Tlo
        Czerwone
    End Enum

    Public Enum _Ikona
        Blad
    End Enum

    Public Enum _Button_Ikona
        OK
        Brak
    End Enum

    ''' <summary>
    ''' A modal message box with the title and the text ("|" starts a new line), red with the error
    ''' icon for _Tlo.Czerwone and _Ikona.Blad, and one button (its text "OK" when none is given).
    ''' (The other arguments are not used by this stand-in.)
    ''' </summary>
    Public Function JK_Komunikat(ByVal Tlo As _Tlo, ByVal Ikona As _Ikona, ByVal Tytul As String, ByVal Tekst As String,
                                 ByVal Przycisk1_Tekst As String, ByVal Przycisk1_Ikona As _Button_Ikona, ByVal Przycisk2_Tekst As String, ByVal Przycisk2_Ikona As _Button_Ikona,
                                 ByVal Parametr1 As Boolean, ByVal Parametr2 As Integer, ByVal Wynik As DialogResult, ByVal Parametr3 As Integer,
                                 ByVal Przycisk3_Tekst As String, ByVal Przycisk3_Ikona As _Button_Ikona, ByVal Wlasciciel As Object) As DialogResult
        Using okno As New Form With {.Text = Tytul, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                                     .ClientSize = New Size(440, 160), .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False,
                                     .BackColor = If(Tlo = _Tlo.Czerwone, Color.MistyRose, SystemColors.Control)}
            Dim przycisk As New Button With {.Text = If(Przycisk1_Tekst = "", "OK", Przycisk1_Tekst), .DialogResult = DialogResult.OK, .Bounds = New Rectangle(340, 120, 88, 28)}
            okno.Controls.Add(New PictureBox With {.Image = If(Ikona = _Ikona.Blad, SystemIcons.Error, SystemIcons.Information).ToBitmap, .Bounds = New Rectangle(12, 12, 32, 32)})
            okno.Controls.Add(New Label With {.Text = Tekst.Replace("|", ControlChars.NewLine), .Bounds = New Rectangle(56, 12, 372, 100)})
            okno.Controls.Add(przycisk)
            okno.AcceptButton = przycisk
            Return okno.ShowDialog()
        End Using
    End Function

End Module

''' <summary>A small window that shows the progress of a long task in its Label.</summary>
Public Class JK_Progress
    Inherits Form

    Public Label As New System.Windows.Forms.Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        Text = "Proszę czekać..."
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        ClientSize = New Size(360, 60)
        Controls.Add(Label)
    End Sub

End Class

Public Module module_jk_progres

    ''' <summary>Shows the progress window centred over the form.</summary>
    Public Sub JK_Progres_Pokaz_Center_Form(ByVal Forma As Form, ByVal Progres As JK_Progress)
        Progres.Location = New Point(Forma.Left + (Forma.Width - Progres.Width) \ 2, Forma.Top + (Forma.Height - Progres.Height) \ 2)
        Progres.Show()
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal Progres As JK_Progress)
        Progres.Hide()
    End Sub

End Module
