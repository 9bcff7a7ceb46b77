''' <summary>
''' The checksums and bit readers that every decoder rests on.
''' </summary>
Public Class ModGeneralTests
    ''' <summary>
    ''' These are the raw bytes of the same frame that FormTests pastes, whose last byte is
    ''' &amp;H6E.
    ''' </summary>
    Private Shared ReadOnly IRIDIUM As Byte() = FormTests.Bytes(FormTests.IRIDIUM)
    ''' <summary>
    ''' Passing Length - 3 (10) to CalcularCRC16 yields &amp;H85B8, which is the value held
    ''' big-endian at indices 11 and 12.
    ''' </summary>
    Private Shared ReadOnly B360 As Byte() = {&H23, &H33, &H36, &H30, &HD, &H0, &H0, &H0, &H0, &HE6, &H0, &H85, &HB8}

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Public Sub Crc8_Accepts_A_Good_Frame_And_Refuses_A_Spoiled_One()
        ' The computed CRC equals the frame's last byte, &H6E.
        Assert.Equal(&H6E, CalcularCRC8(IRIDIUM, IRIDIUM.Length - 2))
        Assert.True(VerificarCRC8(IRIDIUM))
        Dim spoiled = CType(IRIDIUM.Clone(), Byte())
        spoiled(spoiled.Length - 1) = &H91
        Assert.False(VerificarCRC8(spoiled))
    End Sub

    <Fact>
    Public Sub Crc16_Is_Computed_Written_And_Verified()
        ' The CRC16 routines are members of the form, so they are reached through its default
        ' instance.
        Dim form = DecGeneral.My.MyProject.Forms.Form1
        Assert.Equal(&H85B8, CInt(form.CalcularCRC16(B360, B360.Length - 3, False)))
        Assert.True(form.VerificarCRC16(B360))
        Dim trama = CType(B360.Clone(), Byte())
        trama(11) = 0 : trama(12) = 0
        Assert.False(form.VerificarCRC16(trama))
        ' With True, the CRC is written back into indices 11 and 12, restoring the original frame.
        form.CalcularCRC16(trama, trama.Length - 3, True)
        Assert.Equal(B360, trama)
    End Sub

    <Fact>
    Public Sub Bits_Read_As_Unsigned_And_Signed_Numbers()
        ' The start index is zero-based: "11101" from index 2 for 3 bits is "101", which is 5.
        Assert.Equal(5, BitToInt("11101", 2, 3))
        ' Index 1 plus 3 bits runs past the 3-character string, so the reader returns -1.
        Assert.Equal(-1, BitToInt("101", 1, 3))
        Assert.Equal(5, BitToInt_Signo("00000101", 0, 8))
        ' The bits are read as two's complement: 11111011 is 251 - 256 = -5.
        Assert.Equal(-5, BitToInt_Signo("11111011", 0, 8))
        Assert.Equal(-1, BitToInt_Signo("0101", 2, 3))
    End Sub

    <Fact>
    Public Sub Bits_Read_As_Positions_With_Hemisphere()
        Dim grados As String = ""
        ' The value is in ten-thousandths of a minute: 3015000 = 5 × 600000 + 15000, which gives
        ' 5° 1.5000', or 5 + 1.5/60 = 5.025 in decimal degrees.
        Dim norte = Convert.ToString(3015000, 2).PadLeft(27, "0"c)
        Assert.Equal("5° 1.5000' N", BitToPoscion(norte, 0, 27, True, grados, 4))
        Assert.Equal("5.02500", grados)
        ' The negative value is masked to 28 bits, so the sign bit gives W and a negative decimal.
        Dim oeste = Convert.ToString(-3015000 And &HFFFFFFF, 2)
        Assert.Equal("5° 1.5000' W", BitToPoscion(oeste, 0, 28, False, grados, 4))
        Assert.Equal("-5.02500", grados)
        ' A field running past the 27 bits yields an empty string.
        Assert.Equal("", BitToPoscion(norte, 20, 28, True, grados, 4))
    End Sub
End Class
