' Shared helpers for talking to a device through the FTDI D2XX driver, plus settings and utilities
' used around that exchange. Outgoing frames get an additive checksum from AddBcc, and parameters
' are encoded as two ASCII hex digits. WaitAndRcvtLoop polls the driver and collects a reply, and
' ChkBcc can then verify its checksum. GetLangInfo turns the Windows locale into the language and
' area codes that GetDefaultDate takes. Logging is off until bgLog is set, and it also needs
' sLogPath, since every helper that fails writes its error through WriteLogFile.
Option Explicit On

Imports System.IO

Module modABPM
#Region "-------------- 定数定義 ------------------"

    ' VID/PID
    Public Const TM2431 As String = "TM-2431"
    Public Const UA767PC As String = "UA-767PC"
    Public Const UB511USB As String = "UB-511USB"

    ''' <summary>
    ''' Kept as four uppercase hex digits; ChgVidPid yields eight, so the two forms differ in width
    ''' when compared as strings.
    ''' </summary>
    Public Const VID As String = "0DBC"
    Public Const PID As String = "0003"

    ' 言語
    Public Const JA As String = "ja"
    Public Const EN As String = "en"
    Public Const FR As String = "fr"
    Public Const ES As String = "es"
    Public Const ZH As String = "zh"
    Public Const RU As String = "ru"

    ' 地域
    Public Const JP As String = "JP"
    Public Const US As String = "US"
    Public Const UK As String = "GB"
    Public Const FRR As String = "FR"
    Public Const ESS As String = "ES"
    Public Const CN As String = "CN"
    Public Const RUU As String = "RU"

    ' 制御コード
    Public Const ACK As Byte = &H6  ' 肯定応答
    Public Const NAK As Byte = &H15 ' 否定応答
    Public Const ENQ As Byte = &H5  ' 送信開始要求
    Public Const EOT As Byte = &H4  ' 送信終了通知
    ''' <summary>
    ''' WaitAndRcvtLoop expects SH at index 0 of a reply, and AddBcc starts summing at index 1, so
    ''' this byte is never part of the checksum.
    ''' </summary>
    Public Const SH As Byte = &H1  ' コマンドの開始表示
    Public Const SX As Byte = &H2  ' データの開始表示
    Public Const XON As Byte = &H11  ' 送信動作再開
    Public Const XOFF As Byte = &H13  '送信動作中断

#End Region

#Region "-------------- グローバル変数 ------------------"
    ''' <summary>
    ''' Directory only, without a trailing separator, because WriteLogFile adds the backslash
    ''' itself.
    ''' </summary>
    Public sLogPath As String
    ''' <summary>
    ''' Defaults to False, so nothing is written to disk until a caller turns it on.
    ''' </summary>
    Public bgLog As Boolean

    ''' <summary>
    ''' GetLangInfo has ByRef parameters with these same names, which hide these fields, so they are
    ''' filled only if a caller passes them in.
    ''' </summary>
    Public sLang As String
    Public sArea As String
#End Region

#Region "-------------- メソッド/関数定義 --------------"

    Public Function timeGetTime() As Long
        ' Milliseconds since system start as a 32-bit value widened to Long; callers use only
        ' differences between two readings.
        Return Environment.TickCount
    End Function

    ''' <summary>
    ''' ログファイルを出力する関数
    ''' </summary>
    ''' <param name="sWriteMsg">出力文字列</param>
    ''' <remarks>日付変更時にはログファイルも自動で更新する</remarks>
    Public Sub WriteLogFile(ByVal sWriteMsg As String)

        If bgLog = False Then Exit Sub

        '' ログファイルが存在しない場合には、新規オープンされる
        Dim LogFile As FileStream
        ' The name holds the current date as yyyyMMdd, so the first write after midnight starts a
        ' new file. OpenWrite creates a missing file and opens an existing one without truncating
        ' it, positioned at offset 0.
        LogFile = File.OpenWrite(sLogPath & "\" & "CommABPM_" & Format(Now, "yyyyMMdd") & ".log")
        Dim logWriter As New StreamWriter(LogFile, System.Text.Encoding.GetEncoding(932))

        ' Needed because the stream opens at offset 0; without this seek each message would
        ' overwrite the start of the day's file.
        logWriter.BaseStream.Seek(0, SeekOrigin.End)
        logWriter.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & _
                            sWriteMsg)
        logWriter.Flush()

        ' Closing the writer also closes the FileStream; there is no handler, so an I/O exception
        ' reaches the caller.
        logWriter.Close()
    End Sub


    ''' <summary>
    ''' BCCデータ生成関数
    ''' </summary>
    ''' <param name="buf">BCCデータ</param>
    ''' <returns>True/False(成功/失敗)</returns>
    ''' <remarks>
    ''' 配列の最後に加算合計値を生成(1バイト)加算経路は0番目（SHの後）から最後の数値の手前まで（通常は、ACK/NAK）
    ''' </remarks>
    Public Function AddBcc(ByRef buf() As Byte) As Boolean
        Dim bytTotal As Long
        AddBcc = False
        On Error GoTo ErrorHandler
        ' Sums from index 1 to the second-to-last slot, so the caller must leave the last slot
        ' free. Example: {SH, &H30, &H31, 0} sums &H30 + &H31 = 97, and 97 goes into the last
        ' slot.
        For Ln As Integer = 1 To UBound(buf) - 1
            bytTotal = bytTotal + buf(Ln)
        Next
        buf(UBound(buf)) = CByte(bytTotal Mod 256)

        ' Returns before the label, so the handler runs only on an error; then it logs and the
        ' function returns False.
        Return True
ErrorHandler:
        WriteLogFile("Err AddBcc:" & Err.Description)
    End Function
    ''' <summary>
    ''' BCCチェック関数
    ''' </summary>
    ''' <param name="buf">BCCデータ</param>
    ''' <param name="nOffSet">オフセットサイズ</param>
    ''' <returns>True/False(一致/不一致)</returns>
    ''' <remarks>
    ''' 配列の最後に加算合計値を比較
    ''' 加算経路はSHの次（あるオフセットサイズ）から最後の数値の手前まで（通常は、ACK/NAK）
    ''' </remarks>
    Public Function ChkBcc(ByVal buf() As Byte, ByVal nOffSet As Integer) As Boolean
        Dim bytTotal As Long
        ChkBcc = False
        On Error GoTo ErrorHandler
        ' With nOffSet 0 this covers the same range that AddBcc fills; a larger offset skips that
        ' many more leading bytes. Bytes summing to 300 must end with 300 Mod 256 = 44.
        For Ln As Integer = nOffSet + 1 To UBound(buf) - 1
            bytTotal = bytTotal + buf(Ln)
        Next
        If buf(UBound(buf)) = CByte(bytTotal Mod 256) Then
            Return True
        Else
            Return False
        End If
        Exit Function
ErrorHandler:
        WriteLogFile("Err ChkBcc:" & Err.Description)
    End Function
    ''' <summary>
    ''' パラメーター送信時、サイズ分割をバイトデータと変換する関数
    ''' </summary>
    ''' <param name="nPara">変換対象数値</param>
    ''' <param name="byTmp1">変換第一バイト</param>
    ''' <param name="bytmp2">変換第二バイト</param>
    ''' <returns>True/False(成功/失敗)</returns>
    ''' <remarks>
    ''' ２バイトとなるようゼロ埋めをする
    ''' 結果は、（例）１d（10進数）→0x1d→"1d"→Byte("1") Byte("d") 変換
    ''' </remarks>
    Public Function TransAsciiToByte(ByVal nPara As Integer, ByRef byTmp1 As Byte, ByRef bytmp2 As Byte) As Boolean
        Try
            ' Hex gives uppercase digits, and "00" pads short results; Right keeps only the low
            ' two digits. Example: 29 gives "1D", so the bytes are &H31 and &H44. 300 (&H12C)
            ' gives "2C", and -1 gives "FF".
            Dim s As String = Microsoft.VisualBasic.Right("00" & Hex(nPara), 2)
            byTmp1 = CByte(AscW(Microsoft.VisualBasic.Left(s, 1)))
            bytmp2 = CByte(AscW(Microsoft.VisualBasic.Right(s, 1)))
        Catch ex As Exception
            ' A failure shows a message box rather than writing to the log.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' FTDIの製品IDを文字列に変換する関数
    ''' </summary>
    ''' <param name="lngFT_Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFtType(ByVal lngFT_Type As Long) As String

        Dim sFT_Type As String = ""

        ' The Long is compared with string cases through implicit conversion; any value from 0 to
        ' 5 gets a name, and every other value returns an empty string.
        Select Case lngFT_Type

            Case "0"
                sFT_Type = "FT232/245BM"
            Case "1"
                sFT_Type = "FT232/245AM"
            Case "2"
                sFT_Type = "FT8U100AX"
            Case "3"
                sFT_Type = "Unknown"
            Case "4"
                sFT_Type = "FT2232C"
            Case "5"
                sFT_Type = "FT232R"
            Case Else

        End Select

        Return sFT_Type
    End Function
    ''' <summary>
    ''' ベンダーID/プロダクトIDを文字列に変換する関数
    ''' </summary>
    ''' <param name="ID">ID番号</param>
    ''' <returns>文字列8桁（ゼロ埋め）</returns>
    ''' <remarks></remarks>
    Public Function ChgVidPid(ByVal ID As Integer) As String
        Dim sName As String = Hex(ID)
        ' Left-pads to eight digits. &H0DBC gives "00000DBC"; negative values already give eight
        ' digits from Hex.
        Do While Len(sName) < 8
            sName = "0" & sName
        Loop
        Return sName
    End Function

    Public Function WaitAndRcvtLoop(ByVal _FT_Handle As Integer, ByVal nMaxTimeOut As Integer, ByVal nMaxRetry As Integer, ByVal nSleep As Integer, ByVal bMeasData As Boolean, _
                    ByRef nRetry As Integer, ByRef bRetry As Boolean, ByRef byteData() As Byte, _
                    Optional ByVal nChkSize As Integer = 6, Optional ByVal bNotErr As Boolean = False) As Boolean

        Dim nGetSize As Integer = 0
        Dim i As Integer
        Dim nRemainSize As Integer = 0

        Dim numBytesToRead As Integer
        Dim tmpByteData() As Byte
        Dim numBytesRead As Integer
        Dim ftdiStatus As Integer
        Dim sLogName As String

        Dim f1, f2 As Long

        ' Taken once before the loop, so nMaxTimeOut bounds the whole call, not the gap between
        ' bytes.
        f2 = modABPM.timeGetTime

        Do
            '　受信データサイズを取得する
            ftdiStatus = D2XX_Unit_NET.FT_GetQueueStatus(_FT_Handle, numBytesToRead)
            ' A failed status is only logged, and the loop goes on with whatever numBytesToRead
            ' holds.
            If ftdiStatus <> FT_OK AndAlso bNotErr = False Then
                sLogName = "Err WaitAndRcvtLoop:FT_GetQueueStatus:" & Format(ftdiStatus, "")
                modABPM.WriteLogFile(sLogName)
            End If

            If numBytesToRead <> 0 Then
                nGetSize = nGetSize + numBytesToRead
                ReDim tmpByteData(numBytesToRead - 1)
                ftdiStatus = D2XX_Unit_NET.FT_Read_Bytes(_FT_Handle, tmpByteData(0), numBytesToRead, numBytesRead)
                If ftdiStatus <> FT_OK Then
                    If bNotErr = False Then
                        modABPM.WriteLogFile("Err RcvAndStoreData:FT_Read_Bytes:" & Format(ftdiStatus, ""))
                    End If
                    Return False
                End If
                ' Grows the caller's array to the total received so far, and each read is copied
                ' after the bytes already held. Because nGetSize starts at 0, any earlier content
                ' past the new data is cut off.
                ReDim Preserve byteData(nGetSize - 1)
                For i = 0 To numBytesToRead - 1
                    byteData(nGetSize - numBytesToRead + i) = tmpByteData(i)
                Next

                '　チェックモード
                '　ACK NAK受信を優先する
                If bMeasData = False AndAlso nGetSize >= nChkSize Then
                    Exit Do
                Else
                    ' A reply with SH first and NAK at index 5 ends the wait at once, with bRetry
                    ' False.
                    If nGetSize >= 6 AndAlso (byteData(0) = SH And byteData(5) = NAK) Then
                        bRetry = False
                        Return True
                    Else
                        '　測定値受信時　（データ長以上の処理）
                        Dim nDataMojisuu As Integer = 0
                        If bMeasData = True And nGetSize >= 14 Then
                            nDataMojisuu = 16
                            ' Bytes 10 to 13 are read as four ASCII hex digits that give the data
                            ' length, and 16 is added for the fixed part. Example: "002A" is 42,
                            ' so the loop waits for 58 bytes. Characters that are not hex make
                            ' CInt throw, and there is no handler here.
                            nRemainSize = nDataMojisuu + CInt("&H" & Chr(byteData(10)).ToString & Chr(byteData(11)).ToString & Chr(byteData(12)).ToString & Chr(byteData(13)).ToString)
                            If nGetSize >= nRemainSize Then
                                Exit Do
                            End If
                        End If
                    End If
                End If

            End If
            '　指定されたミリ秒以上、処理されなかった場合にはエラーとする
            f1 = modABPM.timeGetTime
            ' On timeout nRetry, which the caller holds across calls, is increased. Returning True
            ' with bRetry True asks the caller to resend; only reaching nMaxRetry returns False.
            If f1 - f2 >= nMaxTimeOut Then
                '　指定回数以上エラーの場合には、False/失敗を返す
                nRetry = nRetry + 1
                If nRetry >= nMaxRetry Then
                    If bNotErr = False Then
                        sLogName = "Err WaitAndRcvtLoop:Rcv TimeOut"
                        modABPM.WriteLogFile(sLogName)
                    End If
                    bRetry = False
                    Return False
                Else
                    bRetry = True
                    Return True
                End If
            End If
            ' Polling is five times slower while waiting for measurement data.
            D2XX_Unit_NET.Sleep(CInt(IIf(bMeasData = True, nSleep * 5, nSleep)))
        Loop
        ' Reached only through Exit Do, meaning a complete reply; byteData holds all bytes read,
        ' which may be more than needed.
        bRetry = False
        Return True
    End Function
    Public Function GetLangInfo(ByRef sLang As String, ByRef sArea As String) As Boolean

        Dim rgkey As Microsoft.Win32.RegistryKey
        rgkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey( _
            "Control Panel\International", False)

        Dim sResult As String
        ' The value is the eight-digit hex LCID string, matched below exactly as written.
        sResult = rgkey.GetValue("Locale").ToString
        rgkey.Close()

        Select Case sResult
            Case "00000411"
                ' 日本語：入力済
                sLang = JA
                sArea = JP

            Case "00000409"
                ' 英語
                ' 米国
                sLang = EN
                sArea = US

            Case "00000809"
                ' 英語
                ' 英国
                sLang = EN
                sArea = UK

            ' Canadian French maps to area FR as well.
            Case "0000040C", "00000C0C"
                ' フランス語
                ' フランス、カナダ
                sLang = FR
                sArea = FRR

            ' These Spanish locale codes all map to area ES.
            Case "00000C0A", "0000080A", "0000200A", "0000240A", "0000280A", _
               "00002C0A", "0000300A", "0000340A", "0000380A", "00003C0A", _
               "0000400A"
                ' スペイン語
                sLang = ES
                sArea = ESS

            Case "00000804"
                ' マンダリン中国語
                ' 中国
                sLang = ZH
                sArea = CN

            Case "00000419"
                ' ロシア、ロシア
                sLang = RU
                sArea = RUU

            ' Any locale not listed falls back to British English.
            Case Else
                ' 英語
                ' 英国
                sLang = EN
                sArea = UK
        End Select

        Return True
    End Function
    ''' <summary>
    ''' 日付時間チェック関数
    ''' </summary>
    ''' <param name="sYY">年</param>
    ''' <param name="sMM">月</param>
    ''' <param name="sDD">日</param>
    ''' <param name="sHH">時</param>
    ''' <param name="sNN">分</param>
    ''' <returns>True/False(正規の日付/異常な日付)</returns>
    ''' <remarks>
    ''' 一応、DateTime.TryPars関数で取得すれば、不正な時間は省かれるが
    ''' </remarks>
    Friend Function ChkCorrectDateTime(ByVal sYY As String, ByVal sMM As String, _
                                       ByVal sDD As String, ByVal sHH As String, _
                                       ByVal sNN As String) As Boolean
        Try
            Dim YYYY As Integer = CInt(sYY)
            Dim MM As Integer = CInt(sMM)
            Dim DD As Integer = CInt(sDD)
            Dim HH As Integer = CInt(sHH)
            Dim NN As Integer = CInt(sNN)

            ' Years below 1900 are rejected, with no upper limit; text that CInt cannot convert is
            ' caught below, and the function returns False.
            If YYYY < 1900 Then
                Return False
            End If
            If (1 > MM Or MM > 12) Then
                Return False
            End If
            Select Case MM
                Case 1, 3, 5, 7, 8, 10, 12
                    If (1 > DD Or DD > 31) Then
                        Return False
                    End If
                Case 4, 6, 9, 11
                    If (1 > DD Or DD > 30) Then
                        Return False
                    End If
                Case 2
                    Dim nLeap As Boolean = False
                    ' Gregorian rule: a century year is a leap year only if it is divisible by
                    ' 400, so 1900 allows 28 days in February and 2000 allows 29.
                    If YYYY Mod 100 = 0 Then
                        If YYYY Mod 400 = 0 Then
                            nLeap = True
                        Else
                            nLeap = False
                        End If
                    ElseIf YYYY Mod 4 = 0 Then
                        nLeap = True
                    Else
                        nLeap = False
                    End If
                    If nLeap = True Then
                        If (1 > DD Or DD > 29) Then
                            Return False
                        End If
                    Else
                        If (1 > DD Or DD > 28) Then
                            Return False
                        End If
                    End If

            End Select
            ' Hours must be 0 to 23 and minutes 0 to 59; seconds are not checked.
            If (0 > HH Or HH >= 24) Then
                Return False
            End If
            If (0 > NN Or NN >= 60) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' 言語・地域により設定計の初期値を返す
    ''' </summary>
    ''' <param name="sLang">言語</param>
    ''' <param name="sArea">地域</param>
    ''' <returns>日付時間値(2001/01/01 00:00:00)</returns>
    ''' <remarks></remarks>
    Friend Function GetDefaultDate(ByVal sLang As String, ByVal sArea As String, _
                                   ByVal sFormat As System.Globalization.CultureInfo) As DateTime

        ' Every branch gives 2001-01-01 00:00, parsed in the field order of that locale; "fr", "es",
        ' "ru" and any language not listed take it day first.
        Select Case sLang
            Case JA
                ' In ParseExact a "/" in the pattern matches the date separator of sFormat, and
                ' ":" matches its time separator. Parsing therefore succeeds only when that
                ' culture uses these characters; "-" and the trailing "00" are literals.
                Return DateTime.ParseExact("2001/01/01 00:00:00", "yyyy/MM/dd HH:mm:00", _
                                    sFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
            Case EN
                ' Area matters only for English: US reads month first, and every other area reads
                ' day first.
                Select Case sArea
                    Case US
                        Return DateTime.ParseExact("01-01-2001 00:00:00", "MM-dd-yyyy HH:mm:00", _
                                            sFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
                    Case Else
                        Return DateTime.ParseExact("01-01-2001 00:00:00", "dd-MM-yyyy HH:mm:00", _
                                            sFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
                End Select
            Case ZH
                Return DateTime.ParseExact("2001-01-01 00:00:00", "yyyy-MM-dd HH:mm:00", _
                                    sFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
            Case Else
                Return DateTime.ParseExact("01-01-2001 00:00:00", "dd-MM-yyyy HH:mm:00", _
                                    sFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
        End Select

    End Function

#End Region

End Module
