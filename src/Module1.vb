' Holds the state shared by the protocol class: one serial port, page and reply buffers, and flags
' the reply handler sets. It also holds the CRC step that sending and receiving both use. Callers
' send a command, receive a reply, then read these fields.
Imports System.Windows.Forms
Imports System.IO.Ports

Module Module1

    ''' <summary>
    ''' Text log of the bytes last sent, each as a decimal value followed by a comma. The sync
    ''' sender empties it at the start of every frame.
    ''' </summary>
    Public wysylane_dane As String = ""

#Region "Zmienne globalne"

    Public WithEvents rs_port_new As New SerialPort 'każde urządzenie do transmisji (COM lub ETH) ma już swój oddzielny port, nie ma już 3 za dużo. 
#End Region

#Region "Zmienne programu"
    Public czas_delaya_rsa As Integer = 300
    Public maksymalna_ilosc_stron As Integer = 500
    Public porty_niebazowe As String = ""

    Public nazwa_portu_com As String
    Public nr_ustawianego_loggera As UInt32

    Public bufor_odebranej_strony_SD(512) As Byte

    Public przeznaczenie_pliku As Byte
    Public potwierdzone_przeznaczenie_pliku As Byte
    Public wersje_zgodne As Boolean = False
    Public wersja_urzadzenia As Byte
    Public wersja_bootloadera As Byte
    Public siec_ok As Boolean = False
    Public ustawiany_sterownik As Integer

    Public bajty(128000) As Byte
    Public wysylana_zawartosc_strony(256) As Byte
    Public ilosc_stron As Integer

    Public odczytany_numer_wersji_biosu As Byte
    Public nazwa_pliku As String

    Public jest_odpowiedz As Boolean = False

    Public rs As New rs422
    Public predkosc_transmisji As Integer = 38400 '4800, 9600, 19200, 38400, 57600, 115200

    Public rs_zajety As Boolean = False
    Public potwierdzenie As Integer = 0 ' zmenna ta jest używana w rs422 do zwrócenia potwierdzenia z rejestratora.
    Public co_ile_minut_rejestrowac As Integer = 10
    Public folder_aplikacji As String

#End Region

#Region "Wyznaczanie sumy kontrolnej"
    Function crc_xmodem_update(ByVal crc As UInt16, ByVal data As Byte) As UInt16
        ' One bit-by-bit CRC-16 step with polynomial 0x1021, feeding data into the high byte. From
        ' 0, byte 0x01 becomes 0x0100 and reaches 0x8000 after seven rounds. The eighth round
        ' drops the top bit and gives 0x1021.
        crc = crc Xor (CType(data, UInt16) << 8)
        Dim i As Integer
        For i = 0 To 7
            If (crc And &H8000) <> 0 Then
                crc = (crc << 1) Xor &H1021
            Else
                crc <<= 1
            End If
        Next
        Return crc
    End Function

#End Region
End Module
