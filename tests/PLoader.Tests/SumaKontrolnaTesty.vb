''' <summary>
''' Checks crc_xmodem_update against the usual check value for "123456789".
''' </summary>
Public Class SumaKontrolnaTesty

    <Fact>
    Sub Suma_123456789_to_31C3()
        Dim crc As UInt16 = 0
        For Each znak In "123456789"
            crc = crc_xmodem_update(crc, CByte(AscW(znak)))
        Next
        Assert.Equal(&H31C3US, crc)
    End Sub

End Class
