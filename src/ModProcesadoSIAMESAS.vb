''' <summary>
''' Turns one raw frame into a readable report in Form1.txtLog. POS_SIAMESAS holds each field's bit
''' width and TEXTO_SIAMESAS its label at the same index. Procesar_Mensaje_SIAMESAS expands the
''' frame bytes into a bit string and walks both tables with a running bit offset. It writes a
''' checksum line, the frame as bits and as hex bytes, and a raw listing of every labelled field. It
''' then adds a decoded section that turns each field into a number, a scaled value, a position or a
''' list of flags, and ends with a computed CRC in hex.
''' </summary>
Module ModProcesadoSIAMESAS
    ''' <summary>
    ''' Entry i is the width in bits of field TEXTO_SIAMESAS(i), in frame order; the first 23 widths
    ''' add up to 241, and offsets are running sums, e.g. Longitud starts at 8 + 10 + 31 = 49 and
    ''' Latitud at 49 + 28 = 77.
    ''' </summary>
    Public POS_SIAMESAS() As Integer = {8, 10, 31, 28, 27, 6, 7, 16, 6, 1, 8, 12, 12, 12, 4, 4, 10, 12, 6, 5, 5, 8, 3, 8}

    ''' <summary>
    ''' Labels aligned by index with POS_SIAMESAS; this array's length bounds the raw listing loop,
    ''' so a label added without its width, or the reverse, shifts every later field.
    ''' </summary>
    Public TEXTO_SIAMESAS() As String = {"Cabecera", "Número Estación", "Fecha UTC Mes/Día/Año/Hora/Minutos", "Longitud", "Latitud",
                                         "Satélites", "QGPS", "Metros", "Número pareja", "Miembro pareja", "Id modbus",
                                         "V bateria MMB01", "Analógica 1", "Analógica 2",
                                         "Estado Entradas", "Estado Salidas", "ALARMAS", "Pauta sincronismo",
                                         "Cantidad equipos", "Reservado", "RSSI radio", "ID telemando", "Tipo de SBD"}

    ''' <summary>
    ''' Builds the whole report from TramaIn and returns True once it is written; an exception
    ''' anywhere outside the raw listing ends processing and returns False, leaving whatever was
    ''' already appended in the log.
    ''' </summary>
    Function Procesar_Mensaje_SIAMESAS(TramaIn() As Byte) As Boolean
        Try
            With Form1.txtLog
                ' Clearing first means the log shows only the current frame.
                .Text = ""
                Dim Mensaje As String = ""
                Dim CursorBits As Integer = 0
                ' A frame that fails the check adds no line here, is still decoded in full and
                ' does not change the return value.
                If VerificarCRC8(TramaIn) Then
                    Mensaje &= "Checksum Ok" & vbNewLine
                End If
                .AppendText(Mensaje)
                '****
                Dim Trama As String = TramaToBits(TramaIn)
                ' Every Substring below treats Trama as one character per bit, so this length is
                ' the bit count; the labelled fields need at least 241 characters.
                .AppendText("Tam trama: " & Trama.Length & vbNewLine)
                .AppendText("Trama completa: " & vbNewLine & vbNewLine & Trama & vbNewLine & vbNewLine)
                For i = 0 To TramaIn.Length - 1
                    ' Hex$ gives no leading zero, so PadLeft keeps each byte two digits wide, e.g.
                    ' 10 gives "A" and is shown as "0A".
                    .AppendText(Hex$(TramaIn(i)).PadLeft(2, "0"c) & " ")
                Next
                .AppendText(vbNewLine & vbNewLine)
                .AppendText("*********************************************************" & vbNewLine)
                Try
                    ' If Trama is too short for a field, Substring throws and the empty Catch ends
                    ' the listing at that field without stopping the function; the decoded section
                    ' then meets the same shortfall and the outer Catch returns False.
                    For i = 0 To TEXTO_SIAMESAS.Length - 1
                        ' CursorBits is the running bit offset: Cabecera starts at 0, Número
                        ' Estación at 8, the date at 18.
                        .AppendText(TEXTO_SIAMESAS(i) & ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(i)) & vbNewLine)
                        CursorBits += POS_SIAMESAS(i)
                    Next
                Catch ex As Exception
                End Try
                .AppendText("*********************************************************" & vbNewLine)
                .AppendText(vbNewLine & vbNewLine)
                ' In the decoded section, xpos indexes both tables: each block reads entry xpos
                ' and then increments it, except the last block, Tipo de SBD at index 22.
                Dim xpos As Integer = 0
                ' The listing loop left CursorBits at the end of the last labelled field; without
                ' this reset the second pass would start at bit 241.
                CursorBits = 0
                ' From here each block must use the next index in table order and advance
                ' CursorBits by that width, or every later field is read from the wrong bits.
                Mensaje = TEXTO_SIAMESAS(xpos)
                ' Shows the raw bits and then BitToInt's value for the same offset and width, so
                ' both always describe the same slice.
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                ' The date value is left-padded with zeros to 10 characters; a 31-bit value is at
                ' most 2147483647, which has 10 digits, so every date shows with the same width,
                ' e.g. 123456789 appears as 0123456789.
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos)).ToString.PadLeft(10, "0"c)
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Dim Pos As String = ""
                Mensaje = TEXTO_SIAMESAS(xpos)
                ' Longitud and Latitud differ only in BitToPoscion's Boolean argument, False here
                ' and True below, and both pass the same Pos variable and a final argument of 4.
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToPoscion(Trama, CursorBits, POS_SIAMESAS(xpos), False, Pos, 4)
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToPoscion(Trama, CursorBits, POS_SIAMESAS(xpos), True, Pos, 4)
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                ' This is the only field read with BitToInt_Signo instead of BitToInt.
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt_Signo(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                ' In VB, / is floating-point division, so a raw 1234 shows as 12.34; a 12-bit
                ' field tops out at 4095, shown as 40.95, and & writes the decimal separator of
                ' the current culture.
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos)) / 100
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos)) / 100
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos)) / 100
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                ' ALARMAS shows no numeric value: the raw bits are followed by one indented line
                ' per set flag.
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & vbNewLine
                ' Reversed so that Alarmas(0) is the last bit of the field; the alarm checks below
                ' count from that end.
                Dim Alarmas As String = StrReverse(Trama.Substring(CursorBits, POS_SIAMESAS(xpos)))
                ' Each check compares a one-character string with the number 1, which VB evaluates
                ' numerically. For example, raw bits 0000000101 reverse to 1010000000, so indexes
                ' 0 and 2 add "Batería baja" and "Analogica 2", and an all-zero field adds
                ' nothing.
                If Alarmas.Substring(0, 1) = 1 Then Mensaje &= vbTab & "Alarma Batería baja" & vbNewLine
                If Alarmas.Substring(1, 1) = 1 Then Mensaje &= vbTab & "Alarma Analogica 1" & vbNewLine
                If Alarmas.Substring(2, 1) = 1 Then Mensaje &= vbTab & "Alarma Analogica 2" & vbNewLine
                If Alarmas.Substring(3, 1) = 1 Then Mensaje &= vbTab & "Alarma entrada externa 1" & vbNewLine
                If Alarmas.Substring(4, 1) = 1 Then Mensaje &= vbTab & "Alarma entrada externa 2" & vbNewLine
                If Alarmas.Substring(5, 1) = 1 Then Mensaje &= vbTab & "Alarma entrada externa 3" & vbNewLine
                If Alarmas.Substring(6, 1) = 1 Then Mensaje &= vbTab & "Alarma entrada externa 4" & vbNewLine
                If Alarmas.Substring(7, 1) = 1 Then Mensaje &= vbTab & "Alarma comunicación canal 1" & vbNewLine
                If Alarmas.Substring(8, 1) = 1 Then Mensaje &= vbTab & "Alarma comunicación canal 2" & vbNewLine
                If Alarmas.Substring(9, 1) = 1 Then Mensaje &= vbTab & "Alarma comunicación canal 3" & vbNewLine
                ' The alarm bits are read through Alarmas rather than BitToInt, but CursorBits must
                ' still advance by the full 10-bit width.
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                ' Scaled by 100 like the battery and analog fields: a 12-bit raw 2500 shows as 25.
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos)) / 100
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & BitToInt(Trama, CursorBits, POS_SIAMESAS(xpos))
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                xpos += 1
                '-----------------------------------------------------------
                Mensaje = TEXTO_SIAMESAS(xpos)
                ' Tipo de SBD is 3 bits and has no single value: the first two bits give the state
                ' and the third gives the result of the parameter write.
                Mensaje &= ":  " & Trama.Substring(CursorBits, POS_SIAMESAS(xpos)) & "  =>  " & vbNewLine
                ' Two bits give 0 to 3, so the four cases cover every possible value.
                Select Case BitToInt(Trama, CursorBits + 0, 2)
                    Case 0
                        Mensaje &= vbTab & "Estado: Status" & vbNewLine
                    Case 1
                        Mensaje &= vbTab & "Estado: Telemando" & vbNewLine
                    Case 2
                        Mensaje &= vbTab & "Estado: Reservado" & vbNewLine
                    Case 3
                        Mensaje &= vbTab & "Estado: Desconocido" & vbNewLine
                End Select

                ' Only a third bit of 1 counts as success; a 0 reports the write error.
                If Trama.Substring(CursorBits + 2, 1) = 1 Then
                    Mensaje &= vbTab & "Escritura de parámetros OK" & vbNewLine
                Else
                    Mensaje &= vbTab & "Escritura de parámetros Error" & vbNewLine
                End If
                CursorBits += POS_SIAMESAS(xpos)
                .AppendText(Mensaje & vbNewLine)
                '...........................................................
                .AppendText("CRC:" & Hex$(CalcularCRC8(TramaIn, TramaIn.Length - 2)) & vbNewLine)
            End With
            ' Reached whenever every field decodes, whatever the checksum result at the top.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
