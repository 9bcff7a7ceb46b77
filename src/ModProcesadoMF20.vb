''' <summary>
''' Decodes two fixed-layout binary frames, a status message and a configuration message, into a
''' readable dump in Form1's log text box. Each frame is CRC-checked, turned into one string of bits
''' by ModGeneral.TramaToBits, and printed both as bits and as hex. The bit string is then sliced
''' field by field, using a width array paired index for index with a label array. Both procedures
''' make two passes: a loop that prints every field's raw bits, then a hand-written pass that prints
''' each field again with its value and, for some fields, a unit or a decoded meaning. In both
''' passes a running cursor advances by each field's width, so the order of the array entries must
''' match the order of the fields in the frame.
''' </summary>
Module ModProcesadoMF20


#Region "VARIABLES"

    ''' <summary>
    ''' Campos del datagrama que conforman la salida de datos paquete mensaje
    ''' </summary>
    Public POS_DECODER() As Integer = {8, 8, 14, 8, 4, 8, 31, 28, 27, 6, 7, 15, 1, 10, 12, 14, 12, 12, 12, 12, 8, 5, 5, 16, 10, 16, 8, 3, 8}

    ''' <summary>
    ''' Campos del datagrama que conforman la salida de datos paquete Mensaje
    ''' </summary>
    Public TEXTO_DECODER() As String = {"Cabecera",
                                        "FI",
                                        "Número Estación",
                                        "ID mensaje",
                                        "QoS",
                                        "Numero baliza",
                                        " Fecha UTC",
                                        "Longitud",
                                        "Latitud",
                                        "Satélites",
                                        "QGPS",
                                        "Distancia de borneo",
                                        "Escala de borneo",
                                        "Azimut de Borneo",
                                        "V Bateria destellador",
                                        "Corriente  TOTAL LEDs baliza",
                                        "Corriente LEDs PWM1",
                                        "Corriente LEDs PWM2",
                                        "Corriente LEDs PWM3",
                                        "Corriente LEDs PWM4",
                                        "RITMO DE DESTELLOS",
                                        "Alcance luminoso",
                                        "Cobertura RSSI",
                                        "ALARMAS MF20",
                                        "Estados  MF20",
                                        "Reservado",
                                        "ID telemando ",
                                        "Tipo de telemando",
                                        "CRC 8"}

    ''' <summary>
    ''' Bit widths of the configuration frame's fields, read in order and paired by index with
    ''' TEXTO_DECODER_CNF. The 35 widths add up to 872 bits, which is 109 bytes, the size quoted in
    ''' the short-frame message. The 120, 160 and 64 bit entries are text fields that the detailed
    ''' pass hands to BitToString_8 rather than BitToInt.
    ''' </summary>
    Public POS_DECODER_CNF() As Integer = {8, 8, 14, 120, 8, 120, 160, 64, 7, 7, 7, 7, 7, 7, 8, 5, 5, 8, 10, 10, 2, 1, 2, 1, 28, 27, 14, 160, 5, 13, 1, 1, 2, 17, 8}
    ''' <summary>
    ''' Labels for the configuration frame, one per entry of POS_DECODER_CNF. Both arrays must keep
    ''' the same length and order, because the raw loop takes its bound from this array while
    ''' indexing the widths. A label that appears twice in a row marks a version pair, which the
    ''' detailed pass joins into one major.minor line.
    ''' </summary>
    Public TEXTO_DECODER_CNF() As String = {"Cabecera",
                                            "FI",
                                            "Número Estación",
                                            "Id Estación AtoN",
                                            "Número baliza",
                                            "NOMBRE",
                                            "MODELO PN",
                                            "Serial Number",
                                            "Version de HW",
                                            "Version de HW",
                                            "Version de FW  mp",
                                            "Version de FW  mp",
                                            "Version de FW ms",
                                            "Version de FW ms",
                                            "Color LEDS",
                                            "Alcance Nocturno",
                                            "Alcance diurno",
                                            "Ritmo de destellos",
                                            "Potencia maxima",
                                            "Potencia en uso",
                                            "CFG del GPS   ",
                                            "CFG del BT    ",
                                            "Control ON/OFF",
                                            "Ubicación     ",
                                            "Longitud teorica",
                                            "Latitud teorica",
                                            "Radio borneo limite",
                                            "Modulo de telemando",
                                            "Tension nominal",
                                            "Fecha de fabricacion",
                                            "Modo de trabajo",
                                            "Standby",
                                            "Tipo de alimentacion",
                                            "Fecha de cfg",
                                            "CRC"}
#End Region

    ''' <summary>
    ''' Decodes a status frame into the log and returns True only when the whole detailed pass and
    ''' the CRC printout finish. It returns False, the Boolean default, when the CRC check fails
    ''' after showing a message box, and also when any step throws, because the outer Catch swallows
    ''' the exception. All output goes to Form1.txtLog; the caller gets nothing else back.
    ''' </summary>
    Public Function Procesar_Mensaje_MF20(TramaIn As Byte()) As Boolean

        Try

            ' Output goes straight to the default instance of Form1, so this must run on the
            ' thread that owns that form's controls.
            Dim txtSalida As TextBox = Form1.txtLog

            Dim Trama_Completa_bits As String = ""
            Dim Valor, ValorTelemando As Integer
            Dim TextoSalida As String = ""
            Dim Pos_Cursor As Integer = 0
            Dim Indice_Campo As Integer
            Dim Descripcion_comando As String

            ' Clearing first means the log only shows the latest frame. On a CRC failure the log
            ' stays empty, because the error text is never appended.
            txtSalida.Text = ""
            TextoSalida = ""

            'Check CRC
            If ModGeneral.VerificarCRC8(TramaIn) Then
                ' The CRC is checked before any decoding, so only a passing frame gets the
                ' Checksum Ok line and the dump that follows.
                TextoSalida = "Checksum Ok" & vbCrLf
            Else
                TextoSalida = "Checksum ERROR" & vbCrLf
                MsgBox("Error de checksum. No es posible continuar.")
                Exit Function
            End If
            txtSalida.AppendText(TextoSalida)

            '===================================================================
            'Congelo la trama Pasándola a bits
            '===================================================================
            Trama_Completa_bits = ModGeneral.TramaToBits(TramaIn)

            ' Every later Substring reads from this one bit string, so a field's start is simply
            ' the sum of the widths before it. Printing the length lets a short frame be spotted
            ' before the dump, since the status layout needs 328 bits.
            txtSalida.AppendText("Tam trama: " & Trama_Completa_bits.Length & vbCrLf)
            txtSalida.AppendText("Trama completa: " & vbCrLf & vbCrLf & Trama_Completa_bits & vbCrLf & vbCrLf)

            For Index As Integer = 0 To TramaIn.Length - 1
                ' Each byte is shown as two hex digits. Hex gives no leading zero, so 10 becomes A
                ' and the padding turns it into 0A.
                txtSalida.AppendText(Hex(TramaIn(Index)).PadLeft(2, "0"c) & " ")
            Next
            txtSalida.AppendText(vbCrLf & vbCrLf)

            txtSalida.AppendText("*********************************************************" & vbCrLf)

            Try
                ' Raw pass: each field's bits are printed without conversion, and the cursor moves
                ' on by that field's width. The loop bound comes from TEXTO_DECODER while the
                ' widths come from POS_DECODER, so the two arrays must stay the same length.
                For I_Datos As Integer = 0 To TEXTO_DECODER.Length - 1
                    txtSalida.AppendText(TEXTO_DECODER(I_Datos) & ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(I_Datos)) & vbCrLf)
                    Pos_Cursor += POS_DECODER(I_Datos)
                Next
            Catch ex As Exception
                ' The 29 widths add up to 328 bits, that is 41 bytes, so a shorter frame makes
                ' Substring throw once the cursor passes the end, and the lines already printed
                ' stay in the log. The detailed pass never reads the final 8-bit CRC field, so a
                ' 40-byte frame still decodes fully below, while a shorter one fails there too and
                ' ends in the outer Catch.
                txtSalida.AppendText(vbCrLf & "==>   TAMAÑO INCORRECTO: " & TramaIn.Length & " BYTES < 41)")
            End Try


            txtSalida.AppendText("*********************************************************" & vbCrLf)
            txtSalida.AppendText(vbCrLf & vbCrLf)


            Valor = 0
            Descripcion_comando = ""
            Indice_Campo = 0
            ' The cursor must return to zero because the raw pass left it past the last field. The
            ' detailed pass walks the same layout again from the first bit.
            Pos_Cursor = 0

            ' From here each block follows one pattern: take the label at Indice_Campo, append the
            ' field's raw bits and its value, advance Pos_Cursor by the field's width, write the
            ' line and step to the next index. Leaving out either the cursor step or the index
            ' step would misalign every following field.
            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            ' Only a QoS value of exactly 1 is labelled SI; any other value is shown as NO.
            ' BitToInt runs twice on the same bits, once for the test and once for the printed
            ' number.
            TextoSalida = TEXTO_DECODER(Indice_Campo)
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Descripcion_comando = " NO"
            If Valor = 1 Then Descripcion_comando = " SI"
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & "  =>  " & Descripcion_comando & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            ' The UTC value is left-padded with zeros to ten digits, so 12345 is shown as
            ' 0000012345.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo)).ToString().PadLeft(10, "0"c)
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            Dim ResultadoTextoLongitud As String = ""
            TextoSalida = TEXTO_DECODER(Indice_Campo)
            ' Longitude (28 bits) and latitude (27 bits) both go through BitToPoscion with 4 as
            ' the last argument. The boolean argument is False here and True for latitude, and the
            ' same ResultadoTextoLongitud variable is handed to both calls.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToPoscion(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo), False, ResultadoTextoLongitud, 4)
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToPoscion(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo), True, ResultadoTextoLongitud, 4)
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            ' Satellite count, GPS quality, swing distance and azimuth are printed as plain
            ' numbers, with no scaling or unit.
            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            ' The 1-bit scale field chooses the unit word: 1 prints kilometros and 0 prints
            ' metros. It is decoded after the distance field, so the unit appears on the line
            ' below the distance.
            TextoSalida = TEXTO_DECODER(Indice_Campo)
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Descripcion_comando = " metros"
            If Valor = 1 Then Descripcion_comando = " kilometros"
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & "  =>  " & Descripcion_comando & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            ' The division runs before the concatenation because / binds tighter than &, and / on
            ' integers yields a Double, so a raw 1234 prints as 12.34. The battery voltage and the
            ' five current fields that follow all use this same scaling by 100.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo)) / 100
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo)) / 100
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo)) / 100
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo)) / 100
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo)) / 100
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo)) / 100
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            ' The raw value is printed and then shown again plus one, so a raw 0 is displayed as 0
            ' and then 1.
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo)) + 1
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & "  =>  " & Valor & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            ' The MN suffix is appended to the finished line rather than to TextoSalida, but the
            ' printed result looks the same.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & " MN" & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            ' The 16-bit alarm field is reversed before testing, so position 0 of Alarmas_MF20 is
            ' the field's last bit. Only positions 0 to 13 are checked, which leaves the field's
            ' first two bits without a label. For example, a field ending in 01 puts 1 at position
            ' 0 and reports the photocell alarm.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & vbCrLf
            Dim Alarmas_MF20 As String
            Alarmas_MF20 = StrReverse(Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)))
            ' Each one-character string is converted to a number for the comparison with 1, so 1
            ' adds the alarm line and 0 adds nothing. Several alarms can therefore be listed for
            ' one frame.
            If Alarmas_MF20.Substring(0, 1) = 1 Then TextoSalida &= vbTab & "Alarma de fotocelula  >24h sin ON/OFF" & vbCrLf
            If Alarmas_MF20.Substring(1, 1) = 1 Then TextoSalida &= vbTab & "Alarma de fuera de posición." & vbCrLf
            If Alarmas_MF20.Substring(2, 1) = 1 Then TextoSalida &= vbTab & "Alarma GPS" & vbCrLf
            If Alarmas_MF20.Substring(3, 1) = 1 Then TextoSalida &= vbTab & "Alarma Sobreconsumo de los LEDS" & vbCrLf
            If Alarmas_MF20.Substring(4, 1) = 1 Then TextoSalida &= vbTab & "Alarma Fallo de leds" & vbCrLf
            If Alarmas_MF20.Substring(5, 1) = 1 Then TextoSalida &= vbTab & "Alarma Batería baja" & vbCrLf
            If Alarmas_MF20.Substring(6, 1) = 1 Then TextoSalida &= vbTab & "Alarma Mantenimiento" & vbCrLf
            If Alarmas_MF20.Substring(7, 1) = 1 Then TextoSalida &= vbTab & "Alarma RTC" & vbCrLf
            If Alarmas_MF20.Substring(8, 1) = 1 Then TextoSalida &= vbTab & "Alarma Micro Vigilante." & vbCrLf
            If Alarmas_MF20.Substring(9, 1) = 1 Then TextoSalida &= vbTab & "Alarma bluetooth" & vbCrLf
            If Alarmas_MF20.Substring(10, 1) = 1 Then TextoSalida &= vbTab & "Alarma modulo control remoto" & vbCrLf
            If Alarmas_MF20.Substring(11, 1) = 1 Then TextoSalida &= vbTab & "Alarma impacto leve" & vbCrLf
            If Alarmas_MF20.Substring(12, 1) = 1 Then TextoSalida &= vbTab & "Alarma impacto grave" & vbCrLf
            If Alarmas_MF20.Substring(13, 1) = 1 Then TextoSalida &= vbTab & "Alarma de ritmo de destello" & vbCrLf

            ' The cursor moves only after all the per-bit checks, because those checks read
            ' relative to the field's start.
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            ' Unlike the alarms, the state bits are read in frame order, with offset 0 as the
            ' first bit of this 10-bit field. Every bit prints a line whichever value it holds, so
            ' this block always adds ten lines.
            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & vbCrLf

            ' Offsets 0 to 2 hold the remote-control module's external inputs 3, 2 and 1, in that
            ' descending order. Offsets 3 and 4 hold the unit's own inputs 2 and 1.
            If Trama_Completa_bits.Substring(Pos_Cursor + 0, 1) = 1 Then
                TextoSalida &= vbTab & " Entrada externa 3 Modulo control remoto: SI" & vbCrLf
            Else
                TextoSalida &= vbTab & " Entrada externa 3 Modulo control remoto: NO" & vbCrLf
            End If
            If Trama_Completa_bits.Substring(Pos_Cursor + 1, 1) = 1 Then
                TextoSalida &= vbTab & " Entrada externa 2 Modulo control remoto: SI" & vbCrLf
            Else
                TextoSalida &= vbTab & " Entrada externa 2 Modulo control remoto: NO" & vbCrLf
            End If
            If Trama_Completa_bits.Substring(Pos_Cursor + 2, 1) = 1 Then
                TextoSalida &= vbTab & " Entrada externa 1 Modulo control remoto: SI" & vbCrLf
            Else
                TextoSalida &= vbTab & " Entrada externa 1 Modulo control remoto: NO" & vbCrLf
            End If

            If Trama_Completa_bits.Substring(Pos_Cursor + 3, 1) = 1 Then
                TextoSalida &= vbTab & "Entrada externa 2 MF20: SI" & vbCrLf
            Else
                TextoSalida &= vbTab & "Entrada externa 2 MF20: NO" & vbCrLf
            End If
            If Trama_Completa_bits.Substring(Pos_Cursor + 4, 1) = 1 Then
                TextoSalida &= vbTab & "Entrada externa 1 MF20: SI" & vbCrLf
            Else
                TextoSalida &= vbTab & "Entrada externa 1 MF20: NO" & vbCrLf
            End If

            ' Offsets 5 to 7 are mode flags and offsets 8 to 9 describe day and night. For the
            ' last bit, 1 means night and 0 means day.
            If Trama_Completa_bits.Substring(Pos_Cursor + 5, 1) = 1 Then
                TextoSalida &= vbTab & "Modo 24 horas: Enable" & vbCrLf
            Else
                TextoSalida &= vbTab & "Modo 24 horas: Disable" & vbCrLf
            End If
            If Trama_Completa_bits.Substring(Pos_Cursor + 6, 1) = 1 Then
                TextoSalida &= vbTab & "Modo standby: Enable" & vbCrLf
            Else
                TextoSalida &= vbTab & "Modo standby: Disable" & vbCrLf
            End If

            If Trama_Completa_bits.Substring(Pos_Cursor + 7, 1) = 1 Then
                TextoSalida &= vbTab & "Modo funcionamiento: Telemando" & vbCrLf
            Else
                TextoSalida &= vbTab & "Modo funcionamiento: Monitorización" & vbCrLf
            End If

            If Trama_Completa_bits.Substring(Pos_Cursor + 8, 1) = 1 Then
                TextoSalida &= vbTab & "Estado noche o día forzado por telemando: SI" & vbCrLf
            Else
                TextoSalida &= vbTab & "Estado noche o día forzado por telemando: NO" & vbCrLf
            End If

            If Trama_Completa_bits.Substring(Pos_Cursor + 9, 1) = 1 Then
                TextoSalida &= vbTab & "Estado Noche" & vbCrLf
            Else
                TextoSalida &= vbTab & "Estado Día" & vbCrLf
            End If


            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            ' The reserved field is printed as bits and number with no interpretation.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER(Indice_Campo)
            ' The command ID is decoded into ValorTelemando and printed as a plain number.
            ValorTelemando = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & ValorTelemando
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER(Indice_Campo)) & "  =>  " & vbCrLf
            ' The 3-bit command-type field is split. Its first two bits are read as Valor and
            ' matched against 0 to 3, and its third bit reports whether the parameter write
            ' succeeded.
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor + 0, 2)
            Select Case Valor
                Case 0
                    TextoSalida &= vbTab & "Estado: Status" & vbCrLf
                Case 1
                    TextoSalida &= vbTab & "Estado: Telemando" & vbCrLf
                Case 2
                    TextoSalida &= vbTab & "Estado: Reservado" & vbCrLf
                Case 3
                    TextoSalida &= vbTab & "Estado: Desconocido" & vbCrLf
            End Select

            If Trama_Completa_bits.Substring(Pos_Cursor + 2, 1) = 1 Then
                TextoSalida &= vbTab & "Escritura de parámetros OK" & vbCrLf
            Else
                TextoSalida &= vbTab & "Escritura de parámetros Error" & vbCrLf
            End If

            ' The cursor advances but Indice_Campo does not, and the 8-bit CRC field at the end of
            ' the layout gets no decoded line; only the raw pass printed its bits.
            Pos_Cursor += POS_DECODER(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)


            ' A CRC is computed from the frame and printed in hex, with the frame length minus two
            ' as the second argument, for example 39 for a 41-byte frame. This printout does not
            ' affect the return value.
            txtSalida.AppendText("CRC:" & Hex(ModGeneral.CalcularCRC8(TramaIn, TramaIn.Length - 2)) & vbCrLf)

            Return True
        Catch ex As Exception

            ' Any exception in the detailed pass ends up here, such as Substring running past the
            ' end of a short frame. The lines written so far stay in the log.
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Decodes a configuration frame in the same sequence as the status decoder: CRC check, bit
    ''' string, raw dump, then a detailed pass with labels, units and decoded choices. It returns
    ''' True only when the detailed pass and the CRC printout finish without an exception. A failed
    ''' CRC returns False after a message box and leaves the log empty.
    ''' </summary>
    Public Function Procesar_Mensaje_MF20_CNF(TramaIn As Byte()) As Boolean

        Try

            Dim txtSalida As TextBox = Form1.txtLog

            Dim Trama_Completa_bits As String = ""
            Dim Valor As Integer
            Dim TextoSalida As String = ""
            Dim Pos_Cursor As Integer = 0
            Dim Indice_Campo As Integer
            Dim Descripcion_comando As String
            ' ValorHex1 and ValorHex2 carry the two parts of each version pair across two
            ' consecutive fields.
            Dim ValorHex1, ValorHex2 As Integer

            txtSalida.Text = ""
            TextoSalida = ""

            'Check CRC
            If ModGeneral.VerificarCRC8(TramaIn) Then
                TextoSalida = "Checksum Ok" & vbCrLf
            Else
                TextoSalida = "Checksum ERROR" & vbCrLf
                MsgBox("Error de checksum. No es posible continuar.")
                Exit Function
            End If
            txtSalida.AppendText(TextoSalida)

            '===================================================================
            'Congelo la trama Pasándola a bits
            '===================================================================
            Trama_Completa_bits = ModGeneral.TramaToBits(TramaIn)

            txtSalida.AppendText("Tam trama: " & Trama_Completa_bits.Length & vbCrLf)
            txtSalida.AppendText("Trama completa: " & vbCrLf & vbCrLf & Trama_Completa_bits & vbCrLf & vbCrLf)

            For Index As Integer = 0 To TramaIn.Length - 1
                txtSalida.AppendText(Hex(TramaIn(Index)).PadLeft(2, "0"c) & " ")
            Next
            txtSalida.AppendText(vbCrLf & vbCrLf)

            txtSalida.AppendText("*********************************************************" & vbCrLf)

            Try
                ' Raw pass over the configuration layout. As with the status frame, the cursor
                ' walks POS_DECODER_CNF while the loop bound comes from TEXTO_DECODER_CNF.
                For I_Datos As Integer = 0 To TEXTO_DECODER_CNF.Length - 1
                    txtSalida.AppendText(TEXTO_DECODER_CNF(I_Datos) & ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(I_Datos)) & vbCrLf)
                    Pos_Cursor += POS_DECODER_CNF(I_Datos)
                Next
            Catch ex As Exception
                ' The widths total 872 bits, so any frame under 109 bytes makes Substring throw
                ' inside the loop, and the fields printed before the throw remain. The detailed
                ' pass stops 8 bits earlier, before the CRC field, so a 108-byte frame can still
                ' decode fully below.
                txtSalida.AppendText(vbCrLf & "==>   TAMAÑO INCORRECTO: " & TramaIn.Length & " BYTES < 109)")
            End Try


            txtSalida.AppendText("*********************************************************" & vbCrLf)
            txtSalida.AppendText(vbCrLf & vbCrLf)


            Valor = 0
            Descripcion_comando = ""
            Indice_Campo = 0
            ' Reset so the detailed pass starts again at the first bit.
            Pos_Cursor = 0

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' The 120-bit station ID is turned into text by BitToString_8 instead of a number, and
            ' the extra blank line sets it apart in the log. The name, model, serial number,
            ' remote-control module and LED colour fields use the same call.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToString_8(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            txtSalida.AppendText(vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToString_8(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            txtSalida.AppendText(vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToString_8(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            txtSalida.AppendText(vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToString_8(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            txtSalida.AppendText(vbCrLf)
            Indice_Campo += 1

            ' Version fields come in pairs of 7-bit values. The first part is written on its own
            ' line; TextoSalida is then extended rather than reset, so the next line repeats it
            ' before adding the second part and a combined text with the second part padded to two
            ' digits. For example, 1 and 5 print as 1.05, and 2 and 17 as 2.17.
            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ValorHex1 = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ValorHex1
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            ValorHex2 = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= "." & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ValorHex2 & "   ====>  " & ValorHex1 & "." & ValorHex2.ToString.PadLeft(2, "0"c)
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)

            txtSalida.AppendText(TextoSalida & vbCrLf)


            ' Indice_Campo must move past both halves of the pair so the next block starts at the
            ' firmware label.
            Indice_Campo += 1

            ' The first firmware version pair uses the same split-and-join steps as the hardware
            ' pair above.
            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ValorHex1 = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ValorHex1
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            ValorHex2 = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= "." & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ValorHex2 & "   ====>  " & ValorHex1 & "." & ValorHex2.ToString.PadLeft(2, "0"c)
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)

            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            ' The second firmware version pair uses the same steps, which leaves Indice_Campo on
            ' the LED colour field.
            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ValorHex1 = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ValorHex1
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            ValorHex2 = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= "." & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ValorHex2 & "   ====>  " & ValorHex1 & "." & ValorHex2.ToString.PadLeft(2, "0"c)
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)

            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToString_8(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' Night and day range are printed as numbers with an MN suffix inside the line.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & " MN"
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & " MN"
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' As in the status frame, the flash-rhythm value is printed raw and then shown plus
            ' one, so a raw 9 appears as 9 and then 10.
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) + 1
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & "  =>  " & Valor & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' Both power fields are printed as whole numbers with a W suffix and no scaling.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "W"
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "W"
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' The 2-bit GPS setting maps 0, 1 and 2 to text, while 3 matches no Case and leaves
            ' only the raw number. The Bluetooth, on/off control, location, work mode, standby and
            ' power-type blocks below follow the same rule: a value without a Case adds no text.
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & Valor
            Select Case Valor
                Case 0
                    TextoSalida &= vbTab & " =>  Estado GPS: OFF"
                Case 1
                    TextoSalida &= vbTab & " =>  Estado GPS: Sincro"
                Case 2
                    TextoSalida &= vbTab & " =>  Estado GPS: Monitorización"
            End Select
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & Valor
            Select Case Valor
                Case 0
                    TextoSalida &= vbTab & " =>  Estado BT: OFF"
                Case 1
                    TextoSalida &= vbTab & " =>  Estado BT: Activado"
            End Select
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & Valor
            Select Case Valor
                Case 0
                    TextoSalida &= vbTab & "=>  FOTO"
                Case 1
                    TextoSalida &= vbTab & "=>  ASTRO"
                Case 2
                    TextoSalida &= vbTab & "=>  RELOJ"
            End Select
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & Valor
            Select Case Valor
                Case 0
                    TextoSalida &= vbTab & "=>  TIERRA"
                Case 1
                    TextoSalida &= vbTab & "=>  BOYA"

            End Select
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            Dim ResultadoTextoLongitud As String = ""
            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' Theoretical longitude and latitude use the same BitToPoscion arguments as the status
            ' frame's position fields: False for the 28-bit field, True for the 27-bit one, and 4
            ' as the last argument.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToPoscion(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo), False, ResultadoTextoLongitud, 4)
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToPoscion(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo), True, ResultadoTextoLongitud, 4)
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' The swing-radius limit is a 14-bit number printed without a unit.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToString_8(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            txtSalida.AppendText(vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' Nominal voltage is matched against the literal values 5, 12 and 24 rather than
            ' against an index. Any other value of this 5-bit field shows only the number.
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & Valor
            Select Case Valor
                Case 5
                    TextoSalida &= vbTab & ": USB"
                Case 12
                    TextoSalida &= vbTab & ": 12 V"
                Case 24
                    TextoSalida &= vbTab & ": 24 V"
            End Select
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            ' The 13-bit manufacturing date is shown only as its raw number, unlike the
            ' configuration date below.
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":      " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & Valor
            Select Case Valor
                Case 0
                    TextoSalida &= vbTab & "=>  NOCHE"
                Case 1
                    TextoSalida &= vbTab & "=>  24h"
            End Select
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1

            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":      " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & Valor
            Select Case Valor
                Case 0
                    TextoSalida &= vbTab & "=>  Standby: OFF"
                Case 1
                    TextoSalida &= vbTab & "=>  Standby: ON"
            End Select
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            Valor = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo))
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & Valor
            Select Case Valor
                Case 0
                    TextoSalida &= vbTab & ": SOLAR"
                Case 1
                    TextoSalida &= vbTab & ": AC"
                Case 2
                    TextoSalida &= vbTab & ": Hibrida"
            End Select
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            Indice_Campo += 1


            TextoSalida = TEXTO_DECODER_CNF(Indice_Campo)
            Dim Fechavar As String
            ' The 17-bit configuration date becomes a six-digit string with leading zeros, and its
            ' digit pairs are then reordered as third-fourth, first-second and fifth-sixth with
            ' slashes between. For example, 123456 becomes 34/12/56, and 4567, padded to 004567,
            ' becomes 45/00/67.
            Fechavar = ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo)).ToString().PadLeft(6, "0"c)
            Dim FechaSalida As String
            FechaSalida = Mid(Fechavar, 3, 2) & "/" & Mid(Fechavar, 1, 2) & "/" & Mid(Fechavar, 5, 2)
            TextoSalida &= ":  " & Trama_Completa_bits.Substring(Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & ModGeneral.BitToInt(Trama_Completa_bits, Pos_Cursor, POS_DECODER_CNF(Indice_Campo)) & "  =>  " & FechaSalida
            Pos_Cursor += POS_DECODER_CNF(Indice_Campo)
            txtSalida.AppendText(TextoSalida & vbCrLf)
            ' The cursor now sits at the start of the 8-bit CRC field, which this pass does not
            ' decode.
            Indice_Campo += 1


            ' Printed for comparison only, with the frame length minus two as the second argument,
            ' so 107 for a 109-byte frame. The result does not change the return value.
            txtSalida.AppendText("CRC:" & Hex(ModGeneral.CalcularCRC8(TramaIn, TramaIn.Length - 2)) & vbCrLf)

            Return True
        Catch ex As Exception

            ' Any exception during decoding lands here and turns into False, and the lines already
            ' written to the log stay there.
            Return False
        End Try
    End Function
End Module
