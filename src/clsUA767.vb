' Drives a measuring unit over an FTDI D2XX handle that the caller supplies through SetHandle,
' with one request/reply exchange per method. OpenPort has to succeed first: it is the only method
' that writes bOpenPort, and every later command except ClosePort returns False at once while that
' flag is False. Each command clears the D2XX receive and transmit buffers, runs AddBcc on a fixed
' command array, writes it, waits for the reply through WaitAndRcvtLoop, and sends again from the
' top whenever bRetry comes back True. Read commands then check the reply, answer with MsgAck and
' decode pairs of hexadecimal ASCII characters. Set commands fill a second array and repeat the
' exchange for it. The command arrays are instance fields that the set commands overwrite, so
' every call reuses and changes shared state.
Option Strict Off
Option Explicit On

''' <summary>
''' Deriving from Component lets a designer container hold and dispose the instance; all device I/O
''' goes through the handle kept in _FT_Handle.
''' </summary>
Public Class clsUA767
    Inherits System.ComponentModel.Component

    '   Event Declarations 
    Public Event OpenStatus(ByVal bRet As Boolean, ByVal sErr As String, ByVal sKind As String)
    ''' <summary>
    ''' Raised only by ClosePort, once its loop has ended, with its return value and message.
    ''' </summary>
    Public Event CloseStatus(ByVal bRet As Boolean, ByVal sErr As String)

    '   Const values
    Const MAX_RETRY = 3
    ''' <summary>
    ''' Timeout handed to WaitAndRcvtLoop for every reply except the measurement download, which
    ''' uses MAX_TMOUT2, twenty times this value, for a reply whose length depends on how many
    ''' records are stored.
    ''' </summary>
    Const MAX_TMOUT = 3000
    Const MAX_TMOUT2 = 60000
    ''' <summary>
    ''' Pause passed to Sleep between writes and reads and also handed to WaitAndRcvtLoop; each
    ''' exchange therefore costs at least two of these pauses on top of the wait for the reply.
    ''' </summary>
    Const SLEEP_INTVAL = 100
    'Commands for UA-767
    Dim MsgAck() As Byte = {&H1, &H50, &H43, &H37, &H30, &H6}
    ''' <summary>
    ''' MsgAck and MsgNAK are six bytes, the same length short replies are read with, and they
    ''' differ only in their last byte; MsgAck is written back after a data reply has passed all its
    ''' checks.
    ''' </summary>
    Dim MsgNAK() As Byte = {&H1, &H50, &H43, &H37, &H30, &H15}
    ''' <summary>
    ''' The seven-byte command arrays start with the same byte and end in a zero slot. AddBcc is run
    ''' on each array before it is written, and because the arrays are fields, repeated calls hand
    ''' the same array to AddBcc again.
    ''' </summary>
    Dim MsgOpenPort() As Byte = {&H2, &H43, &H50, &H43, &H30, &H35, &H0}
    Dim MsgClosePort() As Byte = {&H2, &H43, &H50, &H43, &H30, &H34, &H0}
    Dim MsgStartMeas() As Byte = {&H2, &H43, &H50, &H43, &H34, &H30, &H0}
    Dim MsgGetTime() As Byte = {&H2, &H43, &H50, &H43, &H31, &H33, &H0}
    Dim MsgSetTime1() As Byte = {&H2, &H43, &H50, &H43, &H33, &H31, &H0}
    ''' <summary>
    ''' Twenty bytes; SetMachTime writes the hex-text date into indexes 9 to 18 and leaves the rest.
    ''' The layout matches the data frame GetMachTime expects from reply index 6 on: index 1 here
    ''' matches reply index 7, indexes 7 and 8 match reply indexes 13 and 14, and indexes 9 to 18
    ''' match reply indexes 15 to 24.
    ''' </summary>
    Dim MsgSetTime2() As Byte = {&H2, &H44, &H50, &H43, &H30, &H30, &H30, &H41, &H30, _
                                 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Dim MsgGetID() As Byte = {&H2, &H43, &H50, &H43, &H37, &H30, &H0}
    Dim MsgSetID1() As Byte = {&H2, &H43, &H50, &H43, &H37, &H31, &H0}
    ''' <summary>
    ''' Same twenty-byte layout as MsgSetTime2; SetIDNumber writes the ten ID characters into
    ''' indexes 9 to 18 in reverse order, the counterpart of reply indexes 15 to 24 that GetIDNumber
    ''' reads back reversed.
    ''' </summary>
    Dim MsgSetID2() As Byte = {&H2, &H44, &H50, &H43, &H30, &H30, &H30, &H41, &H30, _
                               &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Dim MsgGetAlarm() As Byte = {&H2, &H43, &H50, &H43, &H31, &H31, &H0}
    Dim MsgSetAlarm1() As Byte = {&H2, &H43, &H50, &H43, &H33, &H30, &H0}
    ''' <summary>
    ''' Forty-four elements. Indexes 17 to 40 receive twelve two-character values from SetAlarmInfo,
    ''' an hour and a minute for each of six entries, and the fixed bytes before and after keep
    ''' their declared values. Shifted by six, indexes 17 to 40 line up with reply indexes 23 to 46,
    ''' which GetAlarmInfo decodes.
    ''' </summary>
    Dim MsgSetAlarm2() As Byte = {&H2, &H44, &H50, &H43, &H30, &H30, &H32, &H32, _
                                  &H30, &H30, &H30, &H30, &H30, &H30, &H30, &H30, &H30, _
                                  &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                  &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                  &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                  &H30, &H30, &H0}
    Dim MsgGetMeasData() As Byte = {&H2, &H43, &H50, &H43, &H31, &H30, &H0}
    Dim MsgEraseData() As Byte = {&H2, &H43, &H50, &H43, &H31, &H32, &H0}

    '   Local variables
    Dim _FT_Handle As Integer
    ''' <summary>
    ''' True once OpenPort has accepted a reply or has run in kick mode. It is set back to False
    ''' only when OpenPort gets a non-ACK reply or a wrong identity; write or wait failures leave it
    ''' unchanged, and ClosePort never touches it.
    ''' </summary>
    Dim bOpenPort As Boolean

#Region " Component Designer generated code "

    ''' <summary>
    ''' Designer constructor; adding the instance to the container makes the container's disposal
    ''' dispose this component as well.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    ''' <summary>
    ''' Parameterless constructor; InitializeComponent is empty, so no device work happens until
    ''' SetHandle and OpenPort are called.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is never assigned in this class, so the Nothing check skips and the work
        ' falls through to the base Dispose.
        If disposing Then
            If Not (components Is Nothing) Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer 
    Private components As System.ComponentModel.IContainer

    'Required method for Designer support - do not modify 
    'the contents of this method with the code editor. 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Stores the D2XX handle that every command uses. It must be set before OpenPort, because
    ''' nothing here opens the device and the field starts at zero.
    ''' </summary>
    Friend WriteOnly Property SetHandle() As Integer
        Set(ByVal Value As Integer)
            _FT_Handle = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends the open command and decides from one six-byte reply whether the unit answered and is
    ''' the expected model. With bKickMode True no byte is exchanged: the port is marked open and
    ''' success is reported straight away. On a write failure or a failed wait the method returns
    ''' False, bOpenPort keeps its previous value and OpenStatus still fires.
    ''' </summary>
    Friend Function OpenPort(ByVal bKickMode As Boolean, Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean  'Send again?
        Dim rBuff() As Byte = Nothing
        Dim BytesWritten As Integer
        Dim nRetry As Integer
        Dim ftStatus As Integer

        ' bRet stays False on every path that leaves the loop early, so the event and the return
        ' value report failure without extra code.
        Dim bRet As Boolean = False
        Dim ucCmmR As Byte

        ' Kick mode jumps past the purge and the loop to LBL_EXIT, so OpenStatus is raised with
        ' True even though the device was never contacted.
        If bKickMode Then
            bRet = True
            bOpenPort = True
            sErr = ""
            GoTo LBL_EXIT
        End If

        ' Clearing both buffers first keeps stale bytes from an earlier exchange out of rBuff. The
        ' purge status is not acted on, because the next write overwrites ftStatus.
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        ' AddBcc runs once, outside the loop, so every resend after bRetry writes exactly the same
        ' bytes.
        AddBcc(MsgOpenPort)

        ' The loop lets Exit Do end the exchange from any step and lets Continue Do resend; every
        ' path that does not retry leaves after a single pass.
        Do
            'Send Open Port Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgOpenPort(0), MsgOpenPort.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err OpenPort:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            ' The open command goes out a second time after a pause, with no purge in between, and
            ' only one reply is read after both writes.
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgOpenPort(0), MsgOpenPort.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err OpenPort:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Recieve contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT,
                    MAX_RETRY, SLEEP_INTVAL, False, nRetry, bRetry, rBuff, 6, False) = False Then
                ' sErr is not passed to WaitAndRcvtLoop, so on this path it keeps the caller's
                ' value, and OpenStatus reports that value with False.
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            ' When bRetry comes back True, the whole command is sent again from the top of the
            ' loop.
            If bRetry = True Then
                Continue Do
            End If

            ' rBuff(5) is the last byte of the six-byte reply; any value other than ACK, a NAK
            ' included, is reported as "Rcv NAK".
            ucCmmR = rBuff(5)
            If ucCmmR = ACK Then
                bRet = True
                bOpenPort = True
                sErr = ""
            Else
                bRet = False
                bOpenPort = False
                sErr = "Rcv NAK"
            End If

            ' This identity test runs after the ACK test and overrides it: an ACK reply whose
            ' bytes 1 and 2 are not &H37 and &H30 still fails with "Not UA-767PC".
            If rBuff(1) <> &H37 Or rBuff(2) <> &H30 Then
                bRet = False
                bOpenPort = False
                sErr = "Not UA-767PC"
                WriteLogFile("UA787 OpenPort Not UA-767PC")
            End If

            Exit Do
        Loop

' Every path, kick mode included, reaches this label, so the event and the return value always
' agree.
LBL_EXIT:
        RaiseEvent OpenStatus(bRet, sErr, "UA-767PC")

        Return bRet

    End Function

    ''' <summary>
    ''' Sends the close command and reports its single reply through CloseStatus. Unlike the other
    ''' commands it does not test bOpenPort and does not change it, so it is sent whatever OpenPort
    ''' last decided.
    ''' </summary>
    Friend Function ClosePort(Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean  'Send again?
        Dim rBuff() As Byte = Nothing
        Dim BytesWritten As Integer
        Dim nRetry As Integer
        Dim ftStatus As Integer

        Dim bRet As Boolean = False
        Dim ucCmmR As Byte

        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        ' As in OpenPort, AddBcc runs once before the loop, so any resend repeats the same bytes.
        AddBcc(MsgClosePort)

        Do
            'Send Close Port Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgClosePort(0), MsgClosePort.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err ClosePort:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Recieve contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT,
                    MAX_RETRY, SLEEP_INTVAL, False, nRetry, bRetry, rBuff, 6, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            ' Three outcomes: ACK succeeds, NAK gives "Rcv NAK", and any other final byte gives
            ' "Rcv ?". No identity check is made here.
            ucCmmR = rBuff(5)
            If ucCmmR = ACK Then
                sErr = ""
                bRet = True
            ElseIf (ucCmmR = NAK) Then
                sErr = "Rcv NAK"
                bRet = False
            Else
                sErr = "Rcv ?"
                bRet = False
            End If

            Exit Do
        Loop

        ' CloseStatus fires on every path, failures included, after the loop has ended.
        RaiseEvent CloseStatus(bRet, sErr)

        Return bRet

    End Function

    ''' <summary>
    ''' Asks the unit to start a measurement. Success needs only a reply that is not a NAK frame;
    ''' the reply is not otherwise inspected and no ACK is sent back.
    ''' </summary>
    Friend Function StartMeas(Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False


        'Check status
        If bOpenPort = False Then
            ' Leaves with the default False, without purging, raising an event or setting sErr;
            ' the other commands that test bOpenPort behave the same way.
            Exit Function
        End If

        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        'Add Bcc
        Call AddBcc(MsgStartMeas)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgStartMeas(0), MsgStartMeas.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err StartMeas:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Recieve contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                               False, nRetry, bRetry, rBuff, 6, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err StartMeas:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' The NAK test needs both rBuff(0) = SH and rBuff(5) = NAK, so a reply with any other
            ' first byte counts as accepted even if its last byte is NAK.
            bRet = True
            Exit Do
        Loop

        Return bRet

    End Function

    ''' <summary>
    ''' Reads the unit's clock into dtMachTime. A 26-byte reply is expected: a six-byte answer, then
    ''' a data frame from index 6 whose indexes 15 to 24 hold year offset, month, day, hour and
    ''' minute as two hexadecimal characters each. ACK goes out once the frame passes its checks and
    ''' before decoding, so a decoding problem never leads to a resend.
    ''' </summary>
    Friend Function GetMachTime(ByRef dtMachTime As Date, Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False

        ' dtTmp is never assigned, so it always holds the default Date value and serves as the
        ' result for an impossible date.
        Dim dtTmp As Date

        'Check status
        If bOpenPort = False Then
            Exit Function
        End If


        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        Call AddBcc(MsgGetTime)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgGetTime(0), MsgGetTime.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err GetMachTime:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Receive Contactmessage
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL,
                               False, nRetry, bRetry, rBuff, 26, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If


            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err GetMachTime:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' A UBound below 25 means fewer than 26 bytes arrived; the reads below go up to index
            ' 24, so this test has to come before them.
            If (UBound(rBuff) < 25) Then
                sErr = "Err GetMachTime:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' Bytes 7, 13 and 14 must equal what MsgSetTime2 holds at indexes 1, 7 and 8, and byte
            ' 6 must be SX; Or evaluates all four comparisons even after one has failed.
            If (rBuff(6) <> SX) Or (rBuff(7) <> &H44) Or
                (rBuff(13) <> &H41) Or (rBuff(14) <> &H30) Then
                sErr = "Err GetMachTime:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Check Bcc
            If ChkBcc(rBuff, 6) = False Then
                sErr = "Err GetMachTime:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Send ACK
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err GetMachTime:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            Dim yyyy, mm, dd, hh, nn As String
            ' Each field is two ASCII hex characters turned into a number by CInt on "&H" text and
            ' then padded; for example bytes "0" and "C" give "&H0C", which is 12 and is formatted
            ' as "12". The year arrives as an offset, so 1900 is added before it is formatted to
            ' four digits. A character that is not a hex digit makes CInt throw, outside the Try
            ' below.
            yyyy = Format(CInt("&H" & Chr(rBuff(15)).ToString &
                        Chr(rBuff(16)).ToString) + 1900, "0000")
            mm = Format(CInt("&H" & Chr(rBuff(17)).ToString &
                        Chr(rBuff(18)).ToString), "00")
            dd = Format(CInt("&H" & Chr(rBuff(19)).ToString &
                        Chr(rBuff(20)).ToString), "00")
            hh = Format(CInt("&H" & Chr(rBuff(21)).ToString &
                        Chr(rBuff(22)).ToString), "00")
            nn = Format(CInt("&H" & Chr(rBuff(23)).ToString &
                        Chr(rBuff(24)).ToString), "00")

            ' Check incorrect Datetime
            If ChkCorrectDateTime(yyyy, mm, dd, hh, nn) = False Then
                dtMachTime = dtTmp
            Else

                'Create formatprovider
                Dim sCulture As String = sLang & IIf(sArea <> "", "-" & sArea, "")
                Dim stdFmt As New Globalization.CultureInfo(sCulture, True)

                Try
                    ' Each case builds its text in exactly the order of its own format string, so
                    ' the field order only has to agree within a case; the seconds are always the
                    ' literal ":00". English outside "US" falls back to day first, like the Case
                    ' Else branch.
                    Select Case sLang
                        Case "ja"
                            dtMachTime = Date.ParseExact(yyyy & "/" & mm & "/" & dd & " " &
                                hh & ":" & nn & ":00",
                                "yyyy/MM/dd HH:mm:00", stdFmt, Globalization.DateTimeStyles.NoCurrentDateDefault)

                        Case "en"
                            Select Case sArea
                                Case "US"
                                    dtMachTime = Date.ParseExact(mm & "-" & dd & "-" & yyyy & " " &
                                        hh & ":" & nn & ":00",
                                        "MM-dd-yyyy HH:mm:00", stdFmt, Globalization.DateTimeStyles.NoCurrentDateDefault)
                                Case Else
                                    dtMachTime = Date.ParseExact(dd & "-" & mm & "-" & yyyy & " " &
                                        hh & ":" & nn & ":00",
                                        "dd-MM-yyyy HH:mm:00", stdFmt, Globalization.DateTimeStyles.NoCurrentDateDefault)
                            End Select

                        Case "zh"
                            dtMachTime = Date.ParseExact(yyyy & "-" & mm & "-" & dd & " " &
                                hh & ":" & nn & ":00",
                                "yyyy-MM-dd HH:mm:00", stdFmt, Globalization.DateTimeStyles.NoCurrentDateDefault)

                        ' "fr", "es", "ru" and any language not listed are parsed day first.
                        Case Else
                            dtMachTime = Date.ParseExact(dd & "-" & mm & "-" & yyyy & " " &
                                hh & ":" & nn & ":00",
                                "dd-MM-yyyy HH:mm:00", stdFmt, Globalization.DateTimeStyles.NoCurrentDateDefault)
                    End Select
                Catch ex As Exception
                    ' A ParseExact failure falls back to whatever GetDefaultDate returns for the
                    ' same language, area and culture.
                    dtMachTime = GetDefaultDate(sLang, sArea, stdFmt)
                End Try

            End If

            ' bRet becomes True for a parsed date, for the default Date value and for the
            ' GetDefaultDate fallback alike.
            bRet = True
            Exit Do
        Loop

        Return bRet

    End Function

    ''' <summary>
    ''' Writes dtSet to the unit in two exchanges: MsgSetTime1 is sent and must be answered without
    ''' a NAK frame, then MsgSetTime2 carries year offset, month, day, hour and minute. The seconds
    ''' of dtSet are not transmitted.
    ''' </summary>
    Friend Function SetMachTime(ByVal dtSet As Date, Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False
        Dim sYY, sMM, sDD, sHH, sNN As String

        'Check status
        If bOpenPort = False Then
            Exit Function
        End If

        ' Transform Year
        sYY = Right("00" & Hex(Format(dtSet, "yyyyy") - 1900), 2)
        ' Transform Month
        sMM = Right("00" & Hex(Format(dtSet, "MM")), 2)
        ' Transform Day
        sDD = Right("00" & Hex(Format(dtSet, "dd")), 2)
        ' Transform Hour
        sHH = Right("00" & Hex(Format(dtSet, "HH")), 2)
        ' Transform Minute
        sNN = Right("00" & Hex(Format(dtSet, "mm")), 2)

        'Transform Date
        ' Trans Year
        MsgSetTime2(9) = AscW(Left(sYY, 1))
        ' The first hex digit goes to the lower index, the order in which GetMachTime reads the
        ' pairs back from reply indexes 15 to 24.
        MsgSetTime2(10) = AscW(Right(sYY, 1))
        ' Trans Month
        MsgSetTime2(11) = AscW(Left(sMM, 1))
        MsgSetTime2(12) = AscW(Right(sMM, 1))
        ' Trans Day
        MsgSetTime2(13) = AscW(Left(sDD, 1))
        MsgSetTime2(14) = AscW(Right(sDD, 1))
        ' Trans Hour
        MsgSetTime2(15) = AscW(Left(sHH, 1))
        MsgSetTime2(16) = AscW(Right(sHH, 1))
        ' Trans Minute
        MsgSetTime2(17) = AscW(Left(sNN, 1))
        MsgSetTime2(18) = AscW(Right(sNN, 1))

        ' AddBcc runs after the date bytes are in MsgSetTime2, so it works on this call's date
        ' rather than on the previous call's.
        Call AddBcc(MsgSetTime1)
        Call AddBcc(MsgSetTime2)

        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgSetTime1(0), MsgSetTime1.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err SetMachTime:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Receive contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                False, nRetry, bRetry, rBuff, 6, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err SetMachTime:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If


            'Send 2nd Command
            nRetry = 0
            ' nRetry was reset just before, so this exchange starts its count afresh instead of
            ' continuing from what the first exchange left. Continue Do in this inner loop resends
            ' only MsgSetTime2; its Exit Do leads to the outer Exit Do below.
            Do
                'Send Command
                ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgSetTime2(0), MsgSetTime2.Length, BytesWritten)
                If ftStatus <> D2XX_Unit_NET.FT_OK Then
                    sErr = "Err SetMachTime:FT_Write_Bytes:" & Format(ftStatus)
                    WriteLogFile(sErr)
                    Exit Do
                End If

                D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

                'Receive contact message
                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                    False, nRetry, bRetry, rBuff, 6, False) = False Then
                    Exit Do
                End If

                D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

                If bRetry = True Then
                    Continue Do
                End If

                'Check Receive NAK
                If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                    sErr = "Err SetMachTime:Command Refused(RCV NAK)"
                    WriteLogFile(sErr)
                    Exit Do
                End If

                ' bRet becomes True only here, after both commands have received replies that are
                ' not NAK frames.
                bRet = True

                Exit Do
            Loop

            ' Reached after the inner loop ends, whether it succeeded or not, so a failure of the
            ' second command never causes the first one to be sent again.
            Exit Do
        Loop

        Return bRet

    End Function

    ''' <summary>
    ''' Reads a ten-character ID from reply indexes 15 to 24 and returns it in reverse order, so
    ''' index 24 becomes the first character. The reply checks match GetMachTime: at least 26 bytes,
    ''' the same fixed bytes at 6, 7, 13 and 14, ChkBcc from index 6, then ACK. sIDNumber is
    ''' assigned only after all of these have passed.
    ''' </summary>
    Friend Function GetIDNumber(ByRef sIDNumber As String, Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False

        'Check status
        If bOpenPort = False Then
            Exit Function
        End If

        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        Call AddBcc(MsgGetID)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgGetID(0), MsgGetID.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err GetIDNumber:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Recieve Contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                False, nRetry, bRetry, rBuff, 26, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err GetIDNumber:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' The same length rule as GetMachTime: UBound below 25 would leave indexes 15 to 24
            ' partly missing.
            If (UBound(rBuff) < 25) Then
                sErr = "Err GetIDNumber:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            If (rBuff(6) <> SX) Or (rBuff(7) <> &H44) Or _
                (rBuff(13) <> &H41) Or (rBuff(14) <> &H30) Then
                sErr = "Err GetIDNumber:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Check Bcc
            If ChkBcc(rBuff, 6) = False Then
                sErr = "Err GetIDNumber:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Send ACK
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err GetIDNumber:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            ' For example, if indexes 15 to 24 hold "A" through "J", the result is "JIHGFEDCBA".
            sIDNumber = (Chr(rBuff(24)).ToString &
                        Chr(rBuff(23)).ToString &
                        Chr(rBuff(22)).ToString &
                        Chr(rBuff(21)).ToString &
                        Chr(rBuff(20)).ToString &
                        Chr(rBuff(19)).ToString &
                        Chr(rBuff(18)).ToString &
                        Chr(rBuff(17)).ToString &
                        Chr(rBuff(16)).ToString &
                        Chr(rBuff(15)).ToString)

            bRet = True
            Exit Do
        Loop

        Return bRet

    End Function

    ''' <summary>
    ''' Writes an ID in two exchanges, following the pattern of SetMachTime. A string shorter than
    ''' ten characters makes it return False before any I/O, and characters after the tenth are
    ''' ignored.
    ''' </summary>
    Friend Function SetIDNumber(ByVal sIDNumber As String, Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False

        'Check status
        If bOpenPort = False Then
            Exit Function
        End If

        ' A Nothing argument would throw here, because .Length is read without a check.
        If sIDNumber.Length < 10 Then
            Exit Function
        End If

        'Create Data 
        MsgSetID2(18) = AscW(Mid(sIDNumber, 1, 1))
        ' Character 1 goes to index 18 and character 10 to index 9, the mirror of GetIDNumber, so
        ' an ID written here and read back keeps its order. A character whose code is above 255
        ' does not fit in a Byte and throws on assignment.
        MsgSetID2(17) = AscW(Mid(sIDNumber, 2, 1))
        MsgSetID2(16) = AscW(Mid(sIDNumber, 3, 1))
        MsgSetID2(15) = AscW(Mid(sIDNumber, 4, 1))
        MsgSetID2(14) = AscW(Mid(sIDNumber, 5, 1))
        MsgSetID2(13) = AscW(Mid(sIDNumber, 6, 1))
        MsgSetID2(12) = AscW(Mid(sIDNumber, 7, 1))
        MsgSetID2(11) = AscW(Mid(sIDNumber, 8, 1))
        MsgSetID2(10) = AscW(Mid(sIDNumber, 9, 1))
        MsgSetID2(9) = AscW(Mid(sIDNumber, 10, 1))

        Call AddBcc(MsgSetID1)
        Call AddBcc(MsgSetID2)

        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgSetID1(0), MsgSetID1.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err SetIDNumber:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Receive contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                False, nRetry, bRetry, rBuff, 6, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err SetIDNumber:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Send 2nd Command 
            nRetry = 0
            ' Same two-stage pattern as SetMachTime: only MsgSetID2 is resent on bRetry, and bRet
            ' is set only after its reply is not a NAK frame.
            Do
                'Send Command
                ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgSetID2(0), MsgSetID2.Length, BytesWritten)
                If ftStatus <> D2XX_Unit_NET.FT_OK Then
                    sErr = "Err SetIDNumber:FT_Write_Bytes:" & Format(ftStatus)
                    WriteLogFile(sErr)
                    Exit Do
                End If

                D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

                'Receive contact message
                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                    False, nRetry, bRetry, rBuff, 6, False) = False Then
                    Exit Do
                End If

                D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

                If bRetry = True Then
                    Continue Do
                End If

                'Check Receive NAK
                If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                    sErr = "Err SetIDNumber:Command Refused(RCV NAK)"
                    WriteLogFile(sErr)
                    Exit Do
                End If

                bRet = True

                Exit Do
            Loop

            Exit Do
        Loop

        Return bRet

    End Function

    ''' <summary>
    ''' Reads six hour/minute pairs into TimeSet from a reply of at least 50 bytes. Only bytes 6 and
    ''' 7 are compared as fixed markers, fewer than for the clock and ID replies. The values are
    ''' decoded from indexes 23 to 46 after ACK has been sent.
    ''' </summary>
    Friend Function GetAlarmInfo(ByRef TimeSet As clsABPM.tTimeSet, Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False

        'Check status
        If bOpenPort = False Then
            Exit Function
        End If

        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        Call AddBcc(MsgGetAlarm)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgGetAlarm(0), MsgGetAlarm.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err GetAlarmInfo:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Receive contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                False, nRetry, bRetry, rBuff, 50, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err GetAlarmInfo:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If


            ' A UBound below 49 means fewer than 50 bytes arrived; the highest index read below is
            ' 46.
            If (UBound(rBuff) < 49) Then
                sErr = "Err GetAlarmInfo:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            If (rBuff(6) <> SX) Or (rBuff(7) <> &H44) Then
                sErr = "Err GetAlarmInfo:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Check Bcc
            If ChkBcc(rBuff, 6) = False Then
                sErr = "Err GetAlarmInfo:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Send ACK
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err GetAlarmInfo:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            ' Pair k, from 1 to 6, starts at index 23 + 4 × (k − 1): hour1 at 23–24, min1 at
            ' 25–26, hour6 at 43–44 and min6 at 45–46. A character that is not a hex digit makes
            ' CInt throw after ACK has already gone out, leaving the fields assigned so far
            ' changed.
            With TimeSet
                .hour1 = CInt("&H" & Chr(rBuff(23)).ToString & _
                                Chr(rBuff(24)).ToString)
                .min1 = CInt("&H" & Chr(rBuff(25)).ToString & _
                                Chr(rBuff(26)).ToString)
                .hour2 = CInt("&H" & Chr(rBuff(27)).ToString & _
                                Chr(rBuff(28)).ToString)
                .min2 = CInt("&H" & Chr(rBuff(29)).ToString & _
                                Chr(rBuff(30)).ToString)
                .hour3 = CInt("&H" & Chr(rBuff(31)).ToString & _
                                Chr(rBuff(32)).ToString)
                .min3 = CInt("&H" & Chr(rBuff(33)).ToString & _
                                Chr(rBuff(34)).ToString)
                .hour4 = CInt("&H" & Chr(rBuff(35)).ToString & _
                                Chr(rBuff(36)).ToString)
                .min4 = CInt("&H" & Chr(rBuff(37)).ToString & _
                                Chr(rBuff(38)).ToString)
                .hour5 = CInt("&H" & Chr(rBuff(39)).ToString & _
                                Chr(rBuff(40)).ToString)
                .min5 = CInt("&H" & Chr(rBuff(41)).ToString & _
                                Chr(rBuff(42)).ToString)
                .hour6 = CInt("&H" & Chr(rBuff(43)).ToString & _
                                Chr(rBuff(44)).ToString)
                .min6 = CInt("&H" & Chr(rBuff(45)).ToString & _
                                Chr(rBuff(46)).ToString)
            End With

            bRet = True

            Exit Do
        Loop

        Return bRet

    End Function

    ''' <summary>
    ''' Sends the six hour/minute pairs from TimeSet in two exchanges, MsgSetAlarm1 first and then
    ''' MsgSetAlarm2, after TransAsciiToByte has placed the pairs in MsgSetAlarm2 indexes 17 to 40.
    ''' </summary>
    Friend Function SetAlarmInfo(ByVal TimeSet As clsABPM.tTimeSet, Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False

        'Check status
        If bOpenPort = False Then
            Exit Function
        End If

        'Create Message
        Call TransAsciiToByte(TimeSet.hour1, MsgSetAlarm2(17), MsgSetAlarm2(18))
        ' Each call receives one value and the two consecutive slots for it, moving on two indexes
        ' per value. The slots match GetAlarmInfo's reply indexes shifted by six; for example min1
        ' sits at 19–20 here and at 25–26 there.
        Call TransAsciiToByte(TimeSet.min1, MsgSetAlarm2(19), MsgSetAlarm2(20))
        Call TransAsciiToByte(TimeSet.hour2, MsgSetAlarm2(21), MsgSetAlarm2(22))
        Call TransAsciiToByte(TimeSet.min2, MsgSetAlarm2(23), MsgSetAlarm2(24))
        Call TransAsciiToByte(TimeSet.hour3, MsgSetAlarm2(25), MsgSetAlarm2(26))
        Call TransAsciiToByte(TimeSet.min3, MsgSetAlarm2(27), MsgSetAlarm2(28))
        Call TransAsciiToByte(TimeSet.hour4, MsgSetAlarm2(29), MsgSetAlarm2(30))
        Call TransAsciiToByte(TimeSet.min4, MsgSetAlarm2(31), MsgSetAlarm2(32))
        Call TransAsciiToByte(TimeSet.hour5, MsgSetAlarm2(33), MsgSetAlarm2(34))
        Call TransAsciiToByte(TimeSet.min5, MsgSetAlarm2(35), MsgSetAlarm2(36))
        Call TransAsciiToByte(TimeSet.hour6, MsgSetAlarm2(37), MsgSetAlarm2(38))
        Call TransAsciiToByte(TimeSet.min6, MsgSetAlarm2(39), MsgSetAlarm2(40))

        ' AddBcc runs only after all twelve values are in place.
        Call AddBcc(MsgSetAlarm1)
        Call AddBcc(MsgSetAlarm2)

        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgSetAlarm1(0), MsgSetAlarm1.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err SetAlarmInfo:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Receive contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                False, nRetry, bRetry, rBuff, 6, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err SetAlarmInfo:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Send 2nd Command
            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)
            ' This command alone adds an extra pause before the second command; the counter is
            ' reset so the second exchange starts from zero.
            nRetry = 0
            Do
                'Send Command
                ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgSetAlarm2(0), MsgSetAlarm2.Length, BytesWritten)
                If ftStatus <> D2XX_Unit_NET.FT_OK Then
                    sErr = "Err SetAlarmInfo:FT_Write_Bytes:" & Format(ftStatus)
                    WriteLogFile(sErr)
                    Exit Do
                End If

                D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

                'Receive contact message
                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                    False, nRetry, bRetry, rBuff, 6, False) = False Then
                    Exit Do
                End If

                D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

                If bRetry = True Then
                    Continue Do
                End If

                'Check Receive NAK
                If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                    sErr = "Err SetAlarmInfo:Command Refused(RCV NAK)"
                    WriteLogFile(sErr)
                    Exit Do
                End If

                ' True only when both commands have received replies that are not NAK frames; an
                ' inner failure leaves bRet False and the outer Exit Do ends the method.
                bRet = True

                Exit Do
            Loop

            Exit Do
        Loop

        Return bRet

    End Function

    ''' <summary>
    ''' Downloads all stored readings into MeasData, which is resized to the record count. The reply
    ''' is awaited with the long timeout and with the flag that every other command passes as False,
    ''' and its length comes from four hex characters inside the reply. Each record takes 22 bytes,
    ''' starting at index 15, and is decoded field by field from two-character hex values.
    ''' </summary>
    Friend Function GetMeasData(ByRef MeasData() As clsABPM.tMeasData, Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False
        Dim i, cnt, len As Integer
        Dim u1, u2, u3, u4 As Char

        'Check status
        If bOpenPort = False Then
            Exit Function
        End If

        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        Call AddBcc(MsgGetMeasData)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgGetMeasData(0), MsgGetMeasData.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err GetMeasData:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Receive contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT2, MAX_RETRY, SLEEP_INTVAL, _
                                True, nRetry, bRetry, rBuff, 6, False) = False Then
                ' A False from the long wait ends the download with MeasData untouched, since it
                ' is only resized after all checks.
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err GetMeasData:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Check Len
            u1 = Chr(rBuff(13))
            u2 = Chr(rBuff(12))
            u3 = Chr(rBuff(11))
            u4 = Chr(rBuff(10))
            ' The length is four hex characters at indexes 10 to 13, with index 10 the most
            ' significant; for example "0", "0", "B", "0" read as &H00B0 = 176. The reply must
            ' then hold 16 + 176 = 192 bytes, that is a UBound of at least 191. This length test
            ' runs before the marker and ChkBcc checks.
            len = CInt("&H" & u4.ToString & u3.ToString & u2.ToString & u1.ToString)
            If (UBound(rBuff) + 1) < (16 + len) Then
                sErr = "Err GetMeasData:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            If (rBuff(6) <> SX) Or (rBuff(7) <> &H44) Then
                sErr = "Err GetMeasData:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Check Bcc
            If ChkBcc(rBuff, 6) = False Then
                sErr = "Err GetMeasData:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            'Send ACK
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err GetMeasData:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            'Save to structure
            cnt = CInt(len / 22)
            ' ReDim without Preserve replaces whatever array the caller passed, since MeasData is
            ' ByRef.
            ReDim MeasData(cnt - 1)
            For i = 0 To cnt - 1
                With MeasData(i)
                    ' Record i starts at 22 × i + 15, with two characters per field: SysDia, dia,
                    ' pul, errcode and eventcode at offsets 0 to 9, then year offset, month, day,
                    ' hour and minute at offsets 10 to 19; offsets 20 and 21 are not read. For
                    ' record 1 that covers indexes 37 to 56.
                    .SysDia = CInt("&H" & Chr(rBuff(22 * i + 15)).ToString &
                            Chr(rBuff(22 * i + 16)).ToString)
                    .dia = CInt("&H" & Chr(rBuff(22 * i + 17)).ToString & _
                            Chr(rBuff(22 * i + 18)).ToString)
                    .pul = CInt("&H" & Chr(rBuff(22 * i + 19)).ToString & _
                            Chr(rBuff(22 * i + 20)).ToString)
                    .errcode = CInt("&H" & Chr(rBuff(22 * i + 21)).ToString & _
                            Chr(rBuff(22 * i + 22)).ToString)
                    .eventcode = CInt("&H" & Chr(rBuff(22 * i + 23)).ToString &
                            Chr(rBuff(22 * i + 24)).ToString)
                    ' As in GetMachTime, the year arrives as an offset and 1900 is added.
                    .yy = CInt("&H" & Chr(rBuff(22 * i + 25)).ToString & Chr(rBuff(22 * i + 26)).ToString) + 1900
                    .mm = CInt("&H" & Chr(rBuff(22 * i + 27)).ToString & Chr(rBuff(22 * i + 28)).ToString)
                    .dd = CInt("&H" & Chr(rBuff(22 * i + 29)).ToString & Chr(rBuff(22 * i + 30)).ToString)
                    .hh = CInt("&H" & Chr(rBuff(22 * i + 31)).ToString & Chr(rBuff(22 * i + 32)).ToString)
                    .nn = CInt("&H" & Chr(rBuff(22 * i + 33)).ToString & Chr(rBuff(22 * i + 34)).ToString)

                    ' Check incorrect datetime
                    If ChkCorrectDateTime(MeasData(i).yy.ToString,
                                      MeasData(i).mm.ToString,
                                      MeasData(i).dd.ToString,
                                      MeasData(i).hh.ToString,
                                      MeasData(i).nn.ToString) = False Then

                        ' Unlike GetMachTime, a bad date does not replace the values: the record
                        ' keeps the decoded numbers and is only flagged. The check receives plain
                        ' Integer text without zero padding, so a month of 3 arrives as "3" rather
                        ' than "03".
                        MeasData(i).bCorrectDate = False

                    Else

                        MeasData(i).bCorrectDate = True

                    End If
                End With
            Next i

            bRet = True

            Exit Do
        Loop

        Return bRet

    End Function

    ''' <summary>
    ''' Sends the erase command; like StartMeas, it counts any reply that is not a NAK frame as
    ''' success and sends no ACK.
    ''' </summary>
    Friend Function EraseData(Optional ByRef sErr As String = "") As Boolean
        Dim bRetry As Boolean       'Send again?
        Dim rBuff() As Byte = Nothing   'Recieve buffer
        Dim BytesWritten As Integer 'Writed Bytes
        Dim nRetry As Integer       'Retries used
        Dim ftStatus As Integer     'Mehtod result

        Dim bRet As Boolean = False

        'Check status
        If bOpenPort = False Then
            Exit Function
        End If

        'Clear Buffer
        ftStatus = D2XX_Unit_NET.FT_Purge(_FT_Handle, D2XX_Unit_NET.FT_PURGE_RX Or D2XX_Unit_NET.FT_PURGE_TX)

        Call AddBcc(MsgEraseData)

        Do
            'Send Command
            ftStatus = D2XX_Unit_NET.FT_Write_Bytes(_FT_Handle, MsgEraseData(0), MsgEraseData.Length, BytesWritten)
            If ftStatus <> D2XX_Unit_NET.FT_OK Then
                sErr = "Err EraseData:FT_Write_Bytes:" & Format(ftStatus)
                WriteLogFile(sErr)
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            'Receive contact message
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, _
                                False, nRetry, bRetry, rBuff, 6, False) = False Then
                Exit Do
            End If

            D2XX_Unit_NET.Sleep(SLEEP_INTVAL)

            If bRetry = True Then
                Continue Do
            End If

            'Check Receive NAK
            If (rBuff(0) = SH) And (rBuff(5) = NAK) Then
                sErr = "Err EraseData:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' Success here means only that the reply was not a NAK frame; nothing confirms that
            ' data was actually erased.
            bRet = True
            Exit Do
        Loop

        Return bRet

    End Function

End Class
