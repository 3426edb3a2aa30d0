Imports System.IO.Ports

''' <summary>
''' Shows the serial ports that exist when the window opens and picks the first one, leaving the
''' list empty when there are none.
''' </summary>
Public Class Okno_glowne

    Private Sub Okno_glowne_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ComboBox_porty.Items.AddRange(SerialPort.GetPortNames())
        If (ComboBox_porty.Items.Count > 0) Then
            ComboBox_porty.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The button stays off while the whole job runs on the UI thread, so a second click cannot
    ''' start another job on the same port.
    ''' </summary>
    Private Sub Button_programuj_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button_programuj.Click
        Button_programuj.Enabled = False
        programuj()
        Button_programuj.Enabled = True
    End Sub

#Region "Programowanie urządzenia"
    ''' <summary>
    ''' Loads the embedded firmware into the device on the chosen port. Every outcome goes to the
    ''' status line.
    ''' </summary>
    Private Sub programuj()
        Dim obraz As Byte() = My.Resources.main
        ' Rounds up to whole 256-byte pages: 600 bytes give (600 + 255) \ 256 = 3 pages.
        ilosc_stron = (obraz.Length + 255) \ 256
        If (ilosc_stron > maksymalna_ilosc_stron) Then
            Label_status.Text = "The firmware has " & ilosc_stron & " pages, more than " & maksymalna_ilosc_stron & "."
            Return
        End If
        ' Clearing first makes the tail of the last page zeros rather than bytes from an earlier
        ' run.
        Array.Clear(bajty, 0, bajty.Length)
        obraz.CopyTo(bajty, 0)

        ' The text is used, not the selection, so a typed port name also works.
        nazwa_portu_com = ComboBox_porty.Text.Trim()
        If (nazwa_portu_com = "") Then
            Label_status.Text = "Choose a port."
            Return
        End If
        Try
            rs_port_new.PortName = nazwa_portu_com
            rs_port_new.BaudRate = predkosc_transmisji
            rs_port_new.Open()
        Catch ex As Exception
            Label_status.Text = "Cannot open " & nazwa_portu_com & ": " & ex.Message
            Return
        End Try

        ' Finally closes the port whether the steps succeed, fail or throw.
        Try
            wykonaj_kroki()
        Finally
            rs_port_new.Close()
        End Try
    End Sub

    Private Sub wykonaj_kroki()
        ProgressBar_postep.Value = 0
        ' AndAlso stops at the first step that fails, and that step has already written the
        ' status.
        If Not (krok("read state", AddressOf rs.wyslij_polecenie_odczytu_stanu, 1) AndAlso
                krok("start bootloader", AddressOf rs.wyslij_polecenie_uruchomienia_bootloadera, 249) AndAlso
                krok("bootloader version", AddressOf rs.odczytaj_wersje_bootloadera, 252) AndAlso
                krok("bootloader running", AddressOf rs.sprawdz_czy_botlader_uruchomiony, 21)) Then
            Return
        End If
        ' The version fields are read only after the version and running replies have come.
        Dim wersje As String = "Bootloader version " & wersja_bootloadera & ", BIOS version " & odczytany_numer_wersji_biosu & "."
        Label_status.Text = wersje

        ' Set before the destination step, which awaits reply 250.
        przeznaczenie_pliku = 0
        If Not krok("file destination", AddressOf rs.wyslij_polecenie_o_przeznaczeniu_pliku, 250) Then
            Return
        End If

        ProgressBar_postep.Maximum = ilosc_stron
        For nr_strony As Integer = 0 To ilosc_stron - 1
            ' The lambda captures this copy of the page number.
            Dim strona As Integer = nr_strony
            ' Page 2 takes bytes 512 to 767 into the shared buffer that wyslij_strone sends.
            Array.Copy(bajty, strona * 256, wysylana_zawartosc_strony, 0, 256)
            If Not krok("page " & strona, Sub() rs.wyslij_strone(strona), 251) Then
                Return
            End If
            ProgressBar_postep.Value = strona + 1
        Next

        If krok("normal work", AddressOf rs.wyslij_polecenie_normalnej_pracy, 22) Then
            Label_status.Text = "Done: " & ilosc_stron & " pages written. " & wersje
        End If
    End Sub

    ''' <summary>
    ''' Sends one command and reads the reply. False, with the step named in the status line, when
    ''' no good reply of the awaited type came.
    ''' </summary>
    Private Function krok(ByVal nazwa As String, ByVal polecenie As Action, ByVal odpowiedz As Integer) As Boolean
        ' Clearing both flags keeps an earlier reply from passing this step.
        jest_odpowiedz = False
        potwierdzenie = 0
        polecenie()
        rs.odbierz_ramke()
        ' rs422 sets jest_odpowiedz for each awaited reply but the state's, which sets potwierdzenie alone.
        If (potwierdzenie = odpowiedz AndAlso (jest_odpowiedz OrElse odpowiedz = 1)) Then
            Return True
        End If
        Label_status.Text = "No good reply to " & nazwa & "."
        Return False
    End Function
#End Region

End Class
