' Drives a device through the FT handle set with SetHandle, turning each device command into one
' synchronous Friend method that returns True on success. Each command method purges both buffers
' and passes its command array to AddBcc. It then loops: write with FT_Write_Bytes, pause, collect
' the reply through WaitAndRcvtLoop, and send again when that reports a timeout. Replies are
' rejected when they are SH/NAK refusals, and data replies must also pass length, frame and ChkBcc
' checks before MsgAck is written and fields are decoded. Numbers in replies are pairs of ASCII
' hex characters, read by prefixing "&H" and calling CInt. The message arrays are instance fields
' that the setter methods rewrite in place, so their contents carry over from one call to the
' next.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Random
Imports System.Globalization

Public Class clsTM2431
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' OpenPort raises this with the kind string, and its handlers run before OpenPort returns.
    ''' </summary>
    Public Event OpenStatus(bRet As Boolean, sErr As String, sKind As String)
    Public Event CloseStatus(bRet As Boolean, sErr As String)
    
    ''' <summary>
    ''' MAX_RETRY and one of the two timeouts go to WaitAndRcvtLoop on every receive; MAX_TMOUT2 is
    ''' used only by GetMeasData, whose single reply carries the whole stored record set.
    ''' </summary>
    Const MAX_RETRY As Integer = 3
    Const MAX_TMOUT As Integer = 3000
    Const MAX_TMOUT2 As Integer = 10000
    ''' <summary>
    ''' SLEEP_INTVAL is both the pause after every write and every receive, so each pass of a
    ''' command loop waits at least two intervals, and the interval argument handed to
    ''' WaitAndRcvtLoop.
    ''' </summary>
    Const SLEEP_INTVAL As Integer = 350

    ''' <summary>
    ''' MsgAck is the one of these four written back by this class, sent after a data reply has
    ''' passed its checks and before the reply is decoded.
    ''' </summary>
    Dim MsgAck() As Byte = {&H1, &H50, &H43, &H33, &H30, &H6}
    Dim MsgNAK() As Byte = {&H1, &H50, &H43, &H33, &H30, &H15}
    Dim MsgENQ() As Byte = {&H1, &H50, &H43, &H33, &H30, &H5}
    Dim MsgEOT() As Byte = {&H1, &H50, &H43, &H33, &H30, &H4}

    ''' <summary>
    ''' Command arrays end with a zero slot and are handed to AddBcc right before use; because they
    ''' are fields, each call gives AddBcc the array exactly as the previous call left it.
    ''' </summary>
    Dim MsgGetTime() As Byte = {&H2, &H43, &H50, &H43, &H31, &H33, &H0}
    Dim MsgSetTime1() As Byte = {&H2, &H43, &H50, &H43, &H33, &H31, &H0}
    ''' <summary>
    ''' SetMachTime overwrites slots 9 to 18 with the ASCII codes of five two-digit hex values;
    ''' every other slot keeps this initial content.
    ''' </summary>
    Dim MsgSetTime2() As Byte = {&H2, &H44, &H50, &H43, &H30, &H30, &H30, &H41, &H30, _
            &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
            &H0, &H0, &H0, &H0}

    Dim MsgGetAlarm() As Byte = {&H2, &H43, &H50, &H43, &H31, &H31, &H0}
    Dim MsgSetAlarm1() As Byte = {&H2, &H43, &H50, &H43, &H33, &H30, &H0}
    ''' <summary>
    ''' SetAlarmInfo rewrites slots 9 to 16 and 41 to 42 on every call, but slots 17 to 40 only as
    ''' far as the chosen nSet passes them, so the rest keep what an earlier call or this initial
    ''' fill put there.
    ''' </summary>
    Dim MsgSetAlarm2() As Byte = {&H2, &H44, &H50, &H43, &H30, &H30, &H32, &H32, _
                          &H30, &H30, &H30, &H30, &H30, &H30, &H30, &H30, _
                          &H30, &H30, &H30, &H30, &H30, &H30, &H30, &H30, _
                          &H30, &H30, &H30, &H30, &H30, &H30, &H30, &H30, _
                          &H30, &H30, &H30, &H30, &H30, &H30, &H30, &H30, _
                          &H30, &H30, &H30, &H0}

    Dim MsgGetMeasData() As Byte = {&H2, &H43, &H50, &H43, &H31, &H30, &H0}
    Dim MsgEraseData() As Byte = {&H2, &H43, &H50, &H43, &H31, &H32, &H0}

    ''' <summary>
    ''' GetInfo picks these three by nMode 1, 2 and 3 in that order.
    ''' </summary>
    Dim MsgGetVersion() As Byte = {&H2, &H43, &H50, &H43, &H35, &H30, &H0}
    Dim MsgGetMaxPrs() As Byte = {&H2, &H43, &H50, &H43, &H31, &H39, &H0}
    Dim MsgGetFstPrs() As Byte = {&H2, &H43, &H50, &H43, &H31, &H41, &H0}

    ''' <summary>
    ''' Single-phase commands: StartMeas and StopMeas only wait for a reply that is not a refusal.
    ''' </summary>
    Dim MsgStartMeas() As Byte = {&H2, &H43, &H50, &H43, &H34, &H30, &H0}
    Dim MsgStopMeas() As Byte = {&H2, &H43, &H50, &H43, &H34, &H35, &H0}

    ''' <summary>
    ''' Every FT_Purge, FT_Write_Bytes and WaitAndRcvtLoop call uses this handle; it stays 0 until
    ''' SetHandle is called, so SetHandle must come before any command method.
    ''' </summary>
    Dim _FT_Handle As Integer

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Adding the instance to the container makes the container dispose it together with its other
    ''' components.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Disposes components only on an explicit Dispose call, not from finalization, then lets the
    ''' base Component finish.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    End Sub

    ''' <summary>
    ''' Write-only, so callers cannot read the handle back; OpenPort and ClosePort never touch it.
    ''' </summary>
    Friend WriteOnly Property SetHandle As Integer
        Set
            _FT_Handle = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens nothing: it raises OpenStatus reporting success with sErr exactly as passed in, and
    ''' returns True.
    ''' </summary>
    Friend Function OpenPort(Optional ByRef sErr As String = "") As Boolean
        '********************************************************************************
        'RaiseEvent
        '********************************************************************************
        RaiseEvent OpenStatus(True, sErr, "TM-2431")
        Return True
    End Function

    ''' <summary>
    ''' Closes nothing either; the False assignment is overridden by Return True, so callers always
    ''' get True after CloseStatus is raised.
    ''' </summary>
    Friend Function ClosePort(Optional ByRef sErr As String = "") As Boolean
        ClosePort = False
        '********************************************************************************
        'RaiseEvent
        '********************************************************************************
        RaiseEvent CloseStatus(True, sErr)

        Return True
    End Function

    ''' <summary>
    ''' Reads the device clock from a 26-byte reply into dtMachTime, with seconds fixed at zero.
    ''' dtMachTime is written only on paths that return True, and a reply holding an impossible date
    ''' still returns True with dtMachTime set to Nothing.
    ''' </summary>
    Friend Function GetMachTime(ByRef dtMachTime As Date, Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim nBytesWrote As Integer = Nothing
        Dim nRet As Integer
        Dim nRetryCount As Integer
        Dim bTimeOut As Boolean

        ' The result starts False and becomes True only at the final success point, so every
        ' earlier Exit Do returns False.
        GetMachTime = False

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        'コマンドメッセージ作成（BCC付加）
        AddBcc(MsgGetTime)

        ' The loop ends only through Exit Do, and a timeout resends the command through Continue
        ' Do, so how often it resends rests on WaitAndRcvtLoop, which gets nRetryCount by
        ' reference on each pass.
        Do
            'コマンドメッセージ送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgGetTime(0), MsgGetTime.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err GetMachTime:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If
            ' The 26 handed to WaitAndRcvtLoop matches the UBound check of 25 below; when
            ' WaitAndRcvtLoop returns False the loop exits without sErr being set here.
            Sleep(SLEEP_INTVAL)

            '応答メッセージ受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                               nRetryCount, bTimeOut, RcvData, 26, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            ' When a reply did arrive, the refusal test runs before the length test, so a short
            ' refusal is reported as refused rather than as incomplete.
            If bTimeOut = True Then
                'タイムアウトが発生しかつリトライによる受信もない場合は、
                '直前のコマンドの再送信を行う
                Continue Do
            End If

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err GetMachTime:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            '受信データ長の確認
            If UBound(RcvData) < 25 Then
                'イレギュラ応答
                sErr = "Err GetMachTime:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' The data frame begins at slot 6 after a six-byte leading block, which is why both
            ' this frame test and ChkBcc start at 6; slots 13 and 14 must also hold &H41 and &H30.
            If RcvData(6) <> SX Or RcvData(7) <> &H44 Or RcvData(13) <> &H41 Or RcvData(14) <> &H30 Then
                'メッセージ内容異常
                sErr = "Err GetMachTime:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            'BCCチェック
            If Not ChkBcc(RcvData, 6) Then
                'BCC異常
                sErr = "Err GetMachTime:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            'ACK送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, nBytesWrote)
            ' The acknowledgement has now been written before any decoding, so a reply that later
            ' decodes to an invalid date has still been acknowledged.
            If nRet <> FT_OK Then
                sErr = "Err GetMachTime:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If

            '年月日時分秒のセット
            Dim sYear As String = "&H" & Chr(RcvData(15)).ToString & Chr(RcvData(16)).ToString
            ' The year pair is an offset added to 1900 and then formatted to four digits.
            sYear = Format(CInt(sYear) + 1900, "0000")
            Dim sMonth As String = "&H" & Chr(RcvData(17)).ToString & Chr(RcvData(18)).ToString
            ' Each field joins two ASCII hex characters into a hex literal string for CInt:
            ' characters "0" and "C" give "&H0C", which is 12 and is formatted as "12".
            sMonth = Format(CInt(sMonth), "00")
            Dim sDay As String = "&H" & Chr(RcvData(19)).ToString & Chr(RcvData(20)).ToString
            sDay = Format(CInt(sDay), "00")
            Dim sHour As String = "&H" & Chr(RcvData(21)).ToString & Chr(RcvData(22)).ToString
            sHour = Format(CInt(sHour), "00")
            Dim sMin As String = "&H" & Chr(RcvData(23)).ToString & Chr(RcvData(24)).ToString
            sMin = Format(CInt(sMin), "00")

            ' ChkCorrectDateTime receives zero-padded strings; if it rejects them, dtMachTime
            ' becomes Nothing, which for a Date is DateTime.MinValue, and the method still reports
            ' success.
            If Not ChkCorrectDateTime(sYear, sMonth, sDay, sHour, sMin) Then

                dtMachTime = Nothing
                Return True
            Else
                ' The culture name is sLang alone when sArea is empty and otherwise sLang, a
                ' hyphen and sArea, so "en" and "US" give "en-US"; the True argument lets the
                ' user's overrides of that culture apply.
                Dim sCulture As String = sLang & IIf(sArea = "", "", "-" & sArea)
                Dim ci As New CultureInfo(sCulture, True)

                Try
                    ' Each branch builds its string in the same field order as its pattern, so
                    ' only the order differs between cultures; the literal ":00" in both string
                    ' and pattern fixes the seconds at zero.
                    Select Case sLang
                        Case "ja"
                            dtMachTime = System.DateTime.ParseExact(sYear & "/" & sMonth & "/" & sDay & " " & sHour & ":" & sMin & ":00", "yyyy/MM/dd HH:mm:00", ci, DateTimeStyles.NoCurrentDateDefault)
                        Case "en"
                            Select Case sArea
                                Case "US"
                                    dtMachTime = System.DateTime.ParseExact(sMonth & "-" & sDay & "-" & sYear & " " & sHour & ":" & sMin & ":00", "MM-dd-yyyy HH:mm:00", ci, DateTimeStyles.NoCurrentDateDefault)
                                Case Else
                                    dtMachTime = System.DateTime.ParseExact(sDay & "-" & sMonth & "-" & sYear & " " & sHour & ":" & sMin & ":00", "dd-MM-yyyy HH:mm:00", ci, DateTimeStyles.NoCurrentDateDefault)
                            End Select
                        Case "zh"
                            dtMachTime = System.DateTime.ParseExact(sYear & "-" & sMonth & "-" & sDay & " " & sHour & ":" & sMin & ":00", "yyyy-MM-dd HH:mm:00", ci, DateTimeStyles.NoCurrentDateDefault)
                        ' "fr", "es", "ru" and any language not listed are parsed day first.
                        Case Else
                            dtMachTime = System.DateTime.ParseExact(sDay & "-" & sMonth & "-" & sYear & " " & sHour & ":" & sMin & ":00", "dd-MM-yyyy HH:mm:00", ci, DateTimeStyles.NoCurrentDateDefault)
                    End Select
                Catch ex As Exception
                    ' Only ParseExact failures reach this fallback; the CultureInfo constructor
                    ' above runs outside the Try, so an exception it throws is not caught here.
                    dtMachTime = GetDefaultDate(sLang, sArea, ci)
                End Try

            End If

            '正常に終了した印
            GetMachTime = True
            Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Sets the device clock to dtSet's year, month, day, hour and minute, with no seconds sent, in
    ''' two phases: MsgSetTime1 must get an accepted reply, then MsgSetTime2 carrying the values is
    ''' sent and must get one too.
    ''' </summary>
    Friend Function SetMachTime(ByVal dtSet As Date, Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim bTimeOut As Boolean
        Dim nRetryCount As Integer
        Dim nRet As Integer
        Dim nBytesWrote As Integer
        Dim sDay, sMonth, sYear, sHour, sMin As String

        SetMachTime = False

        ' The year is sent as its offset from 1900 in hex. "yyyyy" pads the year to five digits
        ' before CDbl reads it back, and Right keeps only the last two hex digits, so only offsets
        ' from 0 to 255 survive whole.
        sYear = Right("00" & Hex(CDbl(Format(dtSet, "yyyyy")) - 1900), 2)
        ' Each remaining field passes its two-digit text through Hex and is padded back to two
        ' characters: "09" gives "9" and then "09", and "12" gives "C" and then "0C".
        sMonth = Right("00" & Hex(Format(dtSet, "MM")), 2)
        sDay = Right("00" & Hex(Format(dtSet, "dd")), 2)
        sHour = Right("00" & Hex(Format(dtSet, "HH")), 2)
        sMin = Right("00" & Hex(Format(dtSet, "mm")), 2)

        'コマンドメッセージ（高速設定）作成
        MsgSetTime2(9) = AscW(Left(sYear, 1))
        ' Each slot pair gets the ASCII codes of two hex characters, high digit first: slots 9 and
        ' 10 take the year, 11 and 12 the month, 13 and 14 the day, 15 and 16 the hour, and 17 and
        ' 18 the minute.
        MsgSetTime2(10) = AscW(Right(sYear, 1))
        MsgSetTime2(11) = AscW(Left(sMonth, 1))
        MsgSetTime2(12) = AscW(Right(sMonth, 1))
        MsgSetTime2(13) = AscW(Left(sDay, 1))
        MsgSetTime2(14) = AscW(Right(sDay, 1))
        MsgSetTime2(15) = AscW(Left(sHour, 1))
        MsgSetTime2(16) = AscW(Right(sHour, 1))
        MsgSetTime2(17) = AscW(Left(sMin, 1))
        MsgSetTime2(18) = AscW(Right(sMin, 1))

        'コマンドメッセージ（LOW-SPEED設定）(BCC付加)
        AddBcc(MsgSetTime1)

        'コマンドメッセージ（高速設定）（BCC付加）
        AddBcc(MsgSetTime2)

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        ' First phase: a timeout resends MsgSetTime1, while a write failure or a False from
        ' WaitAndRcvtLoop ends the call with False.
        Do
            'コマンドメッセージ（LOW-SPEED設定）を送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgSetTime1(0), MsgSetTime1.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err SetMachTime:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If
            Sleep(SLEEP_INTVAL)

            'ACK受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                                nRetryCount, bTimeOut, RcvData, 6, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            ' Once a reply has arrived, its second and third bytes are tested before the refusal
            ' check, so a reply from another device ends the call before MsgSetTime2 is ever sent.
            If bTimeOut = True Then
                'タイムアウトが発生しかつリトライによる受信もない場合は、
                '直前のコマンドの再送信を行う
                Continue Do
            End If

            '機器の確認
            If RcvData(1) <> &H33 Or RcvData(2) <> &H30 Then
                'TM-2431でない
                '前までは、モニターのデータが返ってくることがあったので、
                '間違って時刻合わせ送ってしまうことを防ぐ。
                sErr = "Err SetMachTime:Not TM-2431"
                WriteLogFile(sErr)
                Exit Do
            End If

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err SetMachTime:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' bDone carries the inner loop's outcome outward, because an Exit Do inside the inner
            ' loop leaves only that loop.
            Dim bDone As Boolean = False
            ' Resetting the count gives the second phase its own fresh count in WaitAndRcvtLoop
            ' instead of whatever the first phase left.
            nRetryCount = 0

            ' A timeout here resends only MsgSetTime2 and never repeats the first-phase message;
            ' unlike the first phase, this reply is not tested for the device bytes.
            Do
                'コマンドメッセージ（高速設定）を送信
                nRet = FT_Write_Bytes(_FT_Handle, MsgSetTime2(0), MsgSetTime2.Length, nBytesWrote)
                If nRet <> FT_OK Then
                    sErr = "Err SetMachTime:FT_Write_Bytes:" & Format(nRet)
                    WriteLogFile(sErr)
                    Exit Do
                End If
                Sleep(SLEEP_INTVAL)

                'ACK受信
                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                                nRetryCount, bTimeOut, RcvData, 6, False) = False Then Exit Do
                Sleep(SLEEP_INTVAL)

                If bTimeOut = True Then
                    '２個目に達していない場合は、もう一度送信するのかを判断できるため、
                    'ここでは何もしない
                    Continue Do
                End If

                '最初の2データからコマンド拒否応答かを確認
                If RcvData(0) = SH And RcvData(5) = NAK Then
                    'コマンド拒否
                    sErr = "Err SetMachTime:Command Refused(RCV NAK)"
                    WriteLogFile(sErr)
                    Exit Do
                End If

                bDone = True
                Exit Do
            Loop

            ' Every inner exit except the success path leaves bDone False, so the outer loop ends
            ' with SetMachTime still False.
            If bDone = False Then Exit Do

            '正常に終了した印
            SetMachTime = True
            Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Reads the alarm settings from a 50-byte reply into TimeSet: an ID and a mode from slots 17
    ''' to 20, then six hour and minute pairs from slots 23 to 46, each as two ASCII hex characters.
    ''' Slots 21 and 22 are not read, and TimeSet is written only after every check has passed and
    ''' the acknowledgement has been sent.
    ''' </summary>
    Friend Function GetAlarmInfo(ByRef TimeSet As CommABPM.clsABPM.tTimeSet _
                                , Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim nBytesWrote As Integer = Nothing
        Dim nRet As Integer
        Dim nRetryCount As Integer
        Dim bTimeOut As Boolean

        GetAlarmInfo = False

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        'コマンドメッセージ（BCC付加）
        AddBcc(MsgGetAlarm)

        Do
            'コマンドメッセージを送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgGetAlarm(0), MsgGetAlarm.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err GetAlarmInfo:FT_Write_Bytes:" & Format(nRet)
                Call WriteLogFile(sErr)
                Exit Do
            End If
            Sleep(SLEEP_INTVAL)

            'メッセージ受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                               nRetryCount, bTimeOut, RcvData, 50, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            ' Unlike GetMachTime, this method tests the device bytes before the refusal check, and
            ' it tests length only after both.
            If bTimeOut = True Then
                'タイムアウトが発生しかつリトライによる受信もない場合は、
                '直前のコマンドの再送信を行う
                Continue Do
            End If

            '機器の確認
            If RcvData(1) <> &H33 Or RcvData(2) <> &H30 Then
                'TM-2431でない
                sErr = "Err GetAlarmInfo:Not TM-2431"
                WriteLogFile(sErr)
                Exit Do
            End If

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err GetAlarmInfo:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            '受信データ長の確認
            If UBound(RcvData) < 49 Then
                'イレギュラ応答
                sErr = "Err GetAlarmInfo:Lenght of Recieved Message is incomplete"
                Call WriteLogFile(sErr)
                Exit Do
            End If

            '必要なデータを取得
            If RcvData(6) <> SX Or RcvData(7) <> &H44 Then
                'メッセージ内容異常
                sErr = "Err GetAlarmInfo:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            'BCCチェック
            If Not ChkBcc(RcvData, 6) Then
                'BCC異常
                sErr = "Err GetAlarmInfo:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            'ACK送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err GetAlarmInfo:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If

            ' Each field reads its pair as a hex literal string, so characters "1" and "7" give
            ' &H17, which is 23.
            With TimeSet
                .nID = CInt("&H" & Chr(RcvData(17)).ToString & Chr(RcvData(18)).ToString)
                .nMode = CInt("&H" & Chr(RcvData(19)).ToString & Chr(RcvData(20)).ToString)
                .hour1 = CInt("&H" & Chr(RcvData(23)).ToString & Chr(RcvData(24)).ToString)
                .min1 = CInt("&H" & Chr(RcvData(25)).ToString & Chr(RcvData(26)).ToString)
                .hour2 = CInt("&H" & Chr(RcvData(27)).ToString & Chr(RcvData(28)).ToString)
                .min2 = CInt("&H" & Chr(RcvData(29)).ToString & Chr(RcvData(30)).ToString)
                .hour3 = CInt("&H" & Chr(RcvData(31)).ToString & Chr(RcvData(32)).ToString)
                .min3 = CInt("&H" & Chr(RcvData(33)).ToString & Chr(RcvData(34)).ToString)
                .hour4 = CInt("&H" & Chr(RcvData(35)).ToString & Chr(RcvData(36)).ToString)
                .min4 = CInt("&H" & Chr(RcvData(37)).ToString & Chr(RcvData(38)).ToString)
                .hour5 = CInt("&H" & Chr(RcvData(39)).ToString & Chr(RcvData(40)).ToString)
                .min5 = CInt("&H" & Chr(RcvData(41)).ToString & Chr(RcvData(42)).ToString)
                .hour6 = CInt("&H" & Chr(RcvData(43)).ToString & Chr(RcvData(44)).ToString)
                .min6 = CInt("&H" & Chr(RcvData(45)).ToString & Chr(RcvData(46)).ToString)
            End With

            '正常に終了した印
            GetAlarmInfo = True
            Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Builds MsgSetAlarm2 from bDisp, nID, nSet and TimeSet, then runs the same two-phase exchange
    ''' as SetMachTime using MsgSetAlarm1 and MsgSetAlarm2. nSet must be 1, 2 or 3; any other value
    ''' returns False before any purge or write, leaving sErr as passed.
    ''' </summary>
    Friend Function SetAlarmInfo(ByVal TimeSet As CommABPM.clsABPM.tTimeSet _
                                     , Optional ByVal bDisp As Boolean = True _
                                     , Optional ByVal nID As Short = 1 _
                                     , Optional ByVal nSet As Short = 1 _
                                     , Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim bTimeOut As Boolean
        Dim nRetryCount As Integer
        Dim nRet As Integer
        Dim nBytesWrote As Integer
        Dim sTmp As String
        Dim nLap As Integer
        SetAlarmInfo = False

        'コマンドメッセージ（高速設定）をセット
        'アラーム表示
        MsgSetAlarm2(9) = &H30
        MsgSetAlarm2(10) = (IIf(bDisp = True, &H31, &H30))
        '測定ID
        sTmp = Right("00" & Hex(nID), 2)
        ' Only the last two hex digits of nID are kept: nID 1 gives "01", and nID 300 gives "12C"
        ' and therefore "2C".
        MsgSetAlarm2(11) = AscW(Left(sTmp, 1))
        MsgSetAlarm2(12) = AscW(Right(sTmp, 1))
        '設定時間の数
        MsgSetAlarm2(13) = &H30
        ' An nSet outside 1 to 3 reaches Exit Function with the result still False, but only after
        ' slots 9 to 13 of the shared field have already been changed.
        Select Case nSet
            Case 1
                '朝起きて〜寝るまでの間の3時間毎(推奨)
                MsgSetAlarm2(14) = &H31
            Case 2
                '測定前心拍数測定
                MsgSetAlarm2(14) = &H32
            Case 3
                'ユーザー設定
                MsgSetAlarm2(14) = &H33
            Case Else
                Exit Function
        End Select

        Select Case nSet
            Case 1, 3
                MsgSetAlarm2(15) = &H30     '15,16は"0"で固定
                MsgSetAlarm2(16) = &H30
            Case 2
                MsgSetAlarm2(15) = &H31
                MsgSetAlarm2(16) = &H45
        End Select

        ' Case 1 hands TransAsciiToByte the fixed values 7, 15, 22, 30, 7 and 0 for slots 17 to
        ' 28. Case 2 hands it 0 and 15 for slots 17 to 20, and case 3 hands it all twelve TimeSet
        ' values for slots 17 to 40; slots a case does not pass are left untouched.
        Select Case nSet
            Case 1
                TransAsciiToByte(7, MsgSetAlarm2(17), MsgSetAlarm2(18))
                TransAsciiToByte(15, MsgSetAlarm2(19), MsgSetAlarm2(20))
                TransAsciiToByte(22, MsgSetAlarm2(21), MsgSetAlarm2(22))
                TransAsciiToByte(30, MsgSetAlarm2(23), MsgSetAlarm2(24))
                TransAsciiToByte(7, MsgSetAlarm2(25), MsgSetAlarm2(26))
                TransAsciiToByte(0, MsgSetAlarm2(27), MsgSetAlarm2(28))
            Case 2
                TransAsciiToByte(0, MsgSetAlarm2(17), MsgSetAlarm2(18))
                TransAsciiToByte(15, MsgSetAlarm2(19), MsgSetAlarm2(20))
            Case 3
                TransAsciiToByte(TimeSet.hour1, MsgSetAlarm2(17), MsgSetAlarm2(18))
                TransAsciiToByte(TimeSet.min1, MsgSetAlarm2(19), MsgSetAlarm2(20))
                TransAsciiToByte(TimeSet.hour2, MsgSetAlarm2(21), MsgSetAlarm2(22))
                TransAsciiToByte(TimeSet.min2, MsgSetAlarm2(23), MsgSetAlarm2(24))
                TransAsciiToByte(TimeSet.hour3, MsgSetAlarm2(25), MsgSetAlarm2(26))
                TransAsciiToByte(TimeSet.min3, MsgSetAlarm2(27), MsgSetAlarm2(28))
                TransAsciiToByte(TimeSet.hour4, MsgSetAlarm2(29), MsgSetAlarm2(30))
                TransAsciiToByte(TimeSet.min4, MsgSetAlarm2(31), MsgSetAlarm2(32))
                TransAsciiToByte(TimeSet.hour5, MsgSetAlarm2(33), MsgSetAlarm2(34))
                TransAsciiToByte(TimeSet.min5, MsgSetAlarm2(35), MsgSetAlarm2(36))
                TransAsciiToByte(TimeSet.hour6, MsgSetAlarm2(37), MsgSetAlarm2(38))
                TransAsciiToByte(TimeSet.min6, MsgSetAlarm2(39), MsgSetAlarm2(40))
        End Select

        'オプション欄は全て"0"
        MsgSetAlarm2(41) = &H30
        MsgSetAlarm2(42) = &H30

        ' nLap counts the TimeSet entries whose hour and minute are both zero, and it reads
        ' TimeSet whatever nSet is.
        nLap = 0
        If TimeSet.hour1 = 0 And TimeSet.min1 = 0 Then nLap = nLap + 1
        If TimeSet.hour2 = 0 And TimeSet.min2 = 0 Then nLap = nLap + 1
        If TimeSet.hour3 = 0 And TimeSet.min3 = 0 Then nLap = nLap + 1
        If TimeSet.hour4 = 0 And TimeSet.min4 = 0 Then nLap = nLap + 1
        If TimeSet.hour5 = 0 And TimeSet.min5 = 0 Then nLap = nLap + 1
        If TimeSet.hour6 = 0 And TimeSet.min6 = 0 Then nLap = nLap + 1
        ' Only when no entry has both hour and minute at zero are slots 41 and 42, just set to
        ' &H30, handed to TransAsciiToByte with hour1; otherwise they stay &H30.
        If nLap = 0 Then
            TransAsciiToByte(TimeSet.hour1, MsgSetAlarm2(41), MsgSetAlarm2(42))
        End If

        'コマンドメッセージ（LOW-SPEED設定）（BCC付加）
        AddBcc(MsgSetAlarm1)

        'コマンドメッセージ（高速設定）（BCC付加）
        AddBcc(MsgSetAlarm2)

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        ' Same two-phase exchange as SetMachTime, except that the first reply is not tested for
        ' the device bytes.
        Do
            'コマンドメッセージ（LOW-SPEED設定）を送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgSetAlarm1(0), MsgSetAlarm1.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err SetAlarmInfo:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If
            Sleep(SLEEP_INTVAL)

            'ACK受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                                nRetryCount, bTimeOut, RcvData, 6, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            If bTimeOut = True Then
                'タイムアウトが発生しかつリトライによる受信もない場合は、
                '直前のコマンドの再送信を行う
                Continue Do
            End If

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err SetAlarmInfo:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            Dim bDone As Boolean = False
            ' The count is reset so the second phase starts its own retry count in
            ' WaitAndRcvtLoop.
            nRetryCount = 0

            Do
                'コマンドメッセージ（高速設定）を送信
                nRet = FT_Write_Bytes(_FT_Handle, MsgSetAlarm2(0), MsgSetAlarm2.Length, nBytesWrote)
                If nRet <> FT_OK Then
                    sErr = "Err SetAlarmInfo:FT_Write_Bytes:" & Format(nRet)
                    WriteLogFile(sErr)
                    Exit Do
                End If
                Sleep(SLEEP_INTVAL)

                'ACK受信
                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                                   nRetryCount, bTimeOut, RcvData, 6, False) = False Then Exit Do
                Sleep(SLEEP_INTVAL)

                If bTimeOut = True Then
                    '２個目に達していない場合は、もう一度送信するのかを判断できるため、
                    'ここでは何もしない
                    Continue Do
                End If

                '最初の2データからコマンド拒否応答かを確認
                If RcvData(0) = SH And RcvData(5) = NAK Then
                    'コマンド拒否
                    sErr = "Err SetAlarmInfo:Command Refused(RCV NAK)"
                    WriteLogFile(sErr)
                    Exit Do
                End If

                bDone = True
                Exit Do
            Loop

            ' bDone stays False on every inner exit except success, so the outer loop ends with
            ' the result False.
            If bDone = False Then Exit Do

            '正常に終了した印
            SetAlarmInfo = True
            Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Downloads all stored records in one reply and rebuilds MeasData with one element per 22-slot
    ''' record. Because the reply length varies, WaitAndRcvtLoop gets the longer MAX_TMOUT2, a True
    ''' flag, and 6 where other calls pass their full reply length; the record count comes from a
    ''' size field inside the reply.
    ''' </summary>
    Friend Function GetMeasData(ByRef MeasData As CommABPM.clsABPM.tMeasData() _
                                , Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim nBytesWrote As Integer = Nothing
        Dim nRet As Integer
        Dim nRetryCount As Integer
        Dim bTimeOut As Boolean

        GetMeasData = False

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        'コマンドメッセージ（BCC付加）
        AddBcc(MsgGetMeasData)

        Do
            'コマンドメッセージを送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgGetMeasData(0), MsgGetMeasData.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err GetMeasData:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If
            Sleep(SLEEP_INTVAL)

            'メッセージ受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT2, MAX_RETRY, SLEEP_INTVAL, True, _
                               nRetryCount, bTimeOut, RcvData, 6, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            If bTimeOut = True Then
                'タイムアウトが発生しかつリトライによる受信もない場合は、
                '直前のコマンドの再送信を行う
                Continue Do
            End If

            '今回、測定データの受信は一括で行っているため
            '測定データの途中の部分に終端コードのタイミングが来ないので、
            '全データを受信し終わった際に終端コードで抜け出す。
            '
            '因みに、次の場合は２５５件のデータを受信しきった直後に
            'タイムアウトが発生し、してはいけないリトライをかけることになる。
            '
            '１３件目のレスポンスデータで、”0ff0”は終端コードですと記載されており、
            '終端コードの時にEOTにて終了して下さいとあるので、恐らく255件のデータすべて
            '含めて圧縮しきれない場合には、何件目かのデータの末尾に終端コードを入れて
            '送信するのではないかと。


            '此処に来た時にタイムアウト以外で終端コードを確認した時には
            'リトライ合戦を行っている。
            '
            '此処に来た時にタイムアウト以外で何らかのエラーコードを確認した
            'ときにも多分、リトライ合戦になるのではないかと。

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err GetMeasData:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' The size field is read only from a reply that was not a refusal, as four ASCII hex
            ' characters in slots 10 to 13: "0", "0", "5", "8" read as &H0058, which is 88 and
            ' means four records.
            Dim nSize As Integer = CInt("&H" & Chr(RcvData(10)).ToString & Chr(RcvData(11)).ToString _
                                        & Chr(RcvData(12)).ToString & Chr(RcvData(13)).ToString)
            ' Record data starts at slot 15 and record i spans slots 22*i+15 to 22*i+34, so a
            ' Length of at least 16 plus nSize keeps every index read below inside the array
            ' whenever nSize is a multiple of 22.
            If RcvData.Length < 16 + nSize Then
                'イレギュラ応答
                sErr = "Err GetMeasData:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            '必要なデータを取得
            If RcvData(6) <> SX Or RcvData(7) <> &H44 Then
                'メッセージ内容異常
                sErr = "Err GetMeasData:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            'BCCチェック
            If Not ChkBcc(RcvData, 6) Then
                'BCC異常
                sErr = "Err GetMeasData:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            'バッファクリア
            FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

            'ACK送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, nBytesWrote)
            ' Both buffers were purged just before this acknowledgement, discarding anything that
            ' arrived after the validated reply.
            If nRet <> FT_OK Then
                sErr = "Err GetMeasData:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If

            Dim i As Integer
            ' CInt rounds nSize / 22 to the nearest integer, with halves going to even, so 88
            ' gives 4 and 33 would give 2. An nSize of 0 gives ReDim MeasData(-1), an empty array,
            ' and the call still returns True.
            Dim nCnt As Integer = CInt(nSize / 22)
            ReDim MeasData(nCnt - 1)
            For i = 0 To nCnt - 1
                With MeasData(i)
                    ' Ten two-character fields take 20 of each record's 22 slots, leaving the last
                    ' two unread; the year is an offset from 1900, as in GetMachTime.
                    .SysDia = CInt("&H" & Chr(RcvData(22 * i + 15)).ToString & Chr(RcvData(22 * i + 16)).ToString)
                    .dia = CInt("&H" & Chr(RcvData(22 * i + 17)).ToString & Chr(RcvData(22 * i + 18)).ToString)
                    .pul = CInt("&H" & Chr(RcvData(22 * i + 19)).ToString & Chr(RcvData(22 * i + 20)).ToString)
                    .errcode = CInt("&H" & Chr(RcvData(22 * i + 21)).ToString & Chr(RcvData(22 * i + 22)).ToString)
                    .eventcode = CInt("&H" & Chr(RcvData(22 * i + 23)).ToString & Chr(RcvData(22 * i + 24)).ToString)
                    .yy = CInt("&H" & Chr(RcvData(22 * i + 25)).ToString & Chr(RcvData(22 * i + 26)).ToString) + 1900
                    .mm = CInt("&H" & Chr(RcvData(22 * i + 27)).ToString & Chr(RcvData(22 * i + 28)).ToString)
                    .dd = CInt("&H" & Chr(RcvData(22 * i + 29)).ToString & Chr(RcvData(22 * i + 30)).ToString)
                    .hh = CInt("&H" & Chr(RcvData(22 * i + 31)).ToString & Chr(RcvData(22 * i + 32)).ToString)
                    .nn = CInt("&H" & Chr(RcvData(22 * i + 33)).ToString & Chr(RcvData(22 * i + 34)).ToString)

                    ' Unlike GetMachTime, ChkCorrectDateTime gets unpadded strings here, such as
                    ' "5" rather than "05"; records that fail the check are kept with bCorrectDate
                    ' False rather than dropped.
                    If ChkCorrectDateTime(CStr(.yy), CStr(.mm), CStr(.dd), CStr(.hh), CStr(.nn)) Then
                        .bCorrectDate = True
                    Else
                        .bCorrectDate = False
                    End If
                End With
            Next
            '正常に終了した印
            GetMeasData = True
            Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Sends the erase command and succeeds on any reply that is not a refusal; it makes no length,
    ''' frame or checksum test and writes no acknowledgement back.
    ''' </summary>
    Friend Function EraseData(Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim nBytesWrote As Integer = Nothing
        Dim nRet As Integer
        Dim nRetryCount As Integer
        Dim bTimeOut As Boolean

        EraseData = False

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        'コマンドメッセージ（BCC付加）
        AddBcc(MsgEraseData)

        Do
            'コマンドメッセージを送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgEraseData(0), MsgEraseData.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err EraseData:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If
            Sleep(SLEEP_INTVAL)

            'メッセージ受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                               nRetryCount, bTimeOut, RcvData, 6, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            If bTimeOut = True Then
                'タイムアウトが発生しかつリトライによる受信もない場合は、
                '直前のコマンドの再送信を行う
                Continue Do
            End If

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err EraseData:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            '正常に終了した印
            EraseData = True
            Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Sends one of three queries chosen by nMode and returns four ASCII characters from slots 15
    ''' to 18 of a 20-byte reply in sRet. An nMode outside 1 to 3 returns False after the buffers
    ''' have been purged but before anything is written.
    ''' </summary>
    Friend Function GetInfo(nMode As Short, ByRef sRet As String _
                            , Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim bTimeOut As Boolean
        Dim nRetryCount As Integer
        Dim nRet As Integer
        Dim nBytesWrote As Integer

        GetInfo = False

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        Select Case nMode
            Case 1  '機種の確認（バージョン番号）
                AddBcc(MsgGetVersion)
            Case 2  '過去の収縮期血圧の最高値の読み出し
                AddBcc(MsgGetMaxPrs)
            Case 3  '過去の収縮期血圧の最低値の読み出し
                AddBcc(MsgGetFstPrs)
            Case Else
                Return False
        End Select

        Do
            ' nMode is already known to be 1, 2 or 3 here, so nRet always comes from one of these
            ' three writes.
            Select Case nMode
                Case 1  '機種の確認（バージョン番号）
                    'コマンドメッセージ（機種の確認（バージョン番号））を送信
                    nRet = FT_Write_Bytes(_FT_Handle, MsgGetVersion(0), MsgGetVersion.Length, nBytesWrote)
                Case 2  '過去の収縮期血圧の最高値の読み出し
                    'コマンドメッセージ（過去の収縮期血圧の最高値の読み出し）を送信
                    nRet = FT_Write_Bytes(_FT_Handle, MsgGetMaxPrs(0), MsgGetMaxPrs.Length, nBytesWrote)
                Case 3  '過去の収縮期血圧の最低値の読み出し
                    'コマンドメッセージ（過去の収縮期血圧の最低値の読み出し）を送信
                    nRet = FT_Write_Bytes(_FT_Handle, MsgGetFstPrs(0), MsgGetFstPrs.Length, nBytesWrote)
            End Select

            If nRet <> FT_OK Then
                sErr = "Err GetInfo:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If
            Sleep(SLEEP_INTVAL)

            'メッセージ受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
               nRetryCount, bTimeOut, RcvData, 20, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            If bTimeOut = True Then
                'タイムアウトが発生しかつリトライによる受信もない場合は、
                '直前のコマンドの再送信を行う
                Continue Do
            End If

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err GetInfo:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' The UBound test of 19 matches the 20 handed to WaitAndRcvtLoop.
            If UBound(RcvData) < 19 Then
                'イレギュラ応答
                sErr = "Err GetInfo:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            If RcvData(6) <> SX Or RcvData(7) <> &H44 Or (Not ((Not (RcvData(13) = &H41)) = RcvData(14))) = &H30 Then
                'メッセージ内容異常
                sErr = "Err GetInfo:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            'BCCチェック
            If Not ChkBcc(RcvData, 6) Then
                'BCC異常
                sErr = "Err GetInfo:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            'ACK送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err GetInfo:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If

            ' sRet is assigned only on the success path, after the acknowledgement, so on failure
            ' it keeps the caller's value.
            sRet = Chr(RcvData(15)).ToString & Chr(RcvData(16)).ToString _
                        & Chr(RcvData(17)).ToString & Chr(RcvData(18)).ToString

            '正常に終了した印
            GetInfo = True

            Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Sends the start command and succeeds once a reply that is not a refusal arrives, resending
    ''' on timeout; like EraseData, it checks no frame or checksum and writes no acknowledgement.
    ''' </summary>
    Friend Function StartMeas(Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim bTimeOut As Boolean
        Dim nRetryCount As Integer
        Dim nRet As Integer
        Dim nBytesWrote As Integer
        Dim bDone As Boolean = False

        StartMeas = False

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        AddBcc(MsgStartMeas)

        Do
            'コマンドメッセージを送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgStartMeas(0), MsgStartMeas.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err StartMeas:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If
            Sleep(SLEEP_INTVAL)

            'ACK受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                               nRetryCount, bTimeOut, RcvData, 6, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            If bTimeOut = True Then
                '２個目に達していない場合は、もう一度送信するのかを判断できるため、
                'ここでは何もしない
                Continue Do
            End If

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err StartMeas:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            bDone = True
            Exit Do
        Loop

        ' bDone becomes True only after the refusal test passes, so every other exit from the loop
        ' returns False.
        If bDone = False Then Exit Function

        '正常に終了した印
        StartMeas = True
    End Function

    ''' <summary>
    ''' Handles the stop command the same way StartMeas handles the start command, with the same
    ''' resend on timeout and the same refusal check.
    ''' </summary>
    Friend Function StopMeas(Optional ByRef sErr As String = "") As Boolean
        Dim RcvData() As Byte = Nothing
        Dim bTimeOut As Boolean
        Dim nRetryCount As Integer
        Dim nRet As Integer
        Dim nBytesWrote As Integer
        Dim bDone As Boolean = False

        StopMeas = False

        'バッファクリア
        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        AddBcc(MsgStopMeas)

        Do
            'コマンドメッセージを送信
            nRet = FT_Write_Bytes(_FT_Handle, MsgStopMeas(0), MsgStopMeas.Length, nBytesWrote)
            If nRet <> FT_OK Then
                sErr = "Err StopMeas:FT_Write_Bytes:" & Format(nRet)
                WriteLogFile(sErr)
                Exit Do
            End If
            Sleep(SLEEP_INTVAL)

            'ACK受信
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, _
                               nRetryCount, bTimeOut, RcvData, 6, False) = False Then Exit Do
            Sleep(SLEEP_INTVAL)

            If bTimeOut = True Then
                '２個目に達していない場合は、もう一度送信するのかを判断できるため、
                'ここでは何もしない
                Continue Do
            End If

            '最初の2データからコマンド拒否応答かを確認
            If RcvData(0) = SH And RcvData(5) = NAK Then
                'コマンド拒否
                sErr = "Err StopMeas:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            bDone = True
            Exit Do
        Loop

        If bDone = False Then Exit Function

        '正常に終了した印
        StopMeas = True
    End Function

End Class
