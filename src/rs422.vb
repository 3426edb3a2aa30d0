Imports System.IO.Ports
Imports System.Threading
Imports System.Windows.Forms
''' <summary>
''' Builds, sends and parses frames over the shared serial port. Each frame is eight sync bytes of
''' 170, then a little-endian address, a type byte, a length byte, the payload, and a little-endian
''' CRC-16. The CRC covers the address through the payload. The header routine resets the running
''' checksum, and every counted byte passes through the single-byte writer, which updates it.
''' Receiving waits, reads the port, finds the sync run, checks the CRC, then hands valid frames to
''' the handler that sets module fields.
''' </summary>
Public Class rs422
#Region "Zmienne klasy"
    Public adres As Integer = 1


    ''' <summary>
    ''' Command senders set this before building the header; the page sender sends whatever value it
    ''' holds.
    ''' </summary>
    Dim dlugosc_ramki As Byte = 20
    Dim typ_ramki As Byte = 0
    Public suma As UInt16 = 0
    ''' <summary>
    ''' Receive buffer of 1003 bytes. The sync sender zeroes indices 0 to 1000 before each frame, so
    ''' an old reply cannot be matched again.
    ''' </summary>
    Public bajta(1002) As Byte

    Private kod_polecenia_odczytu_stanu As Byte = 1


#End Region

#Region "Wykonanie obsługi odebranej ramki"

    ''' <summary>
    ''' Called only for frames whose CRC matched. It stores the frame type as the acknowledgement
    ''' and takes the reply's first two bytes as the address for later frames. It sets the reply
    ''' flag for types 21, 22, 249, 251 and 252, and for 250 only when the first payload byte is 1.
    ''' </summary>
    Private Sub wykonaj_obsluge_odebranego_zadania(ByVal zadanie As Integer, ByVal poczatek_ramki As Integer)
        potwierdzenie = zadanie

        adres = BitConverter.ToInt16(bajta, poczatek_ramki)
        If (zadanie = 21) Then
            odczytany_numer_wersji_biosu = bajta(poczatek_ramki + 4)
            jest_odpowiedz = True
        End If
        If (zadanie = 22) Then
            jest_odpowiedz = True
        End If
        If (zadanie = 249) Then
            jest_odpowiedz = True
        End If
        If (zadanie = 250) Then
            If (bajta(poczatek_ramki + 4) = 1) Then
                jest_odpowiedz = True
            End If
        End If
        If (zadanie = 251) Then
            jest_odpowiedz = True
        End If
        If (zadanie = 252) Then
            jest_odpowiedz = True
            wersja_bootloadera = bajta(poczatek_ramki + 4)
        End If
    End Sub
#End Region
#Region "Odbiór ramki"
    Function odbierz_ramke() As Boolean
        Dim indeks_oczekiwania As Integer

        Dim ilosc_oczekiwanych_bajtow As Integer = 0
        ' Gives the device about 21 × 15 = 315 ms to answer while keeping the window responsive.
        For indeks_oczekiwania = 0 To 20
            Application.DoEvents()
            Thread.Sleep(15)
        Next

#Region "Odebranie wszystkich bajtów w buforze"
        Try
            Dim licznik_zapisanych_bajtów As Integer
            ' Takes only what has arrived by the end of the wait, in one read.
            ilosc_oczekiwanych_bajtow = rs_port_new.BytesToRead()
            Dim odebrane_bajty(ilosc_oczekiwanych_bajtow) As Byte 'deklaracja tablicy.
            rs_port_new.Read(odebrane_bajty, 0, ilosc_oczekiwanych_bajtow)

            For licznik_zapisanych_bajtów = 0 To ilosc_oczekiwanych_bajtow
                bajta(licznik_zapisanych_bajtów) = odebrane_bajty(licznik_zapisanych_bajtów)
            Next
        Catch ex As Exception
            ' A port error during the read ends the whole application instead of returning.
            MsgBox("Transmision interrupted!")
            Application.Exit()
        End Try

#End Region
#Region "Sprawdzenie poprawności bajtów"

        Dim synchro_odebrano As Boolean = False

        Dim poczatek_ramki As Integer = 0
        Dim licznik_synchro As Integer = 0
        Try

            ' Counts consecutive 170 bytes; five in a row mark sync, and any other byte resets the
            ' count.
            For poczatek_ramki = 0 To 2000
                If (bajta(poczatek_ramki) = 170) Then
                    licznik_synchro = licznik_synchro + 1
                    If (licznik_synchro = 5) Then
                        synchro_odebrano = True
                        Exit For
                    End If
                Else
                    licznik_synchro = 0
                End If
            Next

            If (synchro_odebrano = True) Then
                ' Skips the rest of the sync run, since the sender emits eight bytes, so the frame
                ' starts at the low address byte.
                While (bajta(poczatek_ramki) = 170)
                    poczatek_ramki = poczatek_ramki + 1
                End While

                Dim dlugosc_oczekiwanej_ramki As Integer
                Dim pozycja_sumy_kontrolnej As Integer
                Dim typ_ramki As Integer

                typ_ramki = bajta(poczatek_ramki + 2)
                ' The length counts address, type, length, payload and CRC; a command frame is
                ' 2+1+1+1+2 = 7.
                dlugosc_oczekiwanej_ramki = bajta(poczatek_ramki + 3)

                If (dlugosc_oczekiwanej_ramki = 200) Then
                    ' 200 marks a long frame: 518 = 4 header bytes + 512 payload bytes + 2 CRC
                    ' bytes.
                    dlugosc_oczekiwanej_ramki = 518
                End If


                pozycja_sumy_kontrolnej = poczatek_ramki + dlugosc_oczekiwanej_ramki


                Dim i As Integer
                Dim obliczona_suma_kontrolna As UInt16 = 0

                ' Covers length minus two bytes. For length 7 starting at index 10, the CRC runs
                ' over indices 10 to 14 and the checksum is read from 15 and 16.
                For i = poczatek_ramki To pozycja_sumy_kontrolnej - 1 - 2
                    obliczona_suma_kontrolna = crc_xmodem_update(obliczona_suma_kontrolna, bajta(i))
                Next

                Dim odebrana_suma_kontrolna(1) As Byte
                Dim odebrana_suma_kontrolna_short As UInt16

                odebrana_suma_kontrolna(0) = bajta(pozycja_sumy_kontrolnej - 2)
                odebrana_suma_kontrolna(1) = bajta(pozycja_sumy_kontrolnej - 1)

                odebrana_suma_kontrolna_short = BitConverter.ToUInt16(odebrana_suma_kontrolna, 0)

                If (odebrana_suma_kontrolna_short = obliczona_suma_kontrolna) Then
                    wykonaj_obsluge_odebranego_zadania(typ_ramki, poczatek_ramki)
                End If
            End If

        Catch ex As Exception
            rs_zajety = False

        End Try

        rs_zajety = False
        ' Returns False in every path; results reach callers only through the fields the handler
        ' sets.
        Return False

    End Function

#End Region
#End Region

#Region "Wysłanie pojedynczego bajtu"
    Private Sub wyslij_bajt(ByVal bajt As Byte)

        ' Every byte written here is folded into the running checksum; sync and CRC bytes are
        ' written directly so they stay out of it.
        suma = crc_xmodem_update(suma, bajt)
        Dim tablica_bajtow_modul_magistrali As Byte() = New Byte(2) {}
        tablica_bajtow_modul_magistrali(0) = bajt

        wysylane_dane = wysylane_dane & tablica_bajtow_modul_magistrali(0).ToString & ","
        rs_port_new.Write(tablica_bajtow_modul_magistrali, 0, 1)
    End Sub
#End Region

#Region "Wysłanie bajtów synchronizacji (170)"
    Private Sub wyslij_synchro()
        wysylane_dane = ""
        Dim tablica_bajtow_modul_magistrali As Byte() = New Byte(2) {}

        Dim j As Integer
        For j = 0 To 1000
            bajta(j) = 0
        Next

        tablica_bajtow_modul_magistrali(0) = 170

        Dim i As Integer
        ' Sends eight sync bytes, three more than the receiver's minimum of five.
        For i = 1 To 5 + 3
            wysylane_dane = wysylane_dane & tablica_bajtow_modul_magistrali(0).ToString & ","
            rs_port_new.Write(tablica_bajtow_modul_magistrali, 0, 1)
        Next
    End Sub
    Private Sub wyslij_int16(ByVal s As Integer)
        Dim bajtf As Byte()
        ' GetBytes of an Integer yields four little-endian bytes; only the low two are sent, so
        ' 258 goes out as 2, 1.
        bajtf = BitConverter.GetBytes(s)
        wyslij_bajt(bajtf(0))
        wyslij_bajt(bajtf(1))
    End Sub
    Private Sub wyslij_int32(ByVal val As UInt32)
        Dim bajtf As Byte()
        bajtf = BitConverter.GetBytes(val)
        wyslij_bajt(bajtf(0))
        wyslij_bajt(bajtf(1))
        wyslij_bajt(bajtf(2))
        wyslij_bajt(bajtf(3))
    End Sub
    Private Sub wyslij_int16_CRC(ByVal s As Integer)
        Dim bajtf As Byte()

        bajtf = BitConverter.GetBytes(s)

        ' Written raw, low byte first, so the checksum is not folded into itself.
        rs_port_new.Write(bajtf, 0, 2)

        wysylane_dane = wysylane_dane & bajtf(0).ToString & "," & bajtf(1).ToString & ","
    End Sub

    Private Sub wyslij_16(ByVal val As Double)
        Dim bajtf As Byte()
        Dim var As Int16 = 0
        var = val
        bajtf = BitConverter.GetBytes(var)

        rs_port_new.Write(bajtf, 0, 2)

        wysylane_dane = wysylane_dane & bajtf(0).ToString & "," & bajtf(1).ToString & ","


    End Sub


#End Region

#Region "Wysłanie długości ramki"
    Private Sub wyslij_dlugosc_ramki()
        wyslij_bajt(dlugosc_ramki)
    End Sub
#End Region

#Region "Wysłanie adresu"
    Private Sub wyslij_adres()
        wyslij_int16(adres)
    End Sub
#End Region

#Region "Wysłanie typu ramki"
    Private Sub wyslij_typ_ramki()
        wyslij_bajt(typ_ramki)
    End Sub
#End Region

#Region "Wysłanie sumy kontrolnej (2 bajty)"
    Private Sub wyslij_sume_kontrolna()
        wyslij_int16_CRC(suma)
    End Sub
#End Region

#Region "Wysłanie nagłówka"
    Private Sub wyslij_naglowek()
        ' Resetting here, before any counted byte, ties each CRC to a single frame.
        suma = 0

        wyslij_synchro()
        wyslij_adres()
        wyslij_typ_ramki()
        wyslij_dlugosc_ramki()
    End Sub
#End Region

#Region "Wysłanie polecenia odczytu stanu (1 bajt)"
    Private Sub wyslij_polecenie(ByVal nr_polecenia As Byte)
        dlugosc_ramki = 7
        wyslij_naglowek()
        wyslij_bajt(nr_polecenia)
        wyslij_sume_kontrolna()
    End Sub

    Public Sub wyslij_polecenie_odczytu_stanu()
        wyslij_polecenie(kod_polecenia_odczytu_stanu)
    End Sub
#End Region

#Region "Wysłanie polecenia odczytu wersji biosu"
    Public Sub wyslij_polecenie_odczytu_wersji_biosu()
        wyslij_polecenie_do_botladera(21)
    End Sub

#End Region
#Region "Sprawdzenie czy botlader jest uruchomiony"
    Public Sub sprawdz_czy_botlader_uruchomiony()
        wyslij_polecenie_do_botladera(21)
    End Sub

#End Region

#Region "Wysłanie polecenia normalnej pracy"
    Public Sub wyslij_polecenie_normalnej_pracy()
        wyslij_polecenie_do_botladera(22)
    End Sub
#End Region

#Region "Odczytanie wersji bootloadera. Wywoływanie tuż po wysłaniu polecenia uruchomienia bootloadera"
    Public Sub odczytaj_wersje_bootloadera()
        wyslij_polecenie_do_botladera(252)
    End Sub
#End Region

#Region "Wysłanie polecenia o przeznaczeniu pliku nr_pliku=(0-bios,1-ciag pomiarowy,2-gotowy plik pomiarowy,3-ciąg pomiarowy odebrany)"
    Public Sub wyslij_polecenie_o_przeznaczeniu_pliku()
        wyslij_polecenie_do_botladera(przeznaczenie_pliku)
    End Sub
#End Region

    Public Sub wyslij_polecenie_uruchomienia_bootloadera()
        wyslij_polecenie(249)
    End Sub

#Region "Polecenie pracy bootloader."
    Private Sub wyslij_polecenie_do_botladera(ByVal nr_polecenia As Byte)
        ' The length byte goes out as 0 for this padded frame.
        dlugosc_ramki = 0
        wyslij_naglowek()
        wyslij_bajt(nr_polecenia)

        Dim i As Integer = 1
        ' 258 zero bytes make the frame 265 bytes after sync (4 + 1 + 258 + 2), the same size as a
        ' page frame (4 + 3 + 256 + 2).
        While (i <= 256 + 2)
            wyslij_bajt(0)
            i = i + 1
        End While
        wyslij_sume_kontrolna()
    End Sub
#End Region

#Region "Komenda przekazania 2 bajtów nr strony"
    Public Sub wyslij_strone(ByVal nr_strony As Int16)
        ' The page number goes as its low byte, then its high byte.
        Dim mlodszy_bajt As Byte = CByte(nr_strony And 255)
        ' Page numbers must be 0 to 32767: a negative number shifts to a negative high byte, which
        ' CByte rejects with an overflow.
        Dim starszy_bajt As Byte = CByte(nr_strony >> 8)
        ' The payload starts with a fixed 1 before the page number.
        wyslij_naglowek()
        wyslij_bajt(1)
        wyslij_bajt(mlodszy_bajt)
        wyslij_bajt(starszy_bajt)
        Dim i As Integer
        ' Sends indices 0 to 255 of the page buffer; its last element, index 256, is not sent.
        For i = 0 To 255
            wyslij_bajt(wysylana_zawartosc_strony(i))
        Next
        wyslij_sume_kontrolna()
    End Sub

#End Region

End Class
