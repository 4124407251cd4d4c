' Sends commands to a TĐH/AGAS server over TCP, turns each reply into payload text or an
' @ERROR(...) string, and parses pipe-separated tank and pump records. TDHExecute splits the
' connection string and passes server, port and key to TDHSendMsg. TDHSendMsg connects, sends an
' auth frame, takes the session value from the ACK, sends the command frame prefixed by that
' session, and reads chunks until EOT. TDHMsgParse then uses the reply's first ^^ part to decide
' between returning the payload and building error text through getErrDescription. Callers detect
' that error text with IsTDHError and strip its prefix with ExtractErrMsg. SendSocketMessage is a
' separate raw send/read path that uses none of this framing.
Imports System.Net, System.Net.Sockets, System.Text

Public Module sock1

    'Line Part separator
    Public Const PART_SEPR = "^^"
    'Socket Message delimiters: 21 = STX; 3 = ETX; 4 = EOT
    Private Const EOT As String = Chr(4)
    ''' <summary>
    ''' Every frame built in TDHSendMsg ends with this, so the final part separator is followed
    ''' directly by the EOT character that the read loops look for.
    ''' </summary>
    Private Const LINE_EOT As String = "^^" & Chr(4)
    ''' <summary>
    ''' Separates fields inside a record payload; the Parse functions below split on it and read
    ''' fields by position.
    ''' </summary>
    Public Const TDH_DataSepr As String = "|"
    ''' <summary>
    ''' TDHExecute splits its connection string on this two-character separator into server, port
    ''' and auth key, so host,;9000,;key gives three parts.
    ''' </summary>
    Public Const TDH_msgSepr As String = ",;"
    'Pump/Tank
    Public Const One_Tank_Time As Int16 = 2
    Public Const One_Pump_Time As Int16 = 2

    ''' <summary>
    ''' Every string built by getErrDescription starts with this prefix, and IsTDHError and
    ''' ExtractErrMsg rely on its exact length of seven characters.
    ''' </summary>
    Private Const RET_ERROR_ID As String = "@ERROR("

    'AGAS cmd ID - Gửi xuống TĐH
    Public Const CMD_CHANGE_PASSWORD As String = "5"
    Private Const CMD_CHANGE_PASSWORD_ACK As String = "105"
    Private Const CMD_CHANGE_PASSWORD_ERROR As String = "205"

    Private Const CMD_AUTH As String = "10"
    Private Const CMD_AUTH_ACK As String = "110"
    'Cột bơm/Bể chứa
    Public Const CMD_PUMP_CLOSE As String = "21"
    Private Const CMD_PUMP_CLOSE_ACK As String = "121"
    Private Const CMD_PUMP_CLOSE_ERROR As String = "221"
    Public Const CMD_PUMP_STATUS_OK As String = "10"
    Public Const CMD_TANK_CLOSE As String = "26"
    Private Const CMD_TANK_CLOSE_ACK As String = "126"
    Private Const CMD_TANK_CLOSE_ERROR As String = "226"
    Public Const CMD_TANK_STATUS_ERROR As String = "421"
    Public Const CMD_TANK_SCADA As String = "35"
    Private Const CMD_TANK_SCADA_ACK As String = "135"
    Private Const CMD_TANK_SCADA_ERROR As String = "235"
    Public Const CMD_PUMP_SCADA As String = "36"
    Private Const CMD_PUMP_SCADA_ACK As String = "136"
    Private Const CMD_PUMP_SCADA_ERROR As String = "236"
    'Ap giá cột bơm
    Public Const CMD_APGIA_COTBOM As String = "31"
    Private Const CMD_APGIA_COTBOM_ACK As String = "131"
    Private Const CMD_APGIA_COTBOM_ERROR As String = "231"
    'Tính thể tích trong bể
    Public Const CMD_APTYTRONG_BE As String = "41"
    Private Const CMD_APTYTRONG_BE_ACK As String = "141"
    Private Const CMD_APTYTRONG_BE_ERROR As String = "241"
    'Cấu hình bể chứa, cột bơm, barem, time synch
    Public Const CMD_CAUHINH_CHXD As String = "11"
    Private Const CMD_CAUHINH_CHXD_ACK As String = "111"
    Private Const CMD_CAUHINH_CHXD_ERROR As String = "211"
    Public Const CMD_CAUHINH_TANK As String = "12"
    Private Const CMD_CAUHINH_TANK_ACK As String = "112"
    Private Const CMD_CAUHINH_TANK_ERROR As String = "212"
    Public Const CMD_CAUHINH_PUMP As String = "13"
    Private Const CMD_CAUHINH_PUMP_ACK As String = "113"
    Private Const CMD_CAUHINH_PUMP_ERROR As String = "213"
    Public Const CMD_CAUHINH_BAREM As String = "51"
    Private Const CMD_CAUHINH_BAREM_ACK As String = "151"
    Private Const CMD_CAUHINH_BAREM_ERROR As String = "251"
    Public Const CMD_TIME_SYNCH As String = "17"
    Private Const CMD_TIME_SYNCH_ACK As String = "117"
    Private Const CMD_TIME_SYNCH_ERROR As String = "217"


    'AGAS cmd ID - Chỉ có 1 lệnh gữi lên S3
    Public Const CMD_S3_PUMP_ENABLE As String = "61"
    Public Const CMD_S3_PUMP_ENABLE_YESNO As String = "62"
    Public Const CMD_S3_PUMP_DISABLE  As String = "63"
    Public Const CMD_S3_PUMP_JOB As String = "65"
    Public Const CMD_S3_PUMP_JOB_CANCEL As String = "67"
    Public Const CMD_S3_PUMP_JOB_STATUS As String = "69"
    Public Const CMD_GET_AUTO_UPDATE_STATUS As String = "71"
    Public Const CMD_SET_AUTO_UPDATE_STATUS As String = "72"
    Public Const CMD_GET_PUMP_MODE As String = "73"
    Public Const CMD_SET_PUMP_MODE As String = "74"
    Public Const CMD_GET_CONNECT_STATUS As String = "75"
    Public Const CMD_SET_CONNECT_STATUS As String = "76"
    Public Const CMD_SET_AUTO_MAIL As String = "78"

    ' KTM POS
    Public Const CMD_KTM_POS_CONFIG As String = "52"
    Public Const CMD_KTM_POS_CONFIG_ACK As String = "152"
    Public Const CMD_KTM_POS_CONFIG_ERROR As String = "252"

    Public Const CMD_KTM_POSWS_OPEN As String = "56"
    Public Const CMD_KTM_POSWS_OPEN_ACK As String = "156"
    Public Const CMD_KTM_POSWS_OPEN_ERROR As String = "256"
    
    Public Const CMD_KTM_POSWS_CLOSE As String = "22"
    Public Const CMD_KTM_POSWS_CLOSE_ACK As String = "122"
    Public Const CMD_KTM_POSWS_CLOSE_ERROR As String = "222"

    Public Const CMD_KTM_POSWS_CHECK As String = "57"
    Public Const CMD_KTM_POSWS_CHECK_ACK As String = "157"
    Public Const CMD_KTM_POSWS_CHECK_ERROR As String = "257"

    Public Const CMD_KTM_PAYMENT_REQUEST As String = "58"
    Public Const CMD_KTM_PAYMENT_REQUEST_ACK As String = "158"
    Public Const CMD_KTM_PAYMENT_REQUEST_ERROR As String = "258"

    Public Const CMD_KTM_GET_DATA As String = "59"
    Public Const CMD_KTM_GET_DATA_ACK As String = "159"
    Public Const CMD_KTM_GET_DATA_ERROR As String = "259"

    Public Const CMD_KTM_SYNC_DATA As String = "60"
    Public Const CMD_KTM_SYNC_DATA_ACK As String = "160"
    Public Const CMD_KTM_SYNC_DATA_ERROR As String = "260"

    Public Const CMD_KTM_SEND_WS As String = "82"
    Public Const CMD_KTM_SEND_WS_ACK As String = "182"
    Public Const CMD_KTM_SEND_WS_ERROR As String = "282"

    Public Const CMD_KTM_GET_POS_DATA As String = "83"
    Public Const CMD_KTM_GET_POS_DATA_ACK As String = "183"
    Public Const CMD_KTM_GET_POS_DATA_ERROR As String = "283"

    Public Const CMD_SYNC_WS_TO_AGAS As String = "84"
    Public Const CMD_SYNC_WS_TO_AGAS_ACK As String = "184"
    Public Const CMD_SYNC_WS_TO_AGAS_ERROR As String = "284"

    Public Const CMD_CLOSE_WS_AGAS_MANUAL As String = "87"
    Public Const CMD_CLOSE_WS_AGAS_MANUAL_ACK As String = "187"
    Public Const CMD_CLOSE_WS_AGAS_MANUAL_ERROR As String = "287"

    ''' <summary>
    ''' Holds tank fields as raw text with no numeric conversion, so a caller must convert before
    ''' doing arithmetic.
    ''' </summary>
    Public Structure TankRecord
        Public temperature As String
        Public Hc As String
        Public Hn As String
        Public VLtt As String
        Public VL15 As String
        Public DataStatus As String
    End Structure

    Public Structure PumpRecord
        Public PumpID As String
        Public DataStatus As String
        Public DataValue As String
    End Structure

    ''' <summary>
    ''' All fields are converted to Double by ParseScadaTankStr, including the status and alarm
    ''' codes.
    ''' </summary>
    Public Structure ScadaTankStr
        Public Temp1 As Double
        Public Temp2 As Double
        Public Temp3 As Double
        Public Temp4 As Double
        Public Temp5 As Double
        Public TempAvg As Double
        Public TotalVolume As Double
        Public WaterVolume As Double
        Public ProductVolume15 As Double
        Public TotalLevel As Double
        Public WaterLevel As Double
        Public CodeStatus As Double
        Public Vmax As Double
        Public AlarmCode As Double
    End Structure

    Public Structure ScadaPumpStr
        Public PumpStatus As String
        Public Price As Double
        Public Volume As Double
        Public Amount As Double
        Public TotalLog As Double
        Public AlarmCode As Double
    End Structure

    ''' <summary>
    ''' Needs at least eleven |-separated fields; indexes 0 to 4 are ignored and 5 to 10 map out of
    ''' order (6 is VLtt, 8 is Hc). Fewer fields raise an index exception.
    ''' </summary>
    Function ParseTankRecord(ByRef msgOut As String) As TankRecord
        Dim TankParts() As String
        TankParts = Split(msgOut, TDH_DataSepr)
        ParseTankRecord.temperature = TankParts(5)
        ParseTankRecord.Hc = TankParts(8)
        ParseTankRecord.Hn = TankParts(9)
        ParseTankRecord.VLtt = TankParts(6)
        ParseTankRecord.VL15 = TankParts(7)
        ParseTankRecord.DataStatus = TankParts(10)
    End Function

    ''' <summary>
    ''' Takes the first three |-separated fields as ID, status and value; extra fields are ignored
    ''' and fewer raise an index exception.
    ''' </summary>
    Function ParsePumpRecord(ByRef msgOut As String) As PumpRecord
        Dim PumpParts() As String
        PumpParts = Split(msgOut, TDH_DataSepr)
        ParsePumpRecord.PumpID = PumpParts(0)
        ParsePumpRecord.DataStatus = PumpParts(1)
        ParsePumpRecord.DataValue = PumpParts(2)
    End Function

    ''' <summary>
    ''' Needs sixteen fields, reads indexes 0 to 11, 14 and 15, and skips 12 and 13. CDbl follows
    ''' the current culture's decimal separator, and a non-numeric field raises
    ''' InvalidCastException.
    ''' </summary>
    Function ParseScadaTankStr(ByRef msgOut As String) As ScadaTankStr
        Dim TankParts() As String
        TankParts = Split(msgOut, TDH_DataSepr)
        ParseScadaTankStr.Temp1 = CDbl(TankParts(0))
        ParseScadaTankStr.Temp2 = CDbl(TankParts(1))
        ParseScadaTankStr.Temp3 = CDbl(TankParts(2))
        ParseScadaTankStr.Temp4 = CDbl(TankParts(3))
        ParseScadaTankStr.Temp5 = CDbl(TankParts(4))
        ParseScadaTankStr.TempAvg = CDbl(TankParts(5))
        ParseScadaTankStr.TotalVolume = CDbl(TankParts(6))
        ParseScadaTankStr.WaterVolume = CDbl(TankParts(7))
        ParseScadaTankStr.ProductVolume15 = CDbl(TankParts(8))
        ParseScadaTankStr.TotalLevel = CDbl(TankParts(9))
        ParseScadaTankStr.WaterLevel = CDbl(TankParts(10))
        '11 = DataStatus
        ParseScadaTankStr.CodeStatus = CDbl(TankParts(11))
        '12, 13 - ko dùng
        ParseScadaTankStr.Vmax = CDbl(TankParts(14))
        ParseScadaTankStr.AlarmCode = CDbl(TankParts(15))
    End Function

    ''' <summary>
    ''' PumpStatus stays text while the next five fields go through CDbl, so six fields are required
    ''' and each numeric one must parse under the current culture.
    ''' </summary>
    Function ParseScadaPumpStr(ByRef msgOut As String) As ScadaPumpStr
        Dim PumpParts() As String
        PumpParts = Split(msgOut, TDH_DataSepr)
        ParseScadaPumpStr.PumpStatus = PumpParts(0)
        ParseScadaPumpStr.Price = CDbl(PumpParts(1))
        ParseScadaPumpStr.Volume = CDbl(PumpParts(2))
        ParseScadaPumpStr.Amount = CDbl(PumpParts(3))
        ParseScadaPumpStr.TotalLog = CDbl(PumpParts(4))
        ParseScadaPumpStr.AlarmCode = CDbl(PumpParts(5))
    End Function

    ''' <summary>
    ''' Returns "0" whatever msg holds, so the check part of every frame is the single character 0.
    ''' </summary>
    Private Function BCC(ByRef msg As String) As String
        BCC = "0"
    End Function

    ''' <summary>
    ''' Prepends one byte of value 1 by reversing, growing by one slot, filling the new last slot
    ''' and reversing back: [A,B] becomes [B,A,1] and then [1,A,B].
    ''' </summary>
    Private Sub AddSOH(ByRef data() As Byte)
        Array.Reverse(data)
        ReDim Preserve data(data.Length)
        data(UBound(data)) = 1 'asc(1)=SOH
        Array.Reverse(data)
    End Sub

    ''' <summary>
    ''' Drops the first byte with the same reverse-shrink-reverse steps, so the array ends one byte
    ''' shorter.
    ''' </summary>
    Private Sub RemoveSOH(ByRef data() As Byte)
        Array.Reverse(data)
        ReDim Preserve data(data.Length - 2)
        Array.Reverse(data)
    End Sub

    Function getErrDescription(ByRef ErrCode As String, ByRef ErrInFo As String) As String
        Dim errStr As String
        'KQ lỗi do client socket gửi về
        Select Case ErrCode
            Case "-1" 'Lỗi tham số kết nối GasSV
                errStr = "Sai hoặc chưa có cấu hình tham số kết nối TĐH"
            Case "-2" 'Sai hoặc hệ thống TĐH bị treo
                errStr = "Không kết nối được với máy tính TĐH (socket level)"
            Case "-3" 'Sai thông tin xác thực kết nối TĐH
                errStr = "Sai thông tin xác thực kết nối TĐH (socket level)"
            Case "-4" 'Socket read timeout
                errStr = "Socket read timeout"
            Case "-9" 'Lỗi đọc dữ liệu từ TĐH
                errStr = "Lỗi đọc dữ liệu từ hệ thống TĐH (socket level)"
            Case "20" 'Lỗi chốt số liệu
                errStr = "Lỗi chốt số liệu"
            Case "310" 'Lỗi Authentication
                errStr = "Lỗi Authentication"
            Case "311" 'Lỗi Session ID
                errStr = "Lỗi Session ID không đúng"
            Case "312" 'Lỗi Data khung truyền
                errStr = "Lỗi Data khung truyền"
                'KQ lỗi do 1 program thao tác lên trên DataBase gứi về
            Case "410" 'Kết nối được cột bơm
                errStr = "Kết nối cột bơm thành công!"
            Case "411" 'Cột bơm đang chạy? --> lỗi ngoài họng --> ko cho chốt
                errStr = "Lỗi cột bơm ngoài họng không cho phép chốt (PumpRunning ???)"
            Case "412" 'Time out
                errStr = "Lỗi truyền thông cột bơm (PumpTimeOut ???)"
            Case "413" 'Lỗi Áp giá
                errStr = "Không chốt được số liệu (PumpNoResponse)"
            Case "414" 'Ko mở được cột bơm?
                errStr = "Cột bơm không điều khiển được (PumpUncontrolable)"
            Case "415" 'Số liệu cột bơm không thay đổi
                errStr = "Lỗi số liệu"
            Case "416" 'Số tổng bất thường
                errStr = "Nhảy số tổng cột bơm"
            Case "417" 'Không đọc được
                errStr = "Không đọc được số liệu cột bơm"
            Case "421" 'Lỗi truyền thông bồn
                errStr = "Lỗi truyền thông bể chứa"
            Case "441" 'Gíá trị null
                errStr = "Giá trị Null"
            Case "442" 'Trường ko tồn tại
                errStr = "Trường không tồn tại"
            Case "443" 'giá trị không hợp lệ
                errStr = "Giá trị không hợp lệ"
            Case "444" 'ko ghi đc vào Db
                errStr = "Không ghi được vào DataBase"
            Case "480" 'Lỗi chung: chưa xác định được nhiều tham số
                errStr = "Lỗi dữ liệu đầu vào"
            Case "481" 'AGAS Lỗi không xác định được lý do
                errStr = "Agas không xử lý được thông tin"
            Case "482" 'Lỗi POS (400) trai payment loi: <return_content>...</return_content>
                errStr = "Lỗi phát sinh tại POS"
            Case "485" 'Chưa cấu hình POS tại AGAS
                errStr = "Chưa cấu hình POS tại AGAS"
            Case Else
                ' Only codes longer than "482" reach here, since the exact value matches its own
                ' Case. For example "482abc" returns "@ERROR(482) 482abc" without ErrInFo.
                If ErrCode.StartsWith("482") Then
                    Return RET_ERROR_ID & "482) " & ErrCode
                End If
                errStr = "Error code TĐH chưa có chú giải"
        End Select
        ' For example, code 421 with empty info gives "@ERROR(421) Lỗi truyền thông bể chứa. "
        ' with a trailing space.
        getErrDescription = RET_ERROR_ID & ErrCode & ") " & errStr & ". " & ErrInFo
    End Function

    ''' <summary>
    ''' Returns the raw reply frame on success. On failure it returns "&lt;code&gt;^^&lt;text&gt;",
    ''' where -4 is an auth read failure, -3 a rejected auth, -9 a failed response read and -2 any
    ''' other exception. TDHMsgParse reads only the first two parts of that string.
    ''' </summary>
    Private Function TDHSendMsg(ByRef svr As String, ByRef tPort As Int32, _
                                ByRef msgIn As String, ByRef AuthKey As String, ByRef mRepeat As Int32, _
                                ByRef waitSeconds As Int32, ByRef readSeconds As Int32, _
                                UnicodeEncoding As Boolean, _
                                ByRef msgZALTALIO As String) As String

        Dim msgRet As String, ok As Boolean, byt() As Byte, msgErr As String
        Dim client As TcpClient = Nothing, stream As NetworkStream = Nothing
        Dim msg As String, tt As String
        Try
            Dim n As Int32, frameStr As String = ""
            Dim strRead As String
            Dim I As Int16, fOK As Boolean

            msgRet = ""
            ok = False
            frameStr = ""
            'Different way accessing socket to avoid app throw a time out exception
            'Use wait socket connect option to avoid App throw a timeout exception if non-response

            If (waitSeconds > 0) Then
                client = myTimeOutSocket.Connect(svr, tPort, waitSeconds * 1000)
            Else
                client = New TcpClient(svr, tPort)
            End If

            ' ReDim with this value as the upper bound later gives 1025-byte buffers.
            client.ReceiveBufferSize = 1024
            stream = client.GetStream

            '**** 1. WRITE AUTH KEY - READ AUTH KEY ACK
            msg = CMD_AUTH & PART_SEPR & AuthKey
            ' With auth key K the frame is 10^^K^^0^^ followed by the EOT character.
            msg = msg & PART_SEPR & BCC(msg) & LINE_EOT
            'SOH required go with some special UNICODE WCHAR characters 
            '(unicode 2 bytes div into 2 ASCII chars) when sending but don't know how many 00 byte!!
            If UnicodeEncoding Then
                byt = Encoding.Unicode.GetBytes(msg)
                AddSOH(byt)
            Else
                byt = Encoding.ASCII.GetBytes(msg)
            End If
            stream.Write(byt, 0, byt.Length)
            stream.Flush()

            '**** 2. READ AUTH KEY/
            ReDim byt(client.ReceiveBufferSize)
            ' The auth reply always gets a fixed four-second limit, independent of waitSeconds and
            ' readSeconds.
            stream.ReadTimeout = 4000
            Try
                n = stream.Read(byt, 0, byt.Length)
            Catch exr As Exception
                stream.Close()
                client.Close()
                Return "-4" & PART_SEPR & " Lỗi quá thời gian đọc Socket AGAS: 4 giây"
            End Try

            strRead = String.Empty
            If UnicodeEncoding Then
                RemoveSOH(byt)
                ' After RemoveSOH drops the leading byte, only n - 1 bytes are decoded: a reply
                ' [1,'O',0,'K',0] with n = 5 decodes four bytes to "OK".
                strRead = Encoding.Unicode.GetString(byt, 0, n - 1)
            Else
                strRead = Encoding.ASCII.GetString(byt, 0, n)
            End If

            ' A reply such as 110^^S puts S into strRead, and S becomes the prefix of the command
            ' frame. A reply of 110 with no separator makes the (1) index throw, which the outer
            ' Catch turns into -2.
            If Split(strRead, PART_SEPR)(0) = CMD_AUTH_ACK Then
                strRead = Split(strRead, PART_SEPR)(1)
            Else
                stream.Close()
                client.Close()
                client = Nothing
                ' The whole unparsed reply goes back after -3, so TDHMsgParse shows only its first
                ' ^^ part as info.
                Return "-3" & PART_SEPR & strRead
            End If

            '**** 3. MSG_IN
            fOK = False
            Dim sOK As Boolean, strmsgTXT As String, strmsgTYP As String, I1 As Int16

            sOK = False
            strmsgTXT = ""
            strmsgTYP = ""
            I1 = 0

            ' msgIn already holds CMD^^msg, so the frame is "<session>^^<CMD>^^<msg>^^0^^"
            ' followed by EOT. msgZALTALIO receives this exact text.
            msg = strRead & PART_SEPR & msgIn
            msg = msg & PART_SEPR & BCC(msg) & LINE_EOT
            msgZALTALIO = msg

            'SOH required go with some special UNICODE WCHAR characters 
            '(unicode 2 bytes div into 2 ASCII chars) when sending but don't know how many 00 byte!!
            If UnicodeEncoding Then
                byt = Encoding.Unicode.GetBytes(msg)
                AddSOH(byt)
            Else
                byt = Encoding.ASCII.GetBytes(msg)
            End If
            stream.Write(byt, 0, byt.Length)
            stream.Flush()

            ReDim byt(client.ReceiveBufferSize)

            '**** 4. READ RESPONSE     
            stream.ReadTimeout = readSeconds * 1000
            Try
                ' The loop reads at most 10 chunks and appends each one to frameStr. It stops once
                ' a chunk contains EOT.
                Do While Not fOK And I < 10
                    n = stream.Read(byt, 0, byt.Length)
                    If UnicodeEncoding Then
                        ' Each Unicode chunk runs RemoveSOH on the shared buffer, so every later
                        ' Read uses a buffer one byte shorter than the one before.
                        RemoveSOH(byt)
                        strmsgTXT = Encoding.Unicode.GetString(byt, 0, n - 1)
                    Else
                        strmsgTXT = Encoding.ASCII.GetString(byt, 0, n)
                    End If

                    ' EOT is searched in the current chunk only, and the whole chunk, EOT and any
                    ' bytes after it included, is appended to frameStr.
                    If strmsgTXT.IndexOf(EOT) >= 0 Then
                        fOK = True
                    End If
                    ' If the peer closes, Read returns 0; the ASCII branch then appends empty
                    ' chunks until ten reads pass, and the Unicode decode of -1 bytes throws. Both
                    ' paths end in the -9 result.
                    frameStr = frameStr & strmsgTXT
                    I = I + 1
                Loop
                ' Ten reads without EOT count as a failure.
                If Not fOK Then
                    ok = False
                    msgErr = msgErr & "^^EOT not found"
                Else
                    ok = True
                End If
            Catch ioEx As Exception
                ok = False
                msgErr = msgErr & PART_SEPR & ioEx.ToString
            End Try


            stream.Close()
            client.Close()
            client = Nothing
            If ok Then
                Return frameStr
            Else
                ' Only the last chunk read goes into the -9 text, and the seconds shown are taken
                ' from waitSeconds.
                Return "-9" & PART_SEPR & strmsgTXT & " Lỗi quá thời gian đợi kết quả trả về từ AGAS: " & CStr(waitSeconds) & " giây"
            End If
        Catch ex As Exception
            If stream IsNot Nothing Then stream.Close()
            If client IsNot Nothing Then client.Close()
            ' Connect, write or decode failures outside the inner Try land here, and the exception
            ' text follows -2. TDHMsgParse keeps only the text before any further ^^ in it.
            Return "-2" & PART_SEPR & ex.ToString
        End Try
    End Function

    Function TDHExecute(ByRef ConnectStr As String, ByRef CMD As String, _
                                ByRef msg As String, ByRef repeatT As Int32, _
                                ByRef waitSeconds As Int32, _
                                Optional ByRef readSeconds As Int32 = 15, _
                                Optional ByRef msgTDH As String = "", _
                                Optional ByRef msgZALTALIO As String = "", _
                                Optional ByVal UnicodeEncoding As Boolean = False) As String

        Dim connStr() As String

        connStr = Split(ConnectStr, TDH_msgSepr) ' param 1: chuoi ket noi, 2: Dau noi

        ' Fewer than three parts means no server, port or key, so nothing is sent and "@ERROR(-1)
        ' ..." is returned.
        If UBound(connStr) < 2 Then
            Return getErrDescription("-1", "")
        End If
        ' The command and its message are joined with ^^ here, so msg must not repeat the command
        ' ID.
        msgTDH = TDHSendMsg(connStr(0), connStr(1), CMD & PART_SEPR & msg, connStr(2), repeatT, waitSeconds, readSeconds, UnicodeEncoding, msgZALTALIO)
        Return TDHMsgParse(CMD, msgTDH)
    End Function

    ''' <summary>
    ''' Splits on ^^ and branches on the first part. Every branch reads rParts(1), so the input must
    ''' contain at least one separator or an index exception is raised.
    ''' </summary>
    Private Function TDHMsgParse(ByRef CMD As String, ByRef TDHResult As String) As String
        Dim rParts() As String, rMsgOK As String
        rParts = Split(TDHResult, PART_SEPR)
        rMsgOK = ""
        Select Case rParts(0)
            ' These are the local failure codes from TDHSendMsg; the second part carries the
            ' detail text.
            Case "-2", "-3", "-4", "-9"
                Return getErrDescription(rParts(0), rParts(1))
            Case CMD_TANK_CLOSE_ACK, _
                 CMD_PUMP_CLOSE_ACK, _
                 CMD_TANK_SCADA_ACK, _
                 CMD_PUMP_SCADA_ACK, _
                 CMD_APGIA_COTBOM_ACK, _
                 CMD_APTYTRONG_BE_ACK, _
                 CMD_CAUHINH_CHXD_ACK, _
                 CMD_CAUHINH_TANK_ACK, _
                 CMD_CAUHINH_BAREM_ACK, _
                 CMD_CAUHINH_PUMP_ACK, _
                 CMD_TIME_SYNCH_ACK, _
                 CMD_CHANGE_PASSWORD_ACK, _
                 "610", "620", "630", "650", "670", "690", _
                 "171", "172", "177", "178", "173", "174", "175", "176", "177", "178", _
                 CMD_KTM_POS_CONFIG_ACK, _
                 CMD_KTM_POSWS_CLOSE_ACK, _
                 CMD_KTM_POSWS_OPEN_ACK, _
                 CMD_KTM_POSWS_CHECK_ACK, _
                 CMD_KTM_PAYMENT_REQUEST_ACK, _
                 CMD_KTM_GET_DATA_ACK, _
                 CMD_KTM_SYNC_DATA_ACK, _
                 CMD_KTM_SEND_WS_ACK, _
                 CMD_KTM_GET_POS_DATA_ACK, _
                 CMD_SYNC_WS_TO_AGAS_ACK, _
                 CMD_CLOSE_WS_AGAS_MANUAL_ACK

                ' A reply such as 131^^DATA^^0^^ followed by EOT returns DATA; parts after the
                ' second are dropped.
                rMsgOK = rParts(1)
                'Error do program zaltalio gửi về
            Case CMD_TANK_CLOSE_ERROR, _
                 CMD_PUMP_CLOSE_ERROR, _
                 CMD_TANK_SCADA_ERROR, _
                 CMD_PUMP_SCADA_ERROR, _
                 CMD_APGIA_COTBOM_ERROR, _
                 CMD_APTYTRONG_BE_ERROR, _
                 CMD_CAUHINH_CHXD_ERROR, _
                 CMD_CAUHINH_TANK_ERROR, _
                 CMD_CAUHINH_BAREM_ERROR, _
                 CMD_CAUHINH_PUMP_ERROR, _
                 CMD_TIME_SYNCH_ERROR, _
                 CMD_CHANGE_PASSWORD_ERROR, _
                 "611", "621", "631", "651", "671", "691", _
                 "271", "272", "277", "278", "273", "274", "275", "276", "277", "278", _
                 CMD_KTM_POS_CONFIG_ERROR, _
                 CMD_KTM_POSWS_CLOSE_ERROR, _
                 CMD_KTM_POSWS_OPEN_ERROR, _
                 CMD_KTM_POSWS_CHECK_ERROR, _
                 CMD_KTM_PAYMENT_REQUEST_ERROR, _
                 CMD_KTM_GET_DATA_ERROR, _
                 CMD_KTM_SYNC_DATA_ERROR, _
                 CMD_KTM_SEND_WS_ERROR, _
                 CMD_KTM_GET_POS_DATA_ERROR, _
                 CMD_SYNC_WS_TO_AGAS_ERROR, _
                 CMD_CLOSE_WS_AGAS_MANUAL_ERROR
                ' For server-side errors the second part is the error code, e.g. 221^^411 gives
                ' the "PumpRunning" description.
                Return getErrDescription(rParts(1), "")
            Case Else
                ' An unrecognised first part gives an empty code, so the generic description is
                ' used and the second part becomes the info text.
                Return getErrDescription("", rParts(1))
        End Select
        Return rMsgOK
    End Function

    Function IsTDHError(ByRef r As String) As Boolean
        ' True only when r begins with the full seven-character @ERROR( prefix; payload strings
        ' never start with it unless the server sends that text.
        IsTDHError = (Left(r, Len(RET_ERROR_ID)) = RET_ERROR_ID)
    End Function

    Function ExtractErrMsg(ByRef r As String) As String
        ' Keeps all but the first six characters, so the opening bracket stays: "@ERROR(421) X"
        ' gives "(421) X".
        ExtractErrMsg = Right(r, Len(r) - (Len(RET_ERROR_ID) - 1))
    End Function

    ''' <summary>
    ''' This path sends the message bytes exactly as given, with no auth, framing or SOH, and sets
    ''' no timeouts. Connect and read exceptions reach the caller.
    ''' </summary>
    Public Function SendSocketMessage(ByVal server As String, ByVal port As Int32, _
                               ByVal message As String, ByVal encoding As Text.Encoding) As String
        Dim client As TcpClient, stream As NetworkStream = Nothing
        client = New TcpClient(server, port)
        Try
            Dim [byte]() As Byte = encoding.GetBytes(message)
            stream = client.GetStream
            stream.Write([byte], 0, [byte].Length)
            ' A 2049-byte buffer is reused for each read, and each chunk is decoded on its own
            ' before being appended.
            ReDim [byte](2048)
            SendSocketMessage = String.Empty
            Dim i As Int16, fOK As Boolean
            fOK = False
            i = 0
            Do While Not fOK And i < 10
                Dim n As Int32
                n = stream.Read([byte], 0, [byte].Length)
                SendSocketMessage = SendSocketMessage & encoding.GetString([byte], 0, n)
                ' The test runs on the whole accumulated text and needs EOT after index 0, so a
                ' reply starting with EOT does not stop the loop; it ends then only after ten
                ' reads.
                If SendSocketMessage.IndexOf(EOT) > 0 Then
                    fOK = True
                End If
                i = i + 1
            Loop
        Finally
            If stream IsNot Nothing Then stream.Close()
            client.Close()
        End Try
    End Function

End Module
