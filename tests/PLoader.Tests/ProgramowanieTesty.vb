Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' The job through the main window and rs422 on a pseudo-terminal. One class, so that its tests,
''' which share rs_port_new, run one at a time.
''' </summary>
Public Class ProgramowanieTesty

    Shared ReadOnly katalog_projektu As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))

    ''' <summary>
    ''' Joins a program to a pseudo-terminal with socat, as stubs/start.sh does, and stops it at the end.
    ''' </summary>
    Private Class Linia
        Implements IDisposable
        Public ReadOnly port As String = Path.Combine(Path.GetTempPath(), "ploader_" & Guid.NewGuid().ToString("N"))
        Private ReadOnly socat As Process

        Sub New(ByVal program As String)
            socat = Process.Start("socat", "pty,raw,echo=0,link=" & port & " EXEC:""" & program & """")
            While Not File.Exists(port)
                Thread.Sleep(100)
            End While
            Thread.Sleep(1000) ' mono needs a moment to start the device stand-in
        End Sub

        Sub Dispose() Implements IDisposable.Dispose
            socat.Kill()
            socat.WaitForExit()
        End Sub
    End Class

    Private Shared Function programuj(ByVal port As String) As String
        Using okno As New Okno_glowne
            okno.Show()
            okno.ComboBox_porty.Text = port
            okno.Button_programuj.PerformClick()
            Assert.False(rs_port_new.IsOpen)
            Return okno.Label_status.Text
        End Using
    End Function

    <Fact>
    Sub Program_laduje_firmware_do_urzadzenia()
        Dim obraz As String = Path.GetTempFileName()
        Dim urzadzenie As String = Path.Combine(katalog_projektu, "stubs", "device", "bin", "Debug", "net48", "Device.exe")
        Using linia As New Linia("mono " & urzadzenie & " " & obraz & " 5 9")
            Assert.Equal("Done: 3 pages written. Bootloader version 5, BIOS version 9.", programuj(linia.port))
        End Using
        Dim firmware As Byte() = File.ReadAllBytes(Path.Combine(katalog_projektu, "src", "Resources", "main.bin"))
        Dim zapisane As Byte() = File.ReadAllBytes(obraz)
        Assert.Equal(firmware, zapisane.Take(firmware.Length))
        Assert.Equal(New Byte(3 * 256 - firmware.Length - 1) {}, zapisane.Skip(firmware.Length))
    End Sub

    <Fact>
    Sub Linia_bez_urzadzenia_konczy_na_odczycie_stanu()
        ' cat sends each frame back: its CRC is good, but its type (0) is not the awaited reply.
        Using linia As New Linia("cat")
            Assert.Equal("No good reply to read state.", programuj(linia.port))
        End Using
    End Sub

    <Fact>
    Sub Strona_300_idzie_jako_44_i_1()
        Using linia As New Linia("cat")
            rs_port_new.PortName = linia.port
            rs_port_new.Open()
            Try
                rs.wyslij_strone(300)
            Finally
                rs_port_new.Close()
            End Try
        End Using
        ' 8 sync bytes, the address (2), type and length, then command 1 and the page number.
        Assert.Equal({"1", "44", "1"}, wysylane_dane.Split(","c).Skip(12).Take(3))
    End Sub

End Class
