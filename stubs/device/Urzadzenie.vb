' Stand-in for the device's bootloader at the far end of PLoader's serial line; not part of
' PLoader. It reads PLoader's frames from standard input and writes its replies to standard
' output, so that socat can join it to a pseudo-terminal (stubs/start.sh).
' Arguments: the file that receives the image it holds after each page, its bootloader version
' and its BIOS version.
Module Urzadzenie
    Dim wejscie As Stream = Console.OpenStandardInput()
    Dim wyjscie As Stream = Console.OpenStandardOutput()

    Sub Main(argumenty As String())
        Dim plik_obrazu As String = argumenty(0)
        Dim wersja_bootloadera As Byte = CByte(argumenty(1))
        Dim wersja_biosu As Byte = CByte(argumenty(2))
        Dim obraz As Byte() = {}
        Dim w_bootloaderze As Boolean = False
        Dim przeznaczenie As Integer = -1
        Do
            ' Five 170s in a row start a frame; any further 170s are skipped.
            Dim synchro As Integer = 0
            Dim bajt As Byte = czytaj_bajt()
            While synchro < 5 OrElse bajt = 170
                synchro = If(bajt = 170, synchro + 1, 0)
                bajt = czytaj_bajt()
            End While
            ' Address (2 bytes), type, length, data, CRC (2 bytes, low first). The length counts
            ' all of these; 0 stands for 265.
            Dim ramka As New List(Of Byte) From {bajt, czytaj_bajt(), czytaj_bajt(), czytaj_bajt()}
            Dim dlugosc As Integer = If(ramka(3) = 0, 265, ramka(3))
            While ramka.Count < dlugosc
                ramka.Add(czytaj_bajt())
            End While
            If suma_kontrolna(ramka, dlugosc - 2) <> ramka(dlugosc - 2) + ramka(dlugosc - 1) * 256 Then Continue Do

            Dim polecenie As Byte = ramka(4)
            Dim typ As Integer = -1
            Dim dane As Byte = 0
            If dlugosc = 7 Then
                If polecenie = 1 Then typ = 1 : dane = CByte(If(w_bootloaderze, 1, 0))
                If polecenie = 249 Then typ = 249 : w_bootloaderze = True : przeznaczenie = -1
            ElseIf polecenie = 21 Then
                typ = 21 : dane = wersja_biosu
            ElseIf polecenie = 252 Then
                typ = 252 : dane = wersja_bootloadera
            ElseIf polecenie = 22 Then
                typ = 22 : w_bootloaderze = False
            ElseIf w_bootloaderze AndAlso polecenie = 1 AndAlso przeznaczenie >= 0 Then
                ' A page: its number's low and high byte, then 256 bytes stored at number x 256.
                Dim poczatek As Integer = (ramka(5) + ramka(6) * 256) * 256
                If obraz.Length < poczatek + 256 Then ReDim Preserve obraz(poczatek + 255)
                ramka.CopyTo(7, obraz, poczatek, 256)
                File.WriteAllBytes(plik_obrazu, obraz)
                typ = 251
            ElseIf w_bootloaderze AndAlso polecenie <= 3 Then
                przeznaczenie = polecenie
                typ = 250 : dane = 1
            End If
            If typ >= 0 Then wyslij_odpowiedz(CByte(typ), dane)
        Loop
    End Sub

    Function czytaj_bajt() As Byte
        Dim bajt As Integer = wejscie.ReadByte()
        If bajt < 0 Then End
        Return CByte(bajt)
    End Function

    ' CRC-16, polynomial 0x1021, started at 0, most significant bit first.
    Function suma_kontrolna(bajty As IList(Of Byte), ile As Integer) As Integer
        Dim crc As Integer = 0
        For i = 0 To ile - 1
            crc = crc Xor (CInt(bajty(i)) << 8)
            For bit = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return crc
    End Function

    ' A 7-byte reply from address 1: address, type, length, one data byte, CRC (low first).
    Sub wyslij_odpowiedz(typ As Byte, dane As Byte)
        Dim ramka As Byte() = {1, 0, typ, 7, dane, 0, 0}
        Dim crc As Integer = suma_kontrolna(ramka, 5)
        ramka(5) = CByte(crc And 255)
        ramka(6) = CByte(crc >> 8)
        wyjscie.Write({170, 170, 170, 170, 170}, 0, 5)
        wyjscie.Write(ramka, 0, ramka.Length)
        wyjscie.Flush()
    End Sub
End Module
