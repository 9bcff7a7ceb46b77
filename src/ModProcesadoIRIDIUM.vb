''' <summary>
''' Decodes one Iridium SBD frame into a readable report written to Form1's log text box. The frame
''' is first checked with VerificarCRC8 and turned into a string of bit characters. That string is
''' dumped as bits and as hex, then cut into fields: a bit cursor walks the width table while a
''' field index walks the matching label table. The public arrays hold field order and widths for
''' the layouts with and without smartbank, so each width must stay at the same index as its label.
''' The function returns True once the whole report is written, and False on a checksum failure or
''' any exception.
''' </summary>
Module ModProcesadoIRIDIUM
    ''' <summary>
    ''' Field widths, in bit characters, for the full layout: 27 entries adding up to 288. A field's
    ''' start is the sum of the widths before it; for example, Longitud starts at 8+10+31 = 49.
    ''' Indices 17 to 23 are the smartbank block that the decoder reads or skips as a group.
    ''' </summary>
    Public POS_SBD_IRIDIUM() As Integer = {8, 10, 31, 28, 27, 6, 7, 16, 12, 8, 8, 8, 12, 8, 5, 20, 10, 12, 8, 12, 2, 8, 5, 1, 5, 8, 3}
    ''' <summary>
    ''' Short layout: the same first 17 widths, followed only by the last three fields (5, 8, 3),
    ''' adding up to 240. Only the raw listing uses it.
    ''' </summary>
    Public POS_SBD_IRIDIUM_SinSB() As Integer = {8, 10, 31, 28, 27, 6, 7, 16, 12, 8, 8, 8, 12, 8, 5, 20, 10, 5, 8, 3}
    ''' <summary>
    ''' Labels kept in step with POS_SBD_IRIDIUM: the same Contador_Bit or loop index reads both
    ''' arrays, so adding or moving a field means editing both in the same place.
    ''' </summary>
    Public TEXTO_SBD_IRIDIUM() As String = {"Cabecera", "Número Estación", "Fecha UTC Mes/Día/Año/Hora/Minutos", "Longitud", "Latitud", "Satélites", "QGPS", "Metros", "V bateria destellador", _
                                            "Corriente LEDs baliza", "Temperatura", "Corriente solar Instantanea", "Corriente solar Acumulada/dia", "RITMO DE DESTELLOS", "Cobertura RSSI", "ALARMAS B360", "Estados B360", _
                                            "V bateria smartbank", "Corriente solar Instantanea Smartbank", "Corriente solar Acumulada/dia Smartbank", "Estado Smartbank", "Alarmas Smartbank", "Información Q comunicaciones Smartbank", "Reservado ", "Reservado ", _
                                            "ID telemando ", "Tipo de SBD"}
    ''' <summary>
    ''' Labels kept in step with POS_SBD_IRIDIUM_SinSB; both have 20 entries and are read with the
    ''' same index in the raw listing.
    ''' </summary>
    Public TEXTO_SBD_IRIDIUM_SinSB() As String = {"Cabecera", "Número Estación", "Fecha UTC Mes/Día/Año/Hora/Minutos", "Longitud", "Latitud", "Satélites", "QGPS", "Metros", "V bateria destellador", _
                                            "Corriente LEDs baliza", "Temperatura", "Corriente solar Instantanea", "Corriente solar Acumulada/dia", "RITMO DE DESTELLOS", "Cobertura RSSI", "ALARMAS B360", "Estados B360", _
                                            "Reservado ", "ID telemando ", "Tipo de SBD"}
    ''' <summary>
    ''' Takes the received frame bytes, including the checksum. It fills the log in four steps:
    ''' checksum result, frame size and bit string, hex dump, then one line per field. Field values
    ''' come from BitToInt, BitToInt_Signo and BitToPoscion at the current cursor.
    ''' </summary>
    Public Function Procesar_Mensaje_IRIDIUM(ByVal TramaIn() As Byte) As Boolean
        Try
            With Form1.txtLog
                ' The log is cleared first so each call shows only the frame being processed.
                .Text = ""
                Dim Cadena_Salida As String = ""
                Dim CursorBits As Integer = 0
                ' The checksum is checked before anything is decoded. On failure the text is shown
                ' only in a message box and the function returns, so the log stays empty.
                If VerificarCRC8(TramaIn) Then
                    Cadena_Salida = "Checksum Ok" & vbCrLf
                Else
                    Cadena_Salida = "Checksum ERROR" & vbCrLf
                    MsgBox("Error de checksum. No es posible continuar.")
                    Return False
                End If
                .AppendText(Cadena_Salida)


                Dim TramaBits As String

                ' TramaBits holds one character per bit. Every cursor and width below counts characters
                ' in this string, not bytes.
                TramaBits = TramaToBits(TramaIn)

                ' Length is counted in bit characters. It decides which table the raw listing uses
                ' below.
                .AppendText("Tam trama: " & TramaBits.Length & vbCrLf)


                .AppendText("Trama completa: " & vbCrLf & vbCrLf & TramaBits & vbCrLf & vbCrLf)

                For I = 0 To TramaIn.Length - 1
                    ' Hex gives no leading zero, so PadLeft keeps each byte two characters wide;
                    ' byte 10 prints as "0A".
                    .AppendText(Hex(TramaIn(I)).PadLeft(2, "0") & " ")
                Next
                .AppendText(vbCrLf & vbCrLf)


                .AppendText("*********************************************************" & vbCrLf)

                Try

                    ' 281 lies between the short layout's 240 and the full layout's 288. With one
                    ' character per bit, a 30-byte frame takes the short table and a 36-byte frame
                    ' takes the full one. This choice affects only the listing.
                    If TramaBits.Length < 281 Then
                        For I = 0 To TEXTO_SBD_IRIDIUM_SinSB.Length - 1
                            ' Each field's raw bits are printed and the cursor moves by that
                            ' field's width. Substring throws if the table runs past the end of
                            ' the string; the inner Catch then ends only this listing, and
                            ' decoding still starts below.
                            .AppendText(TEXTO_SBD_IRIDIUM_SinSB(I) & ":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM_SinSB(I)) & vbCrLf)
                            CursorBits += POS_SBD_IRIDIUM_SinSB(I)
                        Next
                    Else

                        For I = 0 To TEXTO_SBD_IRIDIUM.Length - 1
                            .AppendText(TEXTO_SBD_IRIDIUM(I) & ":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(I)) & vbCrLf)
                            CursorBits += POS_SBD_IRIDIUM(I)
                        Next

                    End If
                Catch ex As Exception

                End Try

                .AppendText("*********************************************************" & vbCrLf)
                .AppendText(vbCrLf & vbCrLf)
                Dim Contador_Bit As Integer = 0
                ' Decoding always indexes the full tables. Whether the smartbank fields are
                ' present comes from a status bit, not from the frame length.
                CursorBits = 0 'Posicionamos el cursor al principio del mensaje.

                'Cabecera
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                ' Every field follows one pattern: label, raw bits, then the decoded value. After
                ' that the cursor moves by the same width and the index moves to the next entry;
                ' if either step is left out, every later field is read from the wrong place.
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Numero Estacion
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Fecha UTC Mes/Día/Año/Hora/Minutos
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                ' Padding to 10 digits keeps a leading zero, so the five two-digit parts named in
                ' the label stay in place. A 9-digit value gains one leading "0".
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)).ToString.PadLeft(10, "0"))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Longitud ddmmmmmm
                Dim Temp As String = ""
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                ' BitToPoscion is passed False here and True for latitude. Temp is passed to both
                ' calls, and 4 is passed as the last argument in both.
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToPoscion(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit), False, Temp, 4))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Latitud ddmmmmmm
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToPoscion(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit), True, Temp, 4))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Satelites
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'QGPS >dillution of position (Pobre o bueno)
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Metros
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'V bateria destellador
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                ' Integer division with / gives a Double in VB, so a raw 1245 prints as 12.45. The
                ' same scaling is used for the other current and voltage fields.
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) / 100)
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Corriente LEDs baliza
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) / 100)
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Temperatura
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                ' Temperature goes through BitToInt_Signo, unlike the other fields, which are read
                ' as unsigned.
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt_Signo(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Corriente solar Instantanea
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) / 100)
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Corriente solar Acumulada/dia
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) / 100)
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'RITMO DE DESTELLOS >  1...255 destello por minuto
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Cobertura RSSI
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'ALARMAS B360
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & vbCrLf)
                ' The 20-bit field is reversed so that position 0 is the field's last bit. Only
                ' positions 0 to 14 are checked. Comparing a one-character string with 1 uses VB's
                ' implicit numeric conversion, so "1" matches and "0" does not.
                Dim Alarmas_B360 As String = StrReverse(TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                If Alarmas_B360.Substring(0, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma panel solar" & vbCrLf)
                If Alarmas_B360.Substring(1, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma de Sobretemperatura leds" & vbCrLf)
                If Alarmas_B360.Substring(2, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma Smart bank  ( de cualquier tipo incluso comunicaciones)" & vbCrLf)
                If Alarmas_B360.Substring(3, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma de fotocelula  >24h sin ON/OFF" & vbCrLf)
                If Alarmas_B360.Substring(4, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma de fuera de posición." & vbCrLf)
                If Alarmas_B360.Substring(5, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma GPS" & vbCrLf)
                If Alarmas_B360.Substring(6, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma regulador leds" & vbCrLf)
                If Alarmas_B360.Substring(7, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma Sobreconsumo de los LEDS" & vbCrLf)
                If Alarmas_B360.Substring(8, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma Luz apagada" & vbCrLf)
                If Alarmas_B360.Substring(9, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma Batería baja" & vbCrLf)
                If Alarmas_B360.Substring(10, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma entrada externa 1" & vbCrLf)
                If Alarmas_B360.Substring(11, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma entrada externa 2" & vbCrLf)
                If Alarmas_B360.Substring(12, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma entrada externa 3" & vbCrLf)
                If Alarmas_B360.Substring(13, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma mantenimiento" & vbCrLf)
                If Alarmas_B360.Substring(14, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma límite de sbd alcanzados" & vbCrLf)

                ' The cursor moves by the full 20-bit width, including the five bits not checked.
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'ESTADOS B360
                Dim Con_Smartbank As Boolean = False
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & vbCrLf)
                ' Offsets here count from the start of the 10-bit field, without reversing.
                ' Offsets 0 to 2 are not read.
                If TramaBits.Substring(CursorBits + 3, 1) = 1 Then Cadena_Salida &= (vbTab & "Modo emergencia: Enable" & vbCrLf) Else Cadena_Salida &= (vbTab & "Modo emergencia: Disable" & vbCrLf)
                If TramaBits.Substring(CursorBits + 4, 1) = 1 Then Cadena_Salida &= (vbTab & "Modo funcionamiento: Telemando" & vbCrLf) Else Cadena_Salida &= (vbTab & "Modo funcionamiento: Monitorización" & vbCrLf)
                ' This bit alone decides whether indices 17 to 23 are decoded below.
                If TramaBits.Substring(CursorBits + 5, 1) = 1 Then Cadena_Salida &= (vbTab & "Smart Bank DISPONIBLE: SI" & vbCrLf) : Con_Smartbank = True Else Cadena_Salida &= (vbTab & "Smart Bank DISPONIBLE: NO" & vbCrLf)
                ' Offsets 6 and 7 form a two-bit number: "10" gives 2, which prints Carga
                ' finalizada. All four values have a case.
                Dim Estado_Panel_Solar As Integer = BitToInt(TramaBits, CursorBits + 6, 2)
                Select Case Estado_Panel_Solar
                    Case 0  '00 Estado panel solar disable
                        Cadena_Salida &= (vbTab & "Estado panel solar: Disable" & vbCrLf)
                    Case 1   '01 Estado panel solar En carga
                        Cadena_Salida &= (vbTab & "Estado panel solar: En carga" & vbCrLf)
                    Case 2  '10 Estado panel solar carga finalizada
                        Cadena_Salida &= (vbTab & "Estado panel solar: Carga finalizada" & vbCrLf)
                    Case 3  '11 Estado panel solar sin carga
                        Cadena_Salida &= (vbTab & "Estado panel solar: Sin carga" & vbCrLf)
                End Select
                If TramaBits.Substring(CursorBits + 8, 1) = 1 Then Cadena_Salida &= (vbTab & "Estado noche o día forzado por telemando: SI" & vbCrLf) Else Cadena_Salida &= (vbTab & "Estado noche o día forzado por telemando: NO" & vbCrLf)
                If TramaBits.Substring(CursorBits + 9, 1) = 1 Then Cadena_Salida &= (vbTab & "Estado Noche" & vbCrLf) Else Cadena_Salida &= (vbTab & "Estado Día" & vbCrLf)
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                ' When the smartbank is present, the seven fields at indices 17 to 23 are decoded,
                ' moving the cursor by 12+8+12+2+8+5+1 = 48 bits.
                If Con_Smartbank Then
                    'V bateria smartbank
                    Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                    Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) / 100)
                    CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                    .AppendText(Cadena_Salida & vbCrLf)
                    Contador_Bit += 1

                    'Corriente solar Instantanea Smartbank
                    Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                    Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) / 100)
                    CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                    .AppendText(Cadena_Salida & vbCrLf)
                    Contador_Bit += 1

                    'Corriente solar Acumulada/dia Smartbank
                    Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                    Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) / 100)
                    CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                    .AppendText(Cadena_Salida & vbCrLf)
                    Contador_Bit += 1

                    'Estado Smartbank
                    Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                    Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & vbCrLf)
                    ' The whole 2-bit field is read as one number from 0 to 3, using the same
                    ' mapping as the beacon's own panel state.
                    Dim Estado_Panel_Solar_Smartbank As Integer = BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit))
                    Select Case Estado_Panel_Solar_Smartbank
                        Case 0  '00 Estado panel solar disable
                            Cadena_Salida &= (vbTab & "Estado panel solar smarbank: Disable" & vbCrLf)
                        Case 1   '01 Estado panel solar En carga
                            Cadena_Salida &= (vbTab & "Estado panel solar smarbank: En carga" & vbCrLf)
                        Case 2  '10 Estado panel solar carga finalizada
                            Cadena_Salida &= (vbTab & "Estado panel solar smarbank: Carga finalizada" & vbCrLf)
                        Case 3  '11 Estado panel solar sin carga
                            Cadena_Salida &= (vbTab & "Estado panel solar smarbank: Sin carga" & vbCrLf)
                    End Select
                    CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                    .AppendText(Cadena_Salida & vbCrLf)
                    Contador_Bit += 1


                    'Alarmas Smartbank
                    Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                    Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & vbCrLf)
                    ' Reversed like the B360 alarms. All 8 bits of this field are checked.
                    Dim Alarmas_Smartbank As String = StrReverse(TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                    If Alarmas_Smartbank.Substring(0, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma batería baja smartbank: SI" & vbCrLf)
                    If Alarmas_Smartbank.Substring(1, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma panel solar smartbank: SI" & vbCrLf)
                    If Alarmas_Smartbank.Substring(2, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma comunicación periférico2 smartbank: SI" & vbCrLf)
                    If Alarmas_Smartbank.Substring(3, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma entrada externa 1 smartbank: SI" & vbCrLf)
                    If Alarmas_Smartbank.Substring(4, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma entrada externa 2 smartbank: SI" & vbCrLf)
                    If Alarmas_Smartbank.Substring(5, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma entrada externa 3 smartbank: SI" & vbCrLf)
                    If Alarmas_Smartbank.Substring(6, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma RTC smartbank: SI" & vbCrLf)
                    If Alarmas_Smartbank.Substring(7, 1) = 1 Then Cadena_Salida &= (vbTab & "Alarma comunicación B360 smartbank: SI" & vbCrLf)
                    CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                    .AppendText(Cadena_Salida & vbCrLf)
                    Contador_Bit += 1

                    'Información Q comunicaciones Smartbank
                    Dim Q_Txt As String = "NIVEL DE R.O.E: "
                    Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                    Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & Q_Txt & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                    CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                    .AppendText(Cadena_Salida & vbCrLf)
                    Contador_Bit += 1

                    'Información Q comunicaciones Smartbank
                    Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                    ' This reads index 23, a 1-bit field, so the value printed after the prefix is
                    ' 0 or 1.
                    Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & Q_Txt & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                    CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                    .AppendText(Cadena_Salida & vbCrLf)
                    Contador_Bit += 1
                Else
                    ' Without a smartbank, the index jumps from 17 to 24 and the cursor stays put.
                    ' Reservado is therefore read straight after the Estados B360 bits, at offset
                    ' 224, the same place as in the short layout.
                    Contador_Bit += 7
                End If
                'REservado
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit)))
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'ID telemando
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                ' An 8-bit field, so the value ranges from 0 to 255.
                Dim IDD360 As Integer = BitToInt(TramaBits, CursorBits, POS_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & IDD360)
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)
                Contador_Bit += 1

                'Tipo de SBD
                Cadena_Salida = (TEXTO_SBD_IRIDIUM(Contador_Bit))
                Cadena_Salida &= (":  " & TramaBits.Substring(CursorBits, POS_SBD_IRIDIUM(Contador_Bit)) & "  =>  " & vbCrLf)
                ' The 3-bit field holds a 2-bit message type at offsets 0 and 1 and the
                ' parameter-write result at offset 2. All four type values have a case.
                Dim Tipo_SBD As Integer = BitToInt(TramaBits, CursorBits + 0, 2)
                Select Case Tipo_SBD
                    Case 0  '00 Estado 
                        Cadena_Salida &= (vbTab & "Estado: Status" & vbCrLf)
                    Case 1   '01 Estado 
                        Cadena_Salida &= (vbTab & "Estado: Telemando" & vbCrLf)
                    Case 2  '10 Estado 
                        Cadena_Salida &= (vbTab & "Estado: Reservado" & vbCrLf)
                    Case 3  '11 Estado 
                        Cadena_Salida &= (vbTab & "Estado: Desconocido" & vbCrLf)
                End Select
                If TramaBits.Substring(CursorBits + 2, 1) = 1 Then Cadena_Salida &= (vbTab & "Escritura de parámetros OK" & vbCrLf) Else Cadena_Salida &= (vbTab & "Escritura de parámetros Error" & vbCrLf)
                ' After the last field the cursor has moved 288 bits with a smartbank, or 240
                ' without.
                CursorBits += POS_SBD_IRIDIUM(Contador_Bit)
                .AppendText(Cadena_Salida & vbCrLf)

                ' The CRC is printed for comparison, computed over all bytes except the last two.
                ' Hex has no padding here.
                .AppendText("CRC:" & Hex(CalcularCRC8(TramaIn, TramaIn.Length - 2)) & vbCrLf)
                Return True
            End With
        Catch ex As Exception
            ' Any exception in decoding, such as a frame too short for a Substring, returns False.
            ' The log keeps whatever lines were already written.
            Return False
        End Try
    End Function

End Module
