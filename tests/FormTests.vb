Imports System.Globalization
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs of the window, driven through the default Form1 instance that the decoders write to.
''' </summary>
Public Class FormTests
    ''' <summary>
    ''' ModGeneralTests also reads this frame, turned into raw bytes through Bytes, so it must stay
    ''' a valid hex string with an even number of characters.
    ''' </summary>
    Friend Const IRIDIUM As String = "241EE437B5AD7EF0B9F17206D4242804B2713C7D96A690F100001446003B6E"
    Private Const IRIDIUM_SB As String = "241EE437B5AD7EF0B9F17206D4242804B2713C7D96A690F10000145649C21309604E003BB3"
    Private Const MF20 As String = "140143842440E437B5AD009F3B168515102C100FAA1C9E22EE0320640960C805A460043088000155B6"
    Private Const SIAMESAS As String = "2513496519877FE45BF1695B3A201800609FD4F61F9FFFA520C960C0550A0029"
    Private Const CMGR As String = "+CMGR: ""REC READ"",""BALIZA07"","""",""26/12/15,10:00:00"""
    Private Const EXITO As String = "Fichero leído y procesado con éxito."
    Private Const ERROR_SBD As String = "Ha ocurrido un error importando el fichero sbd!!"

    ''' <summary>
    ''' Each test reuses one default Form1 instance, so state carries over between tests. The
    ''' assembly attribute turns off parallel runs, and the constructor clears the form before each
    ''' test, because xUnit builds a new FormTests for every test.
    ''' </summary>
    Private ReadOnly Form As Form1 = DecGeneral.My.MyProject.Forms.Form1

    Public Sub New()
        ' The invariant culture makes culture-dependent number formatting produce the period that
        ' expected fragments such as "=>  12.5" contain.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        ' PerformClick raises Click only on a button that can be selected, so the form must be
        ' visible before Limpiar is clicked.
        Form.Show()
        ' Clicking Limpiar clears the boxes and the label left by the previous test, so each test
        ' reads only its own output.
        Form.btnLimpiar.PerformClick()
    End Sub

    ''' <summary>
    ''' Pasting relies on the input box decoding synchronously when its text changes, so txtLog
    ''' already holds the result when it is read on the next line.
    ''' </summary>
    Private Function Pegar(texto As String) As String
        Form.txtMensajeIn.Text = texto
        Return Form.txtLog.Text
    End Function

    ''' <summary>
    ''' A real drag cannot be simulated, so Soltar writes the bytes to a file, wraps its path in
    ''' FileDrop data and calls the form's private drop handler directly. It returns whatever the
    ''' handler left in the log.
    ''' </summary>
    Private Function Soltar(nombre As String, contenido As Byte()) As String
        ' A fresh folder named by a GUID lets the file keep the exact name the test passes, such
        ' as radio.txt or estado.SBD, without clashing with earlier runs.
        Dim carpeta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(carpeta)
        Dim ruta = Path.Combine(carpeta, nombre)
        File.WriteAllBytes(ruta, contenido)
        Dim datos As New DataObject(DataFormats.FileDrop, New String() {ruta})
        ' The arguments are the data, key state 0, point (0, 0), and All as both the allowed
        ' effect and the current effect.
        Dim args As New DragEventArgs(datos, 0, 0, 0, DragDropEffects.All, DragDropEffects.All)
        ' If the handler is renamed, GetMethod returns Nothing and this line throws a
        ' NullReferenceException. Any exception raised inside the handler arrives wrapped in a
        ' TargetInvocationException.
        GetType(Form1).GetMethod("txtLog_DragDrop", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, {Form.txtLog, args})
        ' The folder is deleted only after Invoke returns, so the handler has already read the
        ' file. The True flag deletes the folder together with its contents.
        Directory.Delete(carpeta, True)
        Return Form.txtLog.Text
    End Function

    ''' <summary>
    ''' Each pair of hex characters becomes one byte, so "1446" gives {&amp;H14, &amp;H46}. Because
    ''' of the integer division, an odd final character is dropped, and any non-hex pair throws a
    ''' FormatException.
    ''' </summary>
    Friend Shared Function Bytes(hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    ''' <summary>
    ''' Each fragment is checked as a substring of the whole log. Order and position are not
    ''' checked, so short fragments like "=&gt;  12.5" only need to appear somewhere.
    ''' </summary>
    Private Shared Sub Contiene(log As String, ParamArray lineas As String())
        For Each linea In lineas
            Assert.Contains(linea, log)
        Next
    End Sub

    <Fact>
    Public Sub Pasted_Iridium_Status_Is_Decoded()
        Dim log = Pegar(IRIDIUM)
        Contiene(log, "Número Estación:  0001111011  =>  123", "=>  1215261530",
                 "Longitud:  1111110111100001011100111110  =>  3° 42.2274' W",
                 "Latitud:  001011100100000011011010100  =>  40° 25.0068' N",
                 "Temperatura:  11111011  =>  -5", "=>  12.5", "=>  12.34",
                 vbTab & "Alarma panel solar", vbTab & "Alarma Smart bank  ( de cualquier tipo incluso comunicaciones)",
                 "Modo emergencia: Enable", "Smart Bank DISPONIBLE: NO", "Estado panel solar: En carga", "Estado Día",
                 "ID telemando :  00000111  =>  7", "Estado: Telemando", "Escritura de parámetros OK", "CRC:6E")
        ' The success message must be the last line. Trailing line breaks are trimmed first, so
        ' the split on CRLF does not end in an empty entry.
        Assert.Equal(EXITO, log.TrimEnd().Split({vbCrLf}, StringSplitOptions.None).Last())
        ' The same frame dropped as a .SBD file is labelled "IRIDIUM: SBD" instead, so the label
        ' records how the frame arrived.
        Assert.Equal("IRIDIUM: SMS", Form.lblTipoMensaje.Text)
    End Sub

    <Fact>
    Public Sub Pasted_Iridium_With_Smart_Bank_Decodes_The_Smart_Bank_Block()
        Contiene(Pegar(IRIDIUM_SB), "Smart Bank DISPONIBLE: SI", "V bateria smartbank:  010010011100  =>  11.8",
                 "Corriente solar Acumulada/dia Smartbank:  001100001001  =>  7.77",
                 "Estado panel solar smarbank: En carga", "Alarma batería baja smartbank: SI",
                 "Alarma comunicación B360 smartbank: SI",
                 "Información Q comunicaciones Smartbank:  00111  =>  NIVEL DE R.O.E: 7", "CRC:B3", EXITO)
    End Sub

    <Fact>
    Public Sub Pasted_Coordinador_Gets_Its_Label()
        ' This frame matches IRIDIUM except for its first and last bytes. It decodes to the same
        ' temperature but gets a different label.
        Contiene(Pegar("261EE437B5AD7EF0B9F17206D4242804B2713C7D96A690F100001446003BD1"), "Temperatura:  11111011  =>  -5", EXITO)
        Assert.Equal("Coordinador", Form.lblTipoMensaje.Text)
    End Sub

    <Fact>
    Public Sub Pasted_MF20_Status_Is_Decoded()
        Contiene(Pegar(MF20), "QoS:  0001  =>  1  =>   SI", "Escala de borneo:  1  =>  1  =>   kilometros",
                 "Azimut de Borneo:  0100001110  =>  270",
                 "Longitud:  0000000100111110011101100010  =>  2° 10.4418' E",
                 "Latitud:  110100001010001010100010000  =>  41° 23.2752' S", "=>  12.65",
                 "RITMO DE DESTELLOS:  00001011  =>  11  =>  12", "Alcance luminoso:  01001  =>  9 MN",
                 vbTab & "Alarma de fotocelula  >24h sin ON/OFF", vbTab & "Alarma Batería baja",
                 " Entrada externa 3 Modulo control remoto: SI", "Modo 24 horas: Enable", "Estado Noche",
                 "ID telemando :  00101010  =>  42", "Estado: Reservado", "Escritura de parámetros OK", "CRC:B6", EXITO)
        Assert.Equal("MF20 ESTADO", Form.lblTipoMensaje.Text)
    End Sub

    <Fact>
    Public Sub Pasted_MF20_Configuration_Is_Decoded()
        Contiene(Pegar("1402438505513D38B4C0C0D0C80000000000000D1905493C81393D49511400000000013518C8C0B54138B4DCDCE0E000000000000000014D38C4C8CCD0D4D8085042C1F85730C2C19049D013E762D0A2A2009624A924A224AAA680000000000000000000000000312535AEF504"),
                 "=>  ATON-0042", "=>  FARO NORTE", "=>  MF20-PN-7788", "=>  SN123456", "=>  IRIDIUM",
                 "====>  1.05", "====>  2.11", "====>  3.120", "Color LEDS:  01010111  =>  W",
                 "Alcance Nocturno:  00110  =>  6 MN", "Potencia maxima:  0000011001  =>  25W",
                 "Estado GPS: Sincro", "Estado BT: Activado", "=>  RELOJ", "=>  BOYA", ": 12 V", "=>  24h",
                 "Standby: OFF", ": Hibrida", "Radio borneo limite:  00000100101100  =>  300",
                 "Fecha de fabricacion:  0100100101001  =>  2345",
                 "Fecha de cfg:  11010111011110101  =>  110325  =>  03/11/25", "CRC:4", EXITO)
        Assert.Equal("MF20 CFG", Form.lblTipoMensaje.Text)
    End Sub

    <Fact>
    Public Sub Pasted_MF20_With_Another_FI_Is_Decoded_As_Status()
        ' This frame differs from MF20 in its second byte and its last byte. It is still decoded
        ' as status, but the label shows a question mark instead of ESTADO.
        Contiene(Pegar("140043842440E437B5AD009F3B168515102C100FAA1C9E22EE0320640960C805A46004308800015541"),
                 "FI:  00000000  =>  0", "QoS:  0001  =>  1  =>   SI", EXITO)
        Assert.Equal("MF20 ¿?", Form.lblTipoMensaje.Text)
    End Sub

    <Fact>
    Public Sub Dropped_Radio_Text_File_Is_Decoded_As_Siamesas()
        ' The file holds a +CMGR header line followed by the frame. The sender and date from the
        ' header end up in the label checked below.
        Dim log = Soltar("radio.txt", Text.Encoding.UTF8.GetBytes(CMGR & vbCrLf & SIAMESAS & vbCrLf))
        Contiene(log, "Checksum Ok", "=>  0315241230",
                 "Longitud:  1111111111001000101101111110  =>  268209022  =>  0° 22.6434' W", "39° 28.1850' N",
                 "Id modbus:  11111101  =>  -3", "=>  12.7", "=>  40.95", "Estado Entradas:  1010  =>  10",
                 vbTab & "Alarma Batería baja", vbTab & "Alarma Analogica 1", vbTab & "Alarma comunicación canal 1",
                 "Pauta sincronismo:  001001011000  =>  6", "RSSI radio:  10101  =>  21",
                 "ID telemando:  01000010  =>  66", "Estado: Reservado", "Escritura de parámetros Error", "CRC:29", EXITO)
        Assert.Equal("SIAMESAS:  Baliza: BALIZA07 Fecha: 26/12/15,10:00:00", Form.lblTipoMensaje.Text)
    End Sub

    <Fact>
    Public Sub Pasted_B360_Containers_List_Their_Commands()
        ' Four containers in one paste are each listed as one command line. Exact equality pins
        ' the whole layout, including the blank lines and "Desconocido" for a command the decoder
        ' does not name.
        Assert.Equal("SBD  <==  B360   (Respuesta de la 360)" & vbCrLf & vbCrLf &
                     "  - Comando: Lectura - 360-Información" & vbCrLf &
                     "  - Comando: Escritura - 360-Iridium" & vbCrLf &
                     "  - Comando: Lectura - 360-Fotocélula" & vbCrLf &
                     "  - Comando: Lectura - Desconocido" & vbCrLf & vbCrLf & vbCrLf & "Abrir con Smartcom.",
                     Pegar("233336300D00000000E60085B8233336300D0100004B8D0072E6233336300D00000000510075CF233336300D00000003E7001549"))
        ' The log is cleared here so the second paste's log is checked on its own.
        Form.btnLimpiar.PerformClick()
        Dim log = Pegar("403336300D010000009700416C403336300D00000000B3009076")
        Contiene(log, "SBD  ==>  B360   (Petición a la 360)", "  - Comando: Escritura - 360-GPS", "  - Comando: Lectura - 360-Ritmos")
        ' A request to the 360 must not print the response header.
        Assert.DoesNotContain("Respuesta", log)
    End Sub

    <Fact>
    Public Sub Dropped_Sbd_File_Is_Decoded()
        ' Bytes turns the hex into the raw binary a .SBD file holds, so the same Smart Bank block
        ' as the pasted frame is expected.
        Contiene(Soltar("estado.SBD", Bytes(IRIDIUM_SB)), "Smart Bank DISPONIBLE: SI", "V bateria smartbank:  010010011100  =>  11.8", "CRC:B3", EXITO)
        Assert.Equal("IRIDIUM: SBD", Form.lblTipoMensaje.Text)
    End Sub

    <Fact>
    Public Sub Limpiar_Empties_Both_Boxes_And_The_Label()
        Pegar(IRIDIUM)
        Form.btnLimpiar.PerformClick()
        Assert.Equal("", Form.txtMensajeIn.Text)
        Assert.Equal("", Form.txtLog.Text)
        Assert.Equal("", Form.lblTipoMensaje.Text)
    End Sub

    <Fact>
    Public Sub Unknown_Type_And_Short_MF20_End_In_The_Error_Line()
        ' With an unknown leading byte, the log holds nothing but the error line wrapped in line
        ' breaks.
        Assert.Equal(vbCrLf & ERROR_SBD & vbCrLf, Pegar("551EE437B5AD7EF0B9F17206D4242804B2713C7D96A690F100001446003B6E"))
        Dim log = Pegar("140143842440E437B5AD009F3B168515102C100FD3")
        ' The 42 hex characters give 21 bytes, under the 41 bytes of the full MF20 frame. The size
        ' message must come before the error line.
        Assert.True(log.IndexOf("==>   TAMAÑO INCORRECTO: 21 BYTES < 41)") < log.IndexOf(ERROR_SBD))
        Assert.DoesNotContain(EXITO, log)
    End Sub

    <Fact>
    Public Sub Bad_Checksums_Of_Siamesas_And_B360_Are_Not_Reported_As_Good()
        ' Only the last byte differs from SIAMESAS. Decoding still runs to the success line; only
        ' "Checksum Ok" is missing.
        Dim log = Pegar("2513496519877FE45BF1695B3A201800609FD4F61F9FFFA520C960C0550A00D6")
        Assert.DoesNotContain("Checksum Ok", log)
        Contiene(log, "Id modbus:  11111101  =>  -3", EXITO)
        Form.btnLimpiar.PerformClick()
        ' A B360 frame with a bad check keeps its header and footer but lists no commands.
        log = Pegar("233336300D00000000C600455E")
        Contiene(log, "SBD  <==  B360", "Abrir con Smartcom.")
        Assert.DoesNotContain("Comando", log)
    End Sub

    <Fact>
    Public Sub Text_Pasted_After_The_Placeholder_Is_Not_Decoded()
        ' Text that begins with the placeholder leaves the log empty, even though a valid header
        ' and frame follow it.
        Assert.Equal("", Pegar("Pegar texto de mensaje" & CMGR & vbCrLf & SIAMESAS))
    End Sub
End Class
