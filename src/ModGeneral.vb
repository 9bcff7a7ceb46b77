''' <summary>
''' Decodes binary frames by turning their bytes into a string of '0'/'1' characters and then
''' reading fields from that string by start position and bit length. A field can be read as an
''' unsigned integer, a two's-complement integer, 8-bit characters, or latitude/longitude text.
''' TramaToBits must therefore run on a frame before any of the Bit* readers. The signed readers
''' invert a negative field's bits and reuse BitToInt for the magnitude. VerificarCRC8 checks a
''' frame's last byte against the CRC that CalcularCRC8 computes over the bytes before it, and the
''' functions return fallback values instead of throwing.
''' </summary>
Module ModGeneral

    ''' <summary>
    ''' Reads the field as unsigned binary with the most significant bit first. A bad position or
    ''' length returns -1.
    ''' </summary>
    Public Function BitToInt(ByVal tramaBits As String, ByVal posicionIni As Integer, ByVal longitud As Integer) As Integer
        Try
            Dim NumBits As String = tramaBits.Substring(posicionIni, longitud)
            Dim vReturn As Integer = 0

            For i As Integer = 0 To NumBits.Length - 1
                ' Each digit character is coerced to a number and weighted by its power of two, so
                ' "1011" gives 8+0+2+1 = 11.
                vReturn += NumBits.Substring(i, 1) * (2 ^ (NumBits.Length - 1 - i))
            Next

            Return vReturn
        Catch ex As Exception

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The raw field counts 1/Decimales of a degree. The signed degree value is passed back through
    ''' GradosOut, and the function returns a hemisphere-letter text built from the magnitude. If
    ''' anything fails it returns "".
    ''' </summary>
    Public Function BitToPoscion(ByVal tramaBits As String, ByVal posicionIni As Integer, ByVal longitud As Integer, ByVal EsLatitud As Boolean, ByRef GradosOut As String, ByVal NumDecimales As Integer) As String
        Try
            Dim Decimales As Integer = 1
            Dim Posicion As String = ""
            Dim Grados As Integer = 0
            Dim resto As Double 'minutos de arco


            ' NumDecimales = 4 builds "10000", giving 60 * 10000 = 600000 units per degree.
            Decimales = 60 * CInt("1" + "".PadLeft(NumDecimales, "0"))

            ' A leading '1' bit marks a negative position, which is then decoded as two's
            ' complement.
            Dim EsSigno As Boolean = IIf(tramaBits.Substring(posicionIni, 1) = 1, True, False)

            If EsSigno Then
                Dim TramaComplemento As String = tramaBits.Substring(posicionIni, longitud)
                Dim TramaComplemento_a1 As String = ""

                For Each cadena As Char In TramaComplemento 'complemento de 1
                    TramaComplemento_a1 = TramaComplemento_a1 & IIf(cadena = "0", "1", "0")
                Next

                ' The inverted bits plus one give the magnitude, so Grados stays positive and the
                ' sign is carried only by GradosOut and the hemisphere letter.
                Grados = BitToInt(TramaComplemento_a1, 0, TramaComplemento_a1.Length) + 1
                GradosOut = FormatNumber(-1 * Grados / Decimales, 5)

            Else
                Grados = BitToInt(tramaBits, posicionIni, longitud)
                GradosOut = FormatNumber(Grados / Decimales, 5)
            End If

            ' With 600000 units per degree, a raw value of 34500000 gives 57.5 degrees, which
            ' splits into 57 whole degrees and 0.5 * 60 = 30 minutes.
            Dim grados_parte_entera As Integer = Math.Floor(Grados / Decimales)
            resto = ((Grados / Decimales) - grados_parte_entera) * 60 'minutos de arco

            If EsLatitud = False Then
                Posicion = "E"
                If EsSigno = True Then
                    Posicion = "W"
                End If
            ElseIf EsLatitud = True Then
                Posicion = "N"
                If EsSigno = True Then
                    Posicion = "S"
                End If
            End If

            ' This gives text such as "57° 30.0000' N", with the minutes shown to four decimals.
            Return grados_parte_entera & Chr(176) & " " & FormatNumber(resto, 4) & "' " & Posicion

        Catch ex As Exception

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A result of -1 can come either from the field's own value or from the catch branch.
    ''' </summary>
    Public Function BitToInt_Signo(ByVal tramaBits As String, ByVal posicionIni As Integer, ByVal longitud As Integer) As Integer
        Try

            Dim Numero As Integer = 0

            Dim EsSigno As Boolean = IIf(tramaBits.Substring(posicionIni, 1) = 1, True, False)

            If EsSigno Then 'complemento a 2
                Dim TramaComplemento As String = tramaBits.Substring(posicionIni, longitud)
                Dim TramaComplemento_a1 As String = ""

                For Each cadena As Char In TramaComplemento 'complemento de 1
                    TramaComplemento_a1 = TramaComplemento_a1 & IIf(cadena = "0", "1", "0")
                Next

                ' "1110" is inverted to "0001", which is 1, plus one gives 2, and the sign is then
                ' applied to make -2.
                Numero = BitToInt(TramaComplemento_a1, 0, TramaComplemento_a1.Length) + 1
                Numero = -1 * Numero 'signo negativo
            Else 'codigo binario natural 
                Numero = BitToInt(tramaBits, posicionIni, longitud)

            End If

            Return Numero
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Each byte becomes exactly eight characters, so byte 5 gives "00000101" and bit positions
    ''' line up with byte boundaries.
    ''' </summary>
    Public Function TramaToBits(ByVal TramaIn() As Byte) As String
        Try
            Dim vReturn As String = ""

            For i As Integer = 0 To TramaIn.Length - 1
                vReturn = vReturn & Convert.ToString(TramaIn(i), 2).PadLeft(8, "0")
            Next

            Return vReturn

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Decodes consecutive 8-bit groups as character codes.
    ''' </summary>
    Public Function BitToString_8(ByVal TramaBits As String, ByVal posicionIni As Integer, ByVal longitud As Integer) As String
        Dim Texto As String = ""
        Try
            Dim NumBits As String = TramaBits.Substring(posicionIni, longitud)
            Dim vReturn As Integer = 0

            ' The loop stops before any final group shorter than eight bits, so a 20-bit field
            ' yields two characters.
            For i As Integer = 0 To NumBits.Length - 8 Step 8
                vReturn = BitToInt(NumBits.Substring(i, 8), 0, 8)
                Texto = Texto & Chr(vReturn)
            Next

            Return Texto
        Catch ex As Exception
            ' On error, the characters decoded so far are returned.
            Return Texto
        End Try
    End Function

    ''' <summary>
    ''' The frame must end with its CRC byte.
    ''' </summary>
    Public Function VerificarCRC8(ByVal trama() As Byte) As Boolean
        Try
            ' The limit is the index of the last data byte, because CalcularCRC8 loops inclusively
            ' up to it.
            Dim ultimobyte As UInt16 = CalcularCRC8(trama, trama.Length - 2)
            Dim bytecalculado As UInt16 = trama(trama.Length - 1)
            If (ultimobyte = bytecalculado) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            System.Console.WriteLine("VerificarCRC8: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Feeds the bytes into an 8-bit register, most significant bit first.
    ''' </summary>
    Function CalcularCRC8(ByVal pcframe() As Byte, ByVal limite As Integer) As Integer
        Try

            Dim pwMask() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}

            Dim dwCrc As Integer = &H131
            Dim bDataIndex As Integer = 0
            Dim bByteCRC As Integer = 0
            Dim bBit As Integer = 0
            Dim bDataBit As Integer = 0

            bByteCRC = bByteCRC Mod &H100

            For bDataIndex = 0 To limite
                bDataBit = 7
                Do
                    If bByteCRC And &H80 Then
                        bBit = 1
                    Else
                        bBit = 0
                    End If
                    bByteCRC *= 2
                    ' The constant is XORed in only when the bit shifted out of the register
                    ' differs from the incoming data bit.
                    If pcframe(bDataIndex) And pwMask(bDataBit) Then
                        If bBit <> 1 Then bByteCRC = bByteCRC Xor dwCrc
                    Else
                        If bBit Then bByteCRC = bByteCRC Xor dwCrc
                    End If
                    ' This keeps the register to eight bits after the left shift.
                    bByteCRC = bByteCRC Mod &H100
                    bDataBit -= 1
                Loop Until bDataBit < 0
            Next
            Return bByteCRC
        Catch ex As Exception
            ' On error a message box is shown and 0 is returned, so the caller compares 0 with the
            ' frame's last byte.
            MsgBox("Error calculando CRC. El proceso continuará de todos modos.")
            Return 0
        End Try


    End Function

    Public Sub EsHexadecimal(ByVal TextoIn As String)
        Try
            For i As Integer = 0 To TextoIn.Length - 1

            Next
        Catch ex As Exception

        End Try
    End Sub

End Module
