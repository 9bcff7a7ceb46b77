' Decodes beacon messages that arrive as a raw .sbd file, a .txt file of hex digits, or hex text
' pasted into txtMensajeIn, and reports the result in txtLog and lblTipoMensaje. The import
' button, drag-and-drop and text edits all end in Procesar_Por_TipoMensaje. It first turns the
' input into a byte array and scans it for "#360"/"@360" configuration frames. Otherwise it sends
' the array to a processor chosen by its first byte. The frame scanner and verifier share
' mvarCabeceraTrama, so Comprobar_Mensaje_Config_B360 must set that header before any frame is
' filtered.
Imports System.IO
Imports System.Text
Imports System.Math
Public Class Form1
    ''' <summary>
    ''' Values 0 and 1 are the same command codes that Comprobar_Mensaje_Config_B360 reads from byte
    ''' 5 of each frame to tell a read from a write.
    ''' </summary>
    Public Enum COMANDO As Integer
        LECTURA = 0
        ESCRITURA = 1
        TELEMADOS = 2
    End Enum
    Public CTE_VERSION = "0.4"
    Private pos As Point
    Public mvarCabeceraTrama As String = ""

    '============================================
    '===        Informacion del SMARTCOM      ===
    '============================================
    '************************
    '   DIRECCIONES MEMORIA B360
    '************************
    Public Const DIRECCION_MEMORIA_PRO_PANELES As Integer = 0
    ''' <summary>
    ''' These start addresses are matched against the 24-bit address in bytes 7 to 9 of each
    ''' configuration frame, so the log can name the section being read or written.
    ''' </summary>
    Public Const DIRECCION_MEMORIA_INFO_NOMBRE_BALIZA_C0 As Integer = 230
    Public Const DIRECCION_MEMORIA_FOTOCELULA_MODO_FUNCIONAMIENTO As Integer = 81
    Public Const DIRECCION_MEMORIA_COM_BT_ENABLE As Integer = 101
    Public Const DIRECCION_MEMORIA_GPS_ENABLE As Integer = 151
    Public Const DIRECCION_MEMORIA_RITMOS_ALCANCE As Integer = 179
    Public Const DIRECCION_MEMORIA_POWER_POWERBANK_TIPO As Integer = 198
    Public Const DIRECCION_MEMORIA_IRIDIUM_HARDWARE As Integer = 19341

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Me.Text = "Decoder general v" & CTE_VERSION
        ' Dropping needs AllowDrop on both boxes, together with the DragEnter and DragDrop
        ' handlers that serve both of them.
        Me.txtLog.AllowDrop = True
        txtMensajeIn.AllowDrop = True

    End Sub

    Private Sub BtnImportar_Click(sender As Object, e As EventArgs) Handles btnImportar.Click

        Try

            'limpiamos el boton para preparar la siguiente vez
            Me.txtLog.Text = ""

            Dim openFileDialog1 As New OpenFileDialog()

            openFileDialog1.InitialDirectory = "c:\\"
            openFileDialog1.Filter = "sbd files (*.sbd)|*.sbd|txt files (*.txt)|*.txt|All files (*.*)|*.*"
            openFileDialog1.FilterIndex = 1
            openFileDialog1.RestoreDirectory = True

            ' A cancelled dialog does nothing further, but txtLog has already been cleared above.
            If openFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

                'cargamos el fichero con el nombre obtenido previamente
                Dim ArchivoCompleto As String = openFileDialog1.FileName

                Procesar_Por_TipoMensaje(ArchivoCompleto)

            End If

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical)

        End Try


    End Sub


    ''' <summary>
    ''' Returns the first byte of the frame as text through BitToInt over bits 0 to 7, and the
    ''' caller compares it with string Case labels. If anything throws, it returns an empty string,
    ''' which matches no Case, so no processor runs.
    ''' </summary>
    Private Function Extraer_Tipo_Mensaje_Segun_Cabecera(ByVal TramaIn() As Byte, ByRef FIout As Integer) As String

        Try

            'limpiamos el boton para preparar la siguiente vez
            Me.txtLog.Text = ""

            Dim PrimerByte As String = ""
            Dim CadenaTodaTramaBits As String = TramaToBits(TramaIn)

            PrimerByte = BitToInt(CadenaTodaTramaBits, 0, 8)

            ' Only frames whose first byte gives "20" read a subtype from the second byte. For
            ' every other type FIout is left as the caller set it, which is 0.
            If PrimerByte = "20" Then

                FIout = BitToInt(CadenaTodaTramaBits, 8, 8)

            End If

            Return PrimerByte

        Catch ex As Exception

            Return ""

        End Try

    End Function

    Private Sub txtLog_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtLog.DragEnter, txtMensajeIn.DragEnter

        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                ' Other kinds of dragged data leave the effect at None, so they cannot be dropped.
                e.Effect = DragDropEffects.All
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtLog_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtLog.DragDrop, txtMensajeIn.DragDrop
        Try

            If e.Data.GetDataPresent(DataFormats.FileDrop) Then

                'limpiamos el boton para preparar la siguiente vez
                Me.txtLog.Text = ""

                ' Only the first of several dropped files is processed. Exceptions in this handler
                ' are swallowed with no message.
                Dim ArchivoCompleto As String = e.Data.GetData(DataFormats.FileDrop)(0)

                ' This check exists only for drops; the open dialog's "All files" filter can still
                ' pass other extensions, which leave bArray as Nothing in
                ' Procesar_Por_TipoMensaje.
                If UCase(IO.Path.GetExtension(ArchivoCompleto)) <> ".SBD" And UCase(IO.Path.GetExtension(ArchivoCompleto)) <> ".TXT" Then
                    MsgBox("Este fichero no tiene la extensión correcta.", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If

                Procesar_Por_TipoMensaje(ArchivoCompleto)

            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub Procesar_Por_TipoMensaje(Optional ByVal RutaIn As String = "")


        Try

            Dim bArray() As Byte = Nothing
            Dim extension As String = ""
            Dim TextoLimpio As String = ""

            ' An empty path means the call came from a text edit, so the pasted text is decoded as
            ' hex.
            If RutaIn = "" Then
                extension = ".TXT"
            Else
                extension = UCase(IO.Path.GetExtension(RutaIn))
            End If


            If extension = ".SBD" Then

                bArray = File.ReadAllBytes(RutaIn)

                Me.lblTipoMensaje.Text = "IRIDIUM: SBD"

            ElseIf extension = ".TXT" Then

                If RutaIn = "" Then
                    TextoLimpio = txtMensajeIn.Text
                Else
                    TextoLimpio = File.ReadAllText(RutaIn)
                End If

                TextoLimpio = EliminarCabecera_SiEsNecesario(TextoLimpio).Trim

                ' Two hex characters make one byte. For example, "0A1F" has length 4, so bArray
                ' gets indexes 0 to 1 and receives &H0A and &H1F. A character that is not a hex
                ' digit makes CInt throw, and the Catch below shows it in a MsgBox.
                ReDim bArray(CInt(TextoLimpio.Trim.Length / 2) - 1)

                Dim cont As Integer = 0

                For i = 0 To TextoLimpio.Length - 1 Step 2

                    bArray(cont) = CInt("&H" & TextoLimpio.Substring(i, 2))
                    cont += 1

                Next
            End If


            Dim res As Boolean = False


            'comprobamos que el fichero es el contenedor de configuraciones de la 360...
            If Not IsNothing(bArray) Then

                ' A True result means the data held a configuration header and has already been
                ' logged, so type dispatch and the success or error line are skipped. If the check
                ' throws, it returns False and dispatch runs anyway.
                If Not Comprobar_Mensaje_Config_B360(bArray) Then

                    'ahora hay que mirar de que tipo es...

                    Dim UnoCeroParaElMF20 As Integer = 0
                    Dim tipoMensaje As String = Extraer_Tipo_Mensaje_Segun_Cabecera(bArray, UnoCeroParaElMF20)

                    Select Case tipoMensaje
                        Case "36"

                            res = Procesar_Mensaje_IRIDIUM(bArray)

                        Case "38"
                            'mensaje Coordinador

                            res = Procesar_Mensaje_IRIDIUM(bArray)
                            lblTipoMensaje.Text = "Coordinador"

                        Case "20"

                            ' The MF20 subtype is the second byte: 1 selects status, 2 selects
                            ' configuration, and any other value is decoded as status.
                            If UnoCeroParaElMF20 = 1 Then
                                res = Procesar_Mensaje_MF20(bArray)
                                lblTipoMensaje.Text = "MF20 ESTADO"
                            ElseIf UnoCeroParaElMF20 = 2 Then
                                res = Procesar_Mensaje_MF20_CNF(bArray)
                                lblTipoMensaje.Text = "MF20 CFG"
                            Else
                                'si no tiene el motorola lo importamos como si tuviera...
                                res = Procesar_Mensaje_MF20(bArray)
                                lblTipoMensaje.Text = "MF20 ¿?"
                            End If


                        Case "37"
                            res = Procesar_Mensaje_SIAMESAS(bArray)
                            ' When the text had a CMGR header, EliminarCabecera_SiEsNecesario has
                            ' already set the label to "RADIO: ...", and this relabels that prefix
                            ' for this message type.
                            Me.lblTipoMensaje.Text = Me.lblTipoMensaje.Text.Replace("RADIO: ", "SIAMESAS: ")

                    End Select

                    If res Then
                        txtLog.AppendText(vbCrLf & "Fichero leído y procesado con éxito." & vbCrLf)
                    Else
                        txtLog.AppendText(vbCrLf & "Ha ocurrido un error importando el fichero sbd!!" & vbCrLf)
                    End If

                End If

            Else
                ' Reached when the extension is neither .SBD nor .TXT, because bArray is still
                ' Nothing.
                txtLog.AppendText(vbCrLf & "Ha ocurrido un error importando el fichero sbd!!!" & vbCrLf)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Function EliminarCabecera_SiEsNecesario(ByVal TextoIn) As String

        Try
            ' The first replace turns "da+CMGR" into "CMGR" before the general "da" replace runs,
            ' so that occurrence becomes no line break.
            TextoIn = TextoIn.replace("da+CMGR", "CMGR")
            TextoIn = TextoIn.replace("da", vbCrLf)

            Dim primeralinea As String = ""
            Dim segunditaLinea As String = ""

            If InStr(TextoIn, "CMGR") > 0 And InStr(TextoIn, vbCrLf) > 0 Then

                Me.lblTipoMensaje.Text = "RADIO: "
                primeralinea = Split(TextoIn, vbCrLf)(0)
                segunditaLinea = Split(TextoIn, vbCrLf)(1)


                ' Fields are read by splitting on double quotes. For example, +CMGR:
                ' "A","B","","C" splits into 9 pieces, with piece 3 = B (shown as Baliza) and
                ' piece 7 = C (shown as Fecha). Headers with fewer than 8 pieces keep only "RADIO:
                ' ".
                Dim DatoBaliza() As String = Split(primeralinea, """")
                If DatoBaliza.Length >= 8 Then
                    Me.lblTipoMensaje.Text = Me.lblTipoMensaje.Text & " Baliza: " & DatoBaliza(3) & " Fecha: " & DatoBaliza(7)
                End If
            Else
                ' Without that header the whole text is taken as the payload.
                segunditaLinea = TextoIn
                Me.lblTipoMensaje.Text = "IRIDIUM: SMS"
            End If

            Return segunditaLinea

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Sub EsHexadecimal(ByVal TextoIn As String)

        Try

            For i = 0 To TextoIn.Length - 1

            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saca el trozo de trama que vale buscada de la respuesta
    ''' </summary>
    ''' <param name="tramaRespuesta"></param>
    ''' <returns></returns>
    Public Function FiltrarInicioTrama_VerificarTrama(ByRef tramaRespuesta() As Byte, ByRef VerificacionOk As Boolean) As Byte()

        Try
            VerificacionOk = False

            ' InStr is 1-based, and only a header at position 1 (the very start of the buffer) is
            ' processed. Any other position falls through, and the function returns Nothing, which
            ' the caller tests with IsNothing.
            Dim pos As Integer = InStr(ASCIIEncoding.ASCII.GetString(tramaRespuesta), mvarCabeceraTrama)
            Dim Tam As Integer = 0
            Dim trama() As Byte


            If pos > 0 Then

                If pos = 1 Then


                    ' Byte 4 holds the total frame length, and the CRC check counts the last two
                    ' bytes of that length as the checksum.
                    Tam = tramaRespuesta(4)


                    If Tam <= tramaRespuesta.Length Then

                        'Redimensionamos la Trama al tamaño correcto
                        ReDim trama(0 To Tam - 1)
                        Array.Copy(tramaRespuesta, 0, trama, 0, Tam)

                        If Verificar_Trama(trama) Then

                            'la trama está bien... (verificamos el crc) 
                            'ahora sacamos lo que tengamos por detrás de la trama que hemos cogido
                            VerificacionOk = True

                            'recogemos el resto de la trama...

                            Dim tramaFinal(0 To (tramaRespuesta.Length - Tam)) As Byte
                            ' After a verified frame, the bytes from index Tam onward replace the
                            ' caller's buffer through ByRef. The next call then starts at the
                            ' following frame.
                            Array.Copy(tramaRespuesta, Tam, tramaFinal, 0, (tramaRespuesta.Length - Tam))


                            'entiendo que le pasamos una trama con este trozo anterior...
                            ReDim tramaRespuesta(0 To tramaRespuesta.Length - Tam)
                            Array.Copy(tramaFinal, 0, tramaRespuesta, 0, tramaFinal.Length)

                            Return trama

                        Else
                            'la trama la dejamos sin el trozo de trama OK...
                            ReDim trama(0 To (tramaRespuesta.Length - Tam))

                            ' A frame that fails the check is not removed from tramaRespuesta, so
                            ' VerificacionOk stays False and repeated calls see the same buffer.
                            Array.Copy(tramaRespuesta, Tam, trama, 0, (tramaRespuesta.Length - Tam))

                            Return trama

                        End If

                    Else
                        ' A declared length longer than the buffer returns the input unchanged
                        ' with VerificacionOk False.
                        Return tramaRespuesta
                    End If

                End If

            End If

        Catch ex As Exception
            Return tramaRespuesta
        End Try


    End Function

    ''' <summary>
    ''' Verifica que la trama es del tipo esperado
    ''' </summary>
    ''' <param name="respuesta"></param>
    ''' <returns></returns>
    Private Function Verificar_Trama(respuesta() As Byte) As Boolean

        Try
            If respuesta.Length > 3 Then

                ' Byte 0 must equal the first character of the current header ('#' or '@'). Bytes
                ' 1 to 3 must be the ASCII codes of "3", "6" and "0". Only then is the CRC
                ' checked.
                If respuesta(0) = Asc(mvarCabeceraTrama.Substring(0, 1)) And respuesta(1) = &H33 And respuesta(2) = &H36 And respuesta(3) = &H30 Then

                    If VerificarCRC16(respuesta) Then
                        Return True
                    End If

                End If

            End If

            Return False

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Computes the CRC-16 with the reflected polynomial &amp;HA001 and start value &amp;HFFFF over
    ''' bytes 0 to limite inclusive. When AddCRC_Trama is set and the array has more than 3 bytes,
    ''' it writes the result into the last two bytes, high byte first.
    ''' </summary>
    Public Function CalcularCRC16(ByRef trama() As Byte, ByVal limite As Integer, ByVal AddCRC_Trama As Boolean) As UInt16

        Try

            If trama.Length < limite Then
                ' If limite is beyond the array, it is clamped so the loop covers the whole array.
                limite = trama.Length - 1
            End If

            Dim crc As Long = &HFFFF
            Dim flag As Long

            For i = 0 To limite
                crc = crc Xor trama(i)
                For ncontloop = 0 To 7

                    flag = crc And 1
                    ' The low bit is cleared before dividing, so the division by 2 is exact.
                    ' Together with the 15-bit mask, this is a logical right shift by one.
                    crc = (crc And &HFFFE) / &H2
                    crc = crc And &H7FFF
                    If (flag > 0) Then
                        crc = crc Xor &HA001
                    End If

                Next ncontloop

            Next i

            If AddCRC_Trama Then
                If trama.Length > 3 Then
                    Dim ByteAlto As Byte = CByte(crc \ 256)
                    Dim ByteBajo As Byte = CByte(crc Mod 256)

                    trama(trama.Length - 2) = ByteAlto
                    trama(trama.Length - 1) = ByteBajo
                End If
            End If

            Return crc

        Catch ex As Exception
            Console.WriteLine("Fallo CRC: " & ex.Message)
            Return 0
        End Try

    End Function


    Public Function VerificarCRC16(ByVal trama() As Byte) As Boolean

        Try

            ' limite = Length - 3 covers every byte except the last two. For a 13-byte frame, that
            ' is bytes 0 to 10, compared with bytes 11 (high) and 12 (low).
            Dim crc_Calculado As UInt16 = CalcularCRC16(trama, trama.Length - 3, False)
            Dim crc_Trama As UInt16 = (trama(trama.Length - 2) * 256) + trama(trama.Length - 1)

            If crc_Calculado = crc_Trama Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Console.WriteLine("VerificarCRC16: " & ex.Message)
            Return False
        End Try

    End Function


    Private Function Comprobar_Mensaje_Config_B360(ByVal TramaIn() As Byte) As Boolean

        Try

            Dim rtx As String = ASCIIEncoding.ASCII.GetString(TramaIn)


            ' Data with neither header returns False, so the caller goes on to type dispatch.
            If InStr(rtx, "#360") = 0 And InStr(rtx, "@360") = 0 Then
                Return False
            End If

            Dim mens As String = ""

            '====================================
            ' INI Buscamos el terminador inical #360

            mvarCabeceraTrama = ""

            If InStr(rtx, "#360") > 0 Then
                mvarCabeceraTrama = "#360"
                mens = "SBD  <==  B360   (Respuesta de la 360)" & vbCrLf & vbCrLf
            End If

            ' If both headers appear, "@360" wins because it is checked last.
            If InStr(rtx, "@360") > 0 Then
                mvarCabeceraTrama = "@360"
                mens = "SBD  ==>  B360   (Petición a la 360)" & vbCrLf & vbCrLf
            End If

            ' FIN Buscamos el terminador inical #360
            '====================================

            If mvarCabeceraTrama <> "" Then

                Dim Contador As Integer = 0

                Dim tramaInicio() As Byte = New Byte(-1) {}
                Dim VerificacionOK As Boolean = False

                ' Reads at most 20 frames. The loop always runs 20 times, and calls that return
                ' nothing, a short frame or a frame that fails the check just add nothing.
                While Contador < 20

                    ' TramaIn is passed ByRef to the filter, so each verified frame is cut off the
                    ' local parameter. The caller's bArray still points to the full original
                    ' array.
                    tramaInicio = FiltrarInicioTrama_VerificarTrama(TramaIn, VerificacionOK)

                    If VerificacionOK And Not IsNothing(tramaInicio) Then

                        ' Frames shorter than 13 bytes are verified but not described.
                        If tramaInicio.Length >= 13 Then

                            'cogemos todas las lecturas que nos llegan y con eso vemos cuales ha leido...
                            Dim Escritura As Integer = tramaInicio(5)
                            ' The address is big-endian over bytes 7 to 9. For example, 0, &H4B,
                            ' &H8D gives 75 * 256 + 141 = 19341, which the log reports as
                            ' "360-Iridium".
                            Dim DireccionMemoria As Integer = (tramaInicio(7) * 65536) + (tramaInicio(8) * 256) + tramaInicio(9)


                            If Escritura = 0 Then
                                mens &= "  - Comando: Lectura - "
                            ElseIf Escritura = 1 Then
                                mens &= "  - Comando: Escritura - "
                            Else
                                mens &= "  - Comando: Desconocido - "
                            End If


                            Select Case DireccionMemoria
                                Case DIRECCION_MEMORIA_PRO_PANELES
                                    mens &= "360-Pro" & vbCrLf

                                Case DIRECCION_MEMORIA_INFO_NOMBRE_BALIZA_C0
                                    mens &= "360-Información" & vbCrLf

                                Case DIRECCION_MEMORIA_FOTOCELULA_MODO_FUNCIONAMIENTO
                                    mens &= "360-Fotocélula" & vbCrLf

                                Case DIRECCION_MEMORIA_COM_BT_ENABLE
                                    mens &= "360-Comunicación" & vbCrLf

                                Case DIRECCION_MEMORIA_GPS_ENABLE
                                    mens &= "360-GPS" & vbCrLf

                                Case DIRECCION_MEMORIA_RITMOS_ALCANCE
                                    mens &= "360-Ritmos" & vbCrLf

                                Case DIRECCION_MEMORIA_POWER_POWERBANK_TIPO
                                    mens &= "360-Power" & vbCrLf

                                Case DIRECCION_MEMORIA_IRIDIUM_HARDWARE
                                    mens &= "360-Iridium" & vbCrLf

                                Case Else
                                    mens &= "Desconocido" & vbCrLf
                            End Select
                        End If


                    End If

                    'incrementamos el contador
                    Contador += 1

                End While

                mens &= vbCrLf & vbCrLf & "Abrir con Smartcom."

            End If

            txtLog.AppendText(mens)

            ' True is returned even if no frame passed verification; the log then holds only the
            ' heading lines.
            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

    Private Sub BtnLimpiar_Click(sender As Object, e As EventArgs) Handles btnLimpiar.Click

        Me.txtLog.Text = ""
        ' Clearing txtMensajeIn raises TextChanged, but the empty-text test there stops a decode.
        Me.txtMensajeIn.Text = ""
        Me.lblTipoMensaje.Text = ""

        txtMensajeIn.Focus()

    End Sub

    Private Sub TxtMensajeIn_TextChanged(sender As Object, e As EventArgs) Handles txtMensajeIn.TextChanged

        'Añadimos esto para evitar el APPEND que se produce cuando ponemos el defaul value...
        If InStr(txtMensajeIn.Text, "Pegar texto de mensaje") = 0 And Me.txtMensajeIn.Text <> "" Then
            ' The text is decoded again on every change, so typing or pasting re-runs the whole
            ' process. The placeholder text is excluded so it is never decoded.
            Procesar_Por_TipoMensaje()
        End If

    End Sub

    Private Sub txtMensajeIn_Click(sender As Object, e As EventArgs) Handles txtMensajeIn.Click
        If Me.txtMensajeIn.Text = "Pegar texto de mensaje" Then
            Me.txtMensajeIn.Text = ""
        End If
    End Sub
End Class
