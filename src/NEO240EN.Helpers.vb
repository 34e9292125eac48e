' Helpers for the NEO240EN class. They validate firmware image files with a table-driven checksum,
' convert big-endian protocol fields and signed/unsigned bytes, parse version strings, and supply
' default names. The public setters for time and zone volume first check the connection state and
' the working configuration. They then either edit the offline copy neo_off or build a payload
' with convert_Command_To_NEO240EN_Protocol and queue it through add_Set_Command_NEO240EN. Results
' come back as Collections from NEO_EXIT whose "state" item holds a NEO_RESULT. Callers that ask
' to wait poll NEO240EN_DATA_ON_DATE through Wait_Data_On_Date, which serializes on the shared
' _Mutex.
Partial Public Class NEO240EN

#Region "Private Consts"
   ''' <summary>
   ''' Total wait budget in milliseconds for Wait_Data_On_Date, which spends it in 10 ms sleeps.
   ''' </summary>
   Private Const WAIT_DATA_ON_DATE_TIMEOUT As Integer = 2000
   Private Const UDP_FILE_FRAME_SIZE As Integer = 1024
   Private Const TIME_UPDATE_PERIOD_SEG As Integer = 60
   Public Const ZONE_MANAGER_MAX_COBRANET_SOURCES As Integer = 56
   ''' <summary>
   ''' A character's position in this string equals its digit value, so IndexOf doubles as a digit
   ''' parser and returns -1 for non-digits.
   ''' </summary>
   Private Const validNums As String = "0123456789"
   Public Const FILE_MAX_LENGHT_MB As Integer = 62
   Public Const AUDIO_RECORDS_MAX_COUNT As Integer = 99
#End Region

#Region "Private Variables"
#End Region

#Region "Private functions"

   ''' <summary>
   ''' Returns True only when every header check and the payload checksum pass, and only then sets
   ''' fwVer to the 6-character version text. fwVer is cleared first, so any rejection leaves it
   ''' empty.
   ''' </summary>
   Private Function CheckValidAcsiFirmwareFile(fwFile As String, Optional _
                                               ByRef fwVer As String = "") As Boolean
      Dim calCRC As UInteger
      Dim inCRC As UInteger
      Dim inMAGIC As UInteger
      Dim rVerText As String = String.Empty
      Dim rMAGIC As UInteger
      Dim rFILE_SIZE As UInteger
      Dim rCRC As UInteger
      Dim fileData As Byte()
      Dim rInCrcOffs As Integer
      Dim rMagicOffs As Integer
      Dim rVerOffs As Integer
      Dim rSizeOffs As Integer
      Dim rVerTextOffs1 As Integer
      Dim rVerTextOffs2 As Integer
      Dim rCRCOffs As Integer
      Dim dataPartOffset As UInteger
      Dim verTextBytes As Byte()
      Dim payload As Byte()


      fwVer = String.Empty
      If fwFile Is Nothing Then Return False
      If fwFile.Length < 5 Then Return False
      If IO.Path.GetExtension(fwFile).ToLower() <> ".bin" Then Return False
      If IO.File.Exists(fwFile) = False Then Return False
      fileData = IO.File.ReadAllBytes(fwFile)
      ' Header layout read below: stored checksum at 0, marker at 4, payload size at 12, version
      ' text at 16-23, payload checksum at 24. The payload begins at byte 512.
      rInCrcOffs = 0
      rMagicOffs = 4
      rVerOffs = 8
      rSizeOffs = 12
      rVerTextOffs1 = 16
      rVerTextOffs2 = 20
      rCRCOffs = 24
      dataPartOffset = 512
      inMAGIC = 305419896
      ' A file shorter than the 512-byte header is rejected before any BitConverter read could run
      ' past the end.
      If fileData.Length < dataPartOffset Then Return False
      inCRC = System.BitConverter.ToUInt32(fileData, rInCrcOffs)
      rMAGIC = System.BitConverter.ToUInt32(fileData, rMagicOffs)
      rFILE_SIZE = System.BitConverter.ToUInt32(fileData, rSizeOffs)
      rCRC = System.BitConverter.ToUInt32(fileData, rCRCOffs)
      ' The two 4-byte version fields are joined into 8 bytes, then cut to the first 6, so only
      ' bytes 16-21 form the version text.
      ReDim verTextBytes(7)
      Array.Copy(fileData, rVerTextOffs1, verTextBytes, 0, 4)
      Array.Copy(fileData, rVerTextOffs2, verTextBytes, 4, 4)
      ReDim Preserve verTextBytes(5)
      rVerText = System.Text.Encoding.ASCII.GetString(verTextBytes)
      ' Only character 0 (case-insensitive "v") and character 3 (".") are checked, so a text such
      ' as v01.02 passes.
      If rVerText.ToLower()(0) <> "v" Or rVerText.ToLower()(3) <> "." Then Return False
      If rMAGIC <> inMAGIC Then Return False
      ' The size field must describe exactly the bytes after the header; for example, a 1536-byte
      ' file needs a size field of 1024.
      If rFILE_SIZE + dataPartOffset <> fileData.Length Then Return False

      ReDim payload(0 To fileData.Length - dataPartOffset - 1)
      Array.Copy(fileData, CLng(dataPartOffset), payload, 0, payload.Length)
      ' The checksum covers only the payload after byte 512; the header is excluded, so editing
      ' the header does not change it.
      calCRC = GetCRC32(payload)
      If calCRC <> rCRC Then Return False
      payload = Nothing
      fileData = Nothing
      fwVer = rVerText
      Return True
   End Function

   ''' <summary>
   ''' Processes one byte per step: the low 8 bits of crc XOR the byte select a table entry, which
   ''' is XORed with crc shifted right by 8. The value is inverted before and after the loop. ini
   ''' seeds the running value, and null or empty data returns ini unchanged without inversion.
   ''' </summary>
   Private Function GetCRC32(data As Byte(), Optional ini As UInteger = 0) As UInteger
      Dim crc As UInteger = ini
      Dim i As UInteger
      Dim table As UInteger() = New UInteger(0 To 255) {0, 1996959894, 3993919788, 2567524794, 124634137, 1886057615, 3915621685, 2657392035,
                            249268274, 2044508324, 3772115230, 2547177864, 162941995, 2125561021, 3887607047, 2428444049,
                            498536548, 1789927666, 4089016648, 2227061214, 450548861, 1843258603, 4107580753, 2211677639,
                            325883990, 1684777152, 4251122042, 2321926636, 335633487, 1661365465, 4195302755, 2366115317,
                            997073096, 1281953886, 3579855332, 2724688242, 1006888145, 1258607687, 3524101629, 2768942443,
                            901097722, 1119000684, 3686517206, 2898065728, 853044451, 1172266101, 3705015759, 2882616665,
                            651767980, 1373503546, 3369554304, 3218104598, 565507253, 1454621731, 3485111705, 3099436303,
                            671266974, 1594198024, 3322730930, 2970347812, 795835527, 1483230225, 3244367275, 3060149565,
                            1994146192, 31158534, 2563907772, 4023717930, 1907459465, 112637215, 2680153253, 3904427059,
                            2013776290, 251722036, 2517215374, 3775830040, 2137656763, 141376813, 2439277719, 3865271297,
                            1802195444, 476864866, 2238001368, 4066508878, 1812370925, 453092731, 2181625025, 4111451223,
                            1706088902, 314042704, 2344532202, 4240017532, 1658658271, 366619977, 2362670323, 4224994405,
                            1303535960, 984961486, 2747007092, 3569037538, 1256170817, 1037604311, 2765210733, 3554079995,
                            1131014506, 879679996, 2909243462, 3663771856, 1141124467, 855842277, 2852801631, 3708648649,
                            1342533948, 654459306, 3188396048, 3373015174, 1466479909, 544179635, 3110523913, 3462522015,
                            1591671054, 702138776, 2966460450, 3352799412, 1504918807, 783551873, 3082640443, 3233442989,
                            3988292384, 2596254646, 62317068, 1957810842, 3939845945, 2647816111, 81470997, 1943803523,
                            3814918930, 2489596804, 225274430, 2053790376, 3826175755, 2466906013, 167816743, 2097651377,
                            4027552580, 2265490386, 503444072, 1762050814, 4150417245, 2154129355, 426522225, 1852507879,
                            4275313526, 2312317920, 282753626, 1742555852, 4189708143, 2394877945, 397917763, 1622183637,
                            3604390888, 2714866558, 953729732, 1340076626, 3518719985, 2797360999, 1068828381, 1219638859,
                            3624741850, 2936675148, 906185462, 1090812512, 3747672003, 2825379669, 829329135, 1181335161,
                            3412177804, 3160834842, 628085408, 1382605366, 3423369109, 3138078467, 570562233, 1426400815,
                            3317316542, 2998733608, 733239954, 1555261956, 3268935591, 3050360625, 752459403, 1541320221,
                            2607071920, 3965973030, 1969922972, 40735498, 2617837225, 3943577151, 1913087877, 83908371,
                            2512341634, 3803740692, 2075208622, 213261112, 2463272603, 3855990285, 2094854071, 198958881,
                            2262029012, 4057260610, 1759359992, 534414190, 2176718541, 4139329115, 1873836001, 414664567,
                            2282248934, 4279200368, 1711684554, 285281116, 2405801727, 4167216745, 1634467795, 376229701,
                            2685067896, 3608007406, 1308918612, 956543938, 2808555105, 3495958263, 1231636301, 1047427035,
                            2932959818, 3654703836, 1088359270, 936918000, 2847714899, 3736837829, 1202900863, 817233897,
                            3183342108, 3401237130, 1404277552, 615818150, 3134207493, 3453421203, 1423857449, 601450431,
                            3009837614, 3294710456, 1567103746, 711928724, 3020668471, 3272380065, 1510334235, 755167117}
      If data Is Nothing Then Return crc
      If data.Length <= 0 Then Return crc
      crc = crc Xor Not Convert.ToUInt32(0)
      For i = 0 To data.Length - 1
         Dim index As Byte
         index = (crc Xor data(i)) And &HFF
         crc = (table(index) Xor (crc >> 8))
      Next
      Return crc Xor Not Convert.ToUInt32(0)
   End Function

   ''' <summary>
   ''' Blocks for up to about 2 seconds until NEO240EN_DATA_ON_DATE becomes True, and returns that
   ''' flag. It returns False at once when not connected or when a wait is already pending on this
   ''' instance.
   ''' </summary>
   Private Function Wait_Data_On_Date() As Boolean
      On Error Resume Next
      ' Static locals in an instance method keep their value across calls on the same instance, so
      ' pending marks an in-progress wait.
      Static pending As Boolean
      Dim acumTime As Integer
      Dim wdodMutex As System.Threading.Mutex
      ' The mutex stays held for the whole wait, so concurrent callers queue in WaitOne instead of
      ' running overlapping waits.
      wdodMutex = _Mutex
      wdodMutex.WaitOne()

      acumTime = WAIT_DATA_ON_DATE_TIMEOUT
      If pending = True Or NEO240EN_CONECTADO = False Then
         wdodMutex.ReleaseMutex()
         Return False
      End If
      pending = True
      ' Starting at 2000 and stopping once 10 remains, the loop sleeps at most 199 times, roughly
      ' 1990 ms.
      While NEO240EN_DATA_ON_DATE = False And acumTime > 10
         acumTime -= 10
         System.Threading.Thread.Sleep(10)
      End While
      pending = False
      wdodMutex.ReleaseMutex()
      Return NEO240EN_DATA_ON_DATE
   End Function

   ''' <summary>
   ''' Returns True only when both arrays are non-null, equal in length and equal element by
   ''' element. Two empty arrays compare equal because x ends at 0.
   ''' </summary>
   Private Function compare_Byte_Array(array1 As Byte(), array2 As Byte()) As Boolean
      On Error Resume Next
      Dim x As Integer
      If array1 Is Nothing Or array2 Is Nothing Then Return False
      If array1.Length <> array2.Length Then Return False
      For x = 0 To array1.Length - 1
         If array1(x) <> array2(x) Then
            Exit For
         End If
      Next
      ' x reaches array1.Length only if the loop finishes without Exit For, that is, when no
      ' mismatch was found.
      If x = array1.Length Then
         Return True
      Else
         Return False
      End If
   End Function

   ''' <summary>
   ''' Same rule as compare_Byte_Array, applied to Int16 elements.
   ''' </summary>
   Private Function compare_Short_Array(array1 As Int16(), array2 As Int16()) As Boolean
      On Error Resume Next
      Dim x As Integer
      If array1 Is Nothing Or array2 Is Nothing Then Return False
      If array1.Length <> array2.Length Then Return False
      For x = 0 To array1.Length - 1
         If array1(x) <> array2(x) Then
            Exit For
         End If
      Next
      If x = array1.Length Then
         Return True
      Else
         Return False
      End If
   End Function
   ''' <summary>
   ''' Builds a zero-padded ASCII buffer whose last byte is always 0. Text longer than fixedLen-1 is
   ''' cut. With fixedLen of 0 or less, the buffer is the text length plus one terminator. There is
   ''' no error trap, so a character above code 255 makes CByte throw.
   ''' </summary>
   Private Shared Function String2AsciiByteArray(texto As String, Optional fixedLen As Integer = 0) As Byte()
      Dim tmp As Byte()
      Dim x As Integer
      If texto Is Nothing Then texto = String.Empty
      If fixedLen <= 0 Then fixedLen = texto.Length + 1
      ReDim tmp(0 To fixedLen - 1)
      For x = 0 To tmp.Length - 2
         If x < texto.Length Then
            tmp(x) = CByte(AscW(texto(x)))
         Else
            tmp(x) = 0
         End If
      Next
      tmp(tmp.Length - 1) = 0
      Return tmp
   End Function

   ''' <summary>
   ''' Returns the low 8 bits of the byte sum. With lengthLimit 0 it sums every byte except the
   ''' last, so {1,2,3} gives 3. Null input returns 0.
   ''' </summary>
   Private Function CheckSum(dat As Byte(), Optional lengthLimit As Integer = 0) As Byte
      On Error Resume Next
      Dim suma As Integer = 0
      Dim x As UInt16
      If dat Is Nothing Then Return 0
      If lengthLimit = 0 Then lengthLimit = dat.Length - 1
      For x = 0 To lengthLimit - 1
         suma = suma + dat(x)
      Next
      Return System.Convert.ToByte(suma And 255)
   End Function
   Private Function myCByte(a As Boolean) As Byte
      On Error Resume Next
      If a Then
         Return 1
      Else
         Return 0
      End If
   End Function

   ''' <summary>
   ''' Reinterprets a signed byte as unsigned, so -1 becomes 255 and -128 becomes 128.
   ''' </summary>
   Private Function myCByte(a As SByte) As Byte
      On Error Resume Next
      If (a < 0) Then
         Return 256 + a
      Else
         Return a
      End If
   End Function
   ''' <summary>
   ''' Reinterprets Int16 as UInt16, so -1 becomes 65535.
   ''' </summary>
   Private Function myCUShort(a As Int16) As UInt16
      On Error Resume Next
      If (a < 0) Then
         Return 65536 + a
      Else
         Return a
      End If
   End Function
   ''' <summary>
   ''' Reinterprets a byte as signed, so 200 becomes -56; values up to 127 pass through.
   ''' </summary>
   Private Function myCSByte(a As Byte) As SByte
      On Error Resume Next
      If (a > 127) Then
         Return CSByte(a - 256)
      Else
         Return a
      End If
   End Function
   ''' <summary>
   ''' Reinterprets UInt16 as Int16, so 40000 becomes -25536.
   ''' </summary>
   Private Function myCShort(a As UInt16) As Int16
      On Error Resume Next
      If (a > 32767) Then
         Return CShort(a - 65536)
      Else
         Return a
      End If
   End Function
   ''' <summary>
   ''' Reads 4 bytes as big-endian. The copy is reversed before BitConverter reads it, so bytes 00
   ''' 00 01 02 give 258 on a little-endian host. A null array or fewer than 4 bytes at Offset
   ''' returns 0.
   ''' </summary>
   Private Function bytesToUInt32(Array As Byte(), Offset As Integer) As UInteger
      On Error Resume Next
      Dim retorno As UInteger = 0
      Dim bytes As Byte()
      ReDim bytes(0 To 3)
      If Array Is Nothing Then Return retorno
      If Array.Length < Offset + 4 Then Return retorno
      Buffer.BlockCopy(Array, Offset, bytes, 0, 4)
      Array.Reverse(bytes)
      retorno = System.BitConverter.ToUInt32(bytes, 0)
      bytes = Nothing
      Return retorno
   End Function
   ''' <summary>
   ''' Reads the same big-endian 16 bits as bytesToInt16 and returns them as a signed Int16, so FF
   ''' FF yields -1.
   ''' </summary>
   Private Function bytesToUInt16(Array As Byte(), Offset As Integer) As Int16
      On Error Resume Next
      Dim retorno As Int16 = 0
      Dim bytes As Byte()
      ReDim bytes(0 To 1)
      If Array Is Nothing Then Return retorno
      If Array.Length < Offset + 2 Then Return retorno
      Buffer.BlockCopy(Array, Offset, bytes, 0, 2)
      Array.Reverse(bytes)
      retorno = System.BitConverter.ToInt16(bytes, 0)
      bytes = Nothing
      Return retorno
   End Function
   ''' <summary>
   ''' Big-endian signed 16-bit read; 01 00 gives 256. A null array or fewer than 2 bytes at Offset
   ''' returns 0.
   ''' </summary>
   Private Function bytesToInt16(Array As Byte(), Offset As Integer) As Int16
      On Error Resume Next
      Dim retorno As Int16 = 0
      Dim bytes As Byte()
      ReDim bytes(0 To 1)
      If Array Is Nothing Then Return retorno
      If Array.Length < Offset + 2 Then Return retorno
      Buffer.BlockCopy(Array, Offset, bytes, 0, 2)
      Array.Reverse(bytes)
      retorno = System.BitConverter.ToInt16(bytes, 0)
      bytes = Nothing
      Return retorno
   End Function
   ''' <summary>
   ''' Big-endian 4-byte float read, reversed the same way as bytesToUInt32. Out-of-range input
   ''' returns 0.
   ''' </summary>
   Private Function bytesToSingle(Array As Byte(), Offset As Integer) As Single
      On Error Resume Next
      Dim retorno As Single = 0
      Dim bytes As Byte()
      ReDim bytes(0 To 3)
      If Array Is Nothing Then Return retorno
      If Array.Length < Offset + 4 Then Return retorno
      Buffer.BlockCopy(Array, Offset, bytes, 0, 4)
      Array.Reverse(bytes)
      retorno = System.BitConverter.ToSingle(bytes, 0)
      bytes = Nothing
      Return retorno
   End Function
   ''' <summary>
   ''' Encodes as UTF-8, so non-ASCII characters take more than one byte each, unlike
   ''' String2AsciiByteArray.
   ''' </summary>
   Private Function StrToByteArray(str As String) As Byte()
      On Error Resume Next
      Dim encoding As New System.Text.UTF8Encoding()
      Return encoding.GetBytes(str)
   End Function
   ''' <summary>
   ''' Two-digit uppercase hex, left-padded with zero, so 10 gives "0A".
   ''' </summary>
   Private Function Hex2(n As Byte) As String
      On Error Resume Next
      Dim temp As String
      temp = Hex(n)
      If temp.Length = 1 Then temp = "0" & temp
      Return temp
   End Function
   ''' <summary>
   ''' Joins exactly four bytes as dotted decimal. Any other length, or null, gives an empty string.
   ''' </summary>
   Private Function myIpToText(bA_ip As Byte()) As String
      Dim rslt As String = String.Empty
      If bA_ip Is Nothing Then GoTo salir
      If bA_ip.Length <> 4 Then GoTo salir
      rslt &= bA_ip(0).ToString() & "." & bA_ip(1).ToString() & "." & bA_ip(2).ToString() & "." & bA_ip(3).ToString()
salir:
      Return rslt
   End Function

   Private Shared Function converteApVer2NumericByteArray(apVer As String) As Byte()
      Dim a As Byte
      Dim registers As Byte()
      Dim seqArray As String()
      ReDim registers(3)
      registers(0) = 0
      registers(1) = 0
      registers(2) = 0
      registers(3) = 0
      ReDim seqArray(3)
      If apVer Is Nothing Then Return Nothing
      If apVer.Length < 12 Then Return Nothing
      seqArray(0) = apVer.Substring(1, 2)
      seqArray(1) = apVer.Substring(4, 2)
      seqArray(2) = apVer.Substring(7, 2)
      seqArray(3) = apVer.Substring(10, 2)

      For a = 0 To 3
         registers(a) = 0
         If validNums.IndexOf(seqArray(a)(0)) >= 0 Then
            registers(a) = validNums.IndexOf(seqArray(a)(0))
         End If
         If validNums.IndexOf(seqArray(a)(1)) >= 0 Then
            registers(a) *= 10
            registers(a) += validNums.IndexOf(seqArray(a)(1))
         End If
      Next
      Return registers
   End Function
   ''' <summary>
   ''' The result is 100 plus the second group when the first group is at least 1, else just the
   ''' second group. A first group of 2 raises a second group of 20 or less to 22, so v02.15...
   ''' gives 122 and v01.05... gives 105.
   ''' </summary>
   Private Shared Function getETXNumericFwVer(apVer As String) As UInt16
      Dim ret As UInt16
      Dim regs As Byte()
      regs = converteApVer2NumericByteArray(apVer)
      ret = 0
      If regs Is Nothing Then Return 0
      If regs.Length < 4 Then Return 0
      If regs(0) >= 1 Then ret = 100
      If regs(0) = 2 And regs(1) <= 20 Then regs(1) = 22
      ret += regs(1)
      Return ret
   End Function
   Private Function getFrontNumericFwVer(apVer As String) As UInt16
      Dim ret As UInt16
      Dim regs As Byte()
      regs = converteApVer2NumericByteArray(apVer)
      If regs Is Nothing Then Return 0
      If regs.Length < 4 Then Return 0
      ret = regs(2) * 100
      ret += regs(3)
      Return ret
   End Function
   ''' <summary>
   ''' Id 0 yields an empty name. Ids 6, 7 and 8 have fixed names, and every other id becomes
   ''' "Source #" plus the number.
   ''' </summary>
   Private Shared Function fsGetDefaultSourceName(id As UInt16) As String
      If id = 0 Then
         Return String.Empty
      ElseIf id = 6 Then
         Return "Ptt mic"
      ElseIf id = 7 Then
         Return "Msg player 1"
      ElseIf id = 8 Then
         Return "Msg player 2"
      Else
         Return "Source #" & id.ToString()
      End If
   End Function

   Private Shared Function fsGetDefaultOutputName(id As UInt16) As String
      If id = 0 Then
         Return String.Empty
      Else
         Return "Output #" & id.ToString()
      End If
   End Function

   Private Shared Function fsGetDefaultZoneName(id As UInt16) As String
      If id = 0 Then
         Return String.Empty
      Else
         Return "Zone #" & id.ToString()
      End If
   End Function

   ''' <summary>
   ''' Wraps a NEO_RESULT in a Collection under the key "state", which callers read back as
   ''' returnObj("state"). It defaults to UNKNOWN_ERROR.
   ''' </summary>
   Private Shared Function NEO_EXIT(Optional result As NEO_RESULT = NEO_RESULT.UNKNOWN_ERROR) As Object
      Dim rta As New Collection
      rta.Add(result, "state")
      Return rta
   End Function
   ''' <summary>
   ''' Activa o desactiva que el protocolo envie automáticamente la hora cada intervalo de tiempo.
   ''' </summary>
   ''' <param name="enable">Habilita (true) o deshabilita (false) la actualización periódica de la hora</param>
   ''' <returns>NEO_RESULT.OK</returns>
   ''' <remarks>El intervalo de actualización de ésta rutina se lo define en TIME_UPDATE_PERIOD_SEG</remarks>

   Public Function foSetTimeAutoUpdateEnable(enable As Boolean) As Collection
      ' Only stores the flag; nothing is sent to the device here.
      enableTimeAutoUpdate = enable
      Return NEO_EXIT(NEO_RESULT.OK)
   End Function
   ''' <summary>
   ''' Setea la hora local del equipo, enviándole al mismo la fecha/hora enviada por parámetro
   ''' </summary>
   ''' <param name="dateTime">Fecha/hora que será enviada al equipo.</param>
   ''' <returns>Set result collection.</returns>
   ''' <remarks>Para realizar una actualización automática periódica
   ''' es necesario utilizar: <see cref="foSetTimeAutoUpdateEnable"/></remarks>
   Public Function foSetTime(dateTime As Date) As Collection
      ' On Error Resume Next skips any failing assignment, so a field Convert.ToByte cannot hold,
      ' such as a year outside 2000-2255, is left as 0 and the command is still queued.
      On Error Resume Next
      Dim dateBuff As Byte()
      Dim buffer As Byte()
      ReDim dateBuff(5)
      If Connected = False Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)
      dateBuff(0) = System.Convert.ToByte(dateTime.Year - 2000)
      dateBuff(1) = System.Convert.ToByte(dateTime.Month)
      dateBuff(2) = System.Convert.ToByte(dateTime.Day)
      dateBuff(3) = System.Convert.ToByte(dateTime.Hour)
      dateBuff(4) = System.Convert.ToByte(dateTime.Minute)
      dateBuff(5) = System.Convert.ToByte(dateTime.Second)

      ' Payload is six bytes: year minus 2000, month, day, hour, minute, second. OK is returned
      ' once queued, without any confirmation from the device.
      buffer = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_TIME, UDP_SET, dateBuff)
      add_Set_Command_NEO240EN(buffer, 0)
      buffer = Nothing
      dateBuff = Nothing
      Return NEO_EXIT(NEO_RESULT.OK)
   End Function
   ''' <summary>
   ''' Setea la hora local del equipo.
   ''' </summary>
   ''' <returns>NEO_RESULT.OK to confirm</returns>
   Public Function foSetTime() As Collection
      On Error Resume Next
      Dim dt As Date
      dt = Date.Now
      Return foSetTime(dt)
   End Function
   Public Function foSetZoneVolume(zoneId As UInt16,
                                   gain As SByte,
                                   Optional waitDataOnDate As Boolean = False) As Collection
      On Error Resume Next
      Dim buffer As Byte()
      Dim rta As Collection
      ' Connection and emergency checks apply only online; offline edits skip them.
      If Online Then
         If Connected = False Then Return NEO_EXIT(NEO_RESULT.ERROR_NOT_CONNECTED)

         If EmergencyStatusActive(0) And Not EnableAllActionsInEMG Then Return NEO_EXIT(NEO_RESULT.ERROR_FORBIDDEN_OPERATION_IN_EMG_STATE)
      End If
      Dim zoneGain As Integer
      Dim ngain As Int32
      Dim zonefrom As UInt16
      Dim zoneTo As UInt16
      Dim currentNeoOBJ As sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()
      Dim cmdPck As Byte()

      ' Zone existence is checked against the working configuration, except when ConnectedFromSime
      ' is set.
      If ConnectedFromSime = False Then
         If currentNeoOBJ.zm.zones Is Nothing Then Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
         If zoneId > currentNeoOBJ.zm.zones.Length Then Return NEO_EXIT(NEO_RESULT.ERROR_ITEM_DOESNT_EXIST)
      End If

      If gain < ZONE_MANAGER_VOLUME_LIMITS.ZONE_MIN Or gain > ZONE_MANAGER_VOLUME_LIMITS.ZONE_MAX Then Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_VOLUME)
      ' Zone id 0 means every zone, from 1 to the zone count; zones are stored at index id-1.
      If zoneId = 0 Then
         zonefrom = 1
         zoneTo = currentNeoOBJ.zm.zones.Length
      Else
         zonefrom = zoneId
         zoneTo = zoneId
      End If
      Dim i As UInt16
      Dim status As sT_OUTPUT_STATUS
      Dim j As Integer
      If ConnectedFromSime = False Then
         If currentNeoOBJ.zm.outputs Is Nothing = False Then
            For i = zonefrom To zoneTo
               If currentNeoOBJ.zm.zones(i - 1).size > 0 Then
                  zoneGain = currentNeoOBJ.zm.zones(i - 1).gain
                  For Each status In currentNeoOBJ.zm.outputs
                     If status.zone = i Then
                        ' Each output in the zone moves by the same step as the zone. For example,
                        ' output -10 with zone -5 set to 0 gives -5, and any result outside the
                        ' output limits rejects the whole call before anything is sent.
                        ngain = status.gain - zoneGain + gain
                        If ngain > ZONE_MANAGER_VOLUME_LIMITS.OUTPUT_MAX Then
                           Return NEO_EXIT(NEO_RESULT.ERROR_VOLUME_CONFLICT_BETWEEN_OUTPUT_AND_ZONE)
                        ElseIf ngain < ZONE_MANAGER_VOLUME_LIMITS.OUTPUT_MIN Then
                           Return NEO_EXIT(NEO_RESULT.ERROR_VOLUME_CONFLICT_BETWEEN_OUTPUT_AND_ZONE)
                        End If
                     End If
                  Next
               End If
            Next
         End If
      End If
      ' Offline, the change is written into neo_off with the same output shift, then relative
      ' volumes are recalculated and OK is returned without any device command.
      If Online = False Then
         For i = zonefrom To zoneTo
            zoneGain = neo_off.zm.zones(i - 1).gain
            neo_off.zm.zones(i - 1).gain = gain
            For j = 0 To neo_off.zm.outputs.Length - 1
               If neo_off.zm.outputs(j).zone = i Then
                  neo_off.zm.outputs(j).gain = neo_off.zm.outputs(j).gain - zoneGain + gain
               End If
            Next
         Next
         refreshOutputZonesRelativeVolumes(True)
         Return NEO_EXIT(NEO_RESULT.OK)
      End If
      ' Payload is the zone id as 2 big-endian bytes plus the gain as an unsigned byte, so zone 5
      ' at -3 gives 00 05 FD.
      buffer = BitConverter.GetBytes(zoneId)
      Array.Reverse(buffer)
      ReDim Preserve buffer(2)
      buffer(2) = myCByte(gain)
      cmdPck = convert_Command_To_NEO240EN_Protocol(NEO240EN_COMMAND_SET_ZONE_GAIN, UDP_SET, buffer)
      add_Set_Command_NEO240EN(cmdPck, 2)
      buffer = Nothing
      cmdPck = Nothing
      ' OK means only that the command was queued, unless waitDataOnDate asks to wait;
      ' ERROR_TIMEOUT is returned if the data flag never rises.
      If waitDataOnDate Then
         If Wait_Data_On_Date() Then
            rta = NEO_EXIT(NEO_RESULT.OK)
         Else
            rta = NEO_EXIT(NEO_RESULT.ERROR_TIMEOUT)
         End If
      Else
         rta = NEO_EXIT(NEO_RESULT.OK)
      End If
      Return rta
   End Function
   ''' <summary>
   ''' Validates that the arrays are non-null, non-empty, equal in length and no longer than
   ''' ZM_MAX_ZONES_COUNT. It then hands them to the four-argument overload in chunks of at most
   ''' 300.
   ''' </summary>
   Public Function foSetZoneVolume(zoneIds As UInt16(),
                                   zoneGains As SByte(),
                                   Optional waitDataOnDate As Boolean = False) As Collection
      Dim returnObj As Collection
      Dim pending As UInt16
      Dim actual As UInt16
      Dim zids As UInt16()
      Dim buff As SByte()
      Dim trozo As UInt16
      If zoneIds Is Nothing Or zoneGains Is Nothing Then
         Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
      End If
      If zoneIds.Length = 0 Or zoneIds.Length <> zoneGains.Length Then
         Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
      End If
      If zoneIds.Length > ZM_MAX_ZONES_COUNT Then
         Return NEO_EXIT(NEO_RESULT.ERROR_INVALID_OPERANDS)
      End If
      If zoneIds.Length <= 300 Then Return foSetZoneVolume(zoneIds, zoneGains, waitDataOnDate, False)
      pending = zoneIds.Length
      actual = 0
      ' For 700 zones the chunks are 300, 300 and 100. The loop stops at the first non-OK chunk
      ' and returns its result, while earlier chunks have already been handed on.
      Do While pending > 0
         If pending > 300 Then
            trozo = 300
         Else
            trozo = pending
         End If
         ReDim zids(0 To trozo - 1)
         ReDim buff(0 To trozo - 1)
         Array.Copy(zoneIds, actual, zids, 0, trozo)
         Array.Copy(zoneGains, actual, buff, 0, trozo)
         returnObj = foSetZoneVolume(zids, buff, waitDataOnDate, False)
         If returnObj("state") <> NEO_RESULT.OK Then Return returnObj
         actual += trozo
         pending -= trozo
      Loop
      Return NEO_EXIT(NEO_RESULT.OK)
   End Function
#End Region

End Class
