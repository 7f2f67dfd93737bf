' Drives a device over a USB serial link through the FT_ driver calls, sending fixed command
' frames and checking the device's replies. SetHandle must supply the driver handle first.
' OpenPort then sets the shared bOpenPort flag, and every other command except ClosePort returns
' False straight away while that flag is clear. Each command follows the same path: purge the
' buffers, append a check byte with AddBcc, write the frame, wait for the reply with
' WaitAndRcvtLoop, test for a refusal, and for reads validate and decode the data and then send
' MsgAck. Values travel as pairs of ASCII hex digits, which the Get methods decode and the Set
' methods encode into the same positions.
Imports System.Globalization

''' <summary>
''' A Component, so a form designer can host it; the constructor that takes a container adds the
''' instance to that container.
''' </summary>
Public Class clsUB511
    Inherits System.ComponentModel.Component

#Region " Component Designer generated code "

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are disposed only on an explicit Dispose call (disposing True), not when the
        ' finalizer runs.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

#End Region

#Region "Declare Local Variables and Constants"
    ''' <summary>
    ''' MAX_RETRY and the two timeouts are only passed on to WaitAndRcvtLoop; only GetMeasData uses
    ''' the longer MAX_TMOUT2, for the long data reply.
    ''' </summary>
    Const MAX_RETRY As Integer = 3
    Const MAX_TMOUT As Integer = 3000
    Const MAX_TMOUT2 As Integer = 15000
    ''' <summary>
    ''' Pause given to Sleep after every write and receive so the device has time before the next
    ''' step.
    ''' </summary>
    Const SLEEP_INTVAL As Integer = 100

    ''' <summary>
    ''' The two six-byte acknowledgement frames differ only in their last byte. That is why each
    ''' command reads byte 5 of a six-byte reply to tell acceptance from refusal.
    ''' </summary>
    Dim MsgAck() As Byte = {&H1, &H50, &H43, &H35, &H30, &H6}
    Dim MsgNAK() As Byte = {&H1, &H50, &H43, &H35, &H30, &H15}

    ''' <summary>
    ''' The last byte of each command frame starts as zero and is given to AddBcc before sending.
    ''' These arrays are instance fields, so the bytes that the Set methods and GetMeasData write
    ''' into them stay there until the next call overwrites them.
    ''' </summary>
    Dim MsgOpenPort() As Byte = {&H2, &H43, &H50, &H43, &H30, &H35, &H0}
    Dim MsgClosePort() As Byte = {&H2, &H43, &H50, &H43, &H30, &H34, &H0}

    Dim MsgStartMeas() As Byte = {&H2, &H43, &H50, &H43, &H34, &H30, &H0}
    Dim MsgGetTime() As Byte = {&H2, &H43, &H50, &H43, &H31, &H33, &H0}
    Dim MsgSetTime1() As Byte = {&H2, &H43, &H50, &H43, &H33, &H31, &H0}
    ''' <summary>
    ''' A 20-byte data frame. SetMachTime overwrites indexes 9 to 18 with ten ASCII hex digits. In a
    ''' received reply the same fields sit six bytes later, at 15 to 24, after the six-byte
    ''' acknowledgement.
    ''' </summary>
    Dim MsgSetTime2() As Byte = {&H2, &H44, &H50, &H43, &H30, &H30, &H30, &H41, &H30, _
                                            &H0, _
                                            &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Dim MsgGetID() As Byte = {&H2, &H43, &H50, &H43, &H77, &H70, &H0}
    Dim MsgSetID1() As Byte = {&H2, &H43, &H50, &H43, &H77, &H71, &H0}
    ''' <summary>
    ''' Same layout as MsgSetTime2. SetIDNumber puts the ten ID characters at indexes 9 to 18 in
    ''' reverse order.
    ''' </summary>
    Dim MsgSetID2() As Byte = {&H2, &H44, &H50, &H43, &H30, &H30, &H30, &H41, &H30, _
                                            &H0, _
                                            &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Dim MsgGetAlarm() As Byte = {&H2, &H43, &H50, &H43, &H31, &H31, &H0}
    Dim MsgSetAlarm1() As Byte = {&H2, &H43, &H50, &H43, &H33, &H30, &H0}
    ''' <summary>
    ''' A 44-byte frame. SetAlarmInfo fills indexes 17 to 40 with twelve two-digit fields: six pairs
    ''' of hour and minute. GetAlarmInfo reads the same fields at 23 to 46 of a reply.
    ''' </summary>
    Dim MsgSetAlarm2() As Byte = {&H2, &H44, &H50, &H43, &H30, &H30, &H32, &H32, &H30, &H30, _
                                      &H30, &H30, &H30, &H30, &H30, &H30, &H30, _
                                      &H0, _
                                      &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                      &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                      &H0, &H0, &H0, &H0, &H0, &H0}

    Dim MsgGetMeasData() As Byte = {&H2, &H43, &H50, &H43, &H31, &H30, &H0}
    Dim MsgEraseData() As Byte = {&H2, &H43, &H50, &H43, &H31, &H32, &H0}

    ''' <summary>
    ''' Driver handle used by every FT_Purge and FT_Write_Bytes call; it stays zero until SetHandle
    ''' is called.
    ''' </summary>
    Dim _FT_Handle As Integer
    ''' <summary>
    ''' Set by OpenPort on success or in kick mode, and cleared by ClosePort whatever the result.
    ''' Every other command checks it first.
    ''' </summary>
    Dim bOpenPort As Boolean

#End Region

#Region "Declare Event Handler at Open/Close Status"
    'Declare user-defined events - result of opening port
    Public Event OpenStatus(ByVal bRet As Boolean, ByVal sErr As String, ByVal sKind As String)
    'Declare user-defined events - result of closing port
    Public Event CloseStatus(ByVal bRet As Boolean, ByVal sErr As String)
#End Region

    ''' <summary>
    ''' Stores the driver handle opened elsewhere. It must be called before OpenPort, because every
    ''' exchange uses this value.
    ''' </summary>
    Friend WriteOnly Property SetHandle() As Integer
        Set(ByVal Value As Integer)
            _FT_Handle = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends the open command and checks that the device both acknowledges it and identifies as the
    ''' expected model. With bKickMode the exchange is skipped and the port is just marked open.
    ''' OpenStatus is raised on every path, and its result matches the return value.
    ''' </summary>
    Friend Function OpenPort(ByVal bKickMode As Boolean, Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim tmpByte As Byte
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        ' In kick mode no bytes are sent, so sErr is cleared and success is reported without any
        ' check of the device.
        If bKickMode = True Then
            bRet = True
            bOpenPort = True
            sErr = ""
        Else
            ' Both the receive and transmit buffers are cleared, so bytes left from an earlier
            ' exchange cannot be read as this reply. The same purge comes before every command.
            FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
            ' AddBcc works on the shared field array itself. The frame that is written below is
            ' therefore the one that already holds the check byte.
            AddBcc(MsgOpenPort)
            Do
                ' The open frame is written twice with a pause between. If either write fails, the
                ' driver status is logged and the method returns False.
                iSta = FT_Write_Bytes(_FT_Handle, MsgOpenPort(0), MsgOpenPort.Length, iByte)
                If iSta <> FT_OK Then
                    sErr = "Err OpenPort:FT_Write_Bytes:" & Format$(iSta)
                    WriteLogFile(sErr)
                    Exit Do
                End If

                Call Sleep(SLEEP_INTVAL)

                iSta = FT_Write_Bytes(_FT_Handle, MsgOpenPort(0), MsgOpenPort.Length, iByte)
                If iSta <> FT_OK Then
                    sErr = "Err OpenPort:FT_Write_Bytes:" & Format$(iSta)
                    WriteLogFile(sErr)
                    Exit Do
                End If
                Call Sleep(SLEEP_INTVAL)

                ' Waits for a six-byte reply. If WaitAndRcvtLoop returns False, the loop is left
                ' with bRet still False and sErr left to whatever that call set.
                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                    Exit Do
                End If
                Call Sleep(SLEEP_INTVAL)
                ' bOver is the only way back to the top of the loop: both writes are sent again.
                ' Every other path leaves after one pass.
                If bOver Then Continue Do

                ' Byte 5 is the last byte of the reply; the code accepts it only if it equals ACK.
                tmpByte = tmpMsg(5)
                If tmpByte = ACK Then
                    bRet = True
                    bOpenPort = True
                    sErr = ""
                Else
                    bRet = False
                    bOpenPort = False
                    sErr = "Rcv NAK"
                End If

                ' The model check runs after the ACK test and can overrule it. An acknowledged
                ' reply whose bytes 1 and 2 differ from the expected values still fails with "Not
                ' UB-511USB".
                If (tmpMsg(1) <> &H35) Or (tmpMsg(2) <> &H30) Then
                    bRet = False
                    bOpenPort = False
                    sErr = "Not UB-511USB"
                End If
                Exit Do
            Loop
        End If
        RaiseEvent OpenStatus(bRet, sErr, "UB-511USB")
        OpenPort = bRet
    End Function

    ''' <summary>
    ''' Sends the close command and reports the result through CloseStatus and the return value.
    ''' Unlike the other commands, it does not require bOpenPort.
    ''' </summary>
    Friend Function ClosePort(Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iSta As Integer
        Dim iByte As Integer
        Dim iRet As Integer
        Dim tmpByte As Byte
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
        AddBcc(MsgClosePort)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgClosePort(0), MsgClosePort.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err ClosePort:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            ' Besides ACK and NAK, any other value in byte 5 is reported as "Rcv ?".
            tmpByte = tmpMsg(5)
            If tmpByte = ACK Then
                sErr = ""
                bRet = True
            ElseIf tmpByte = NAK Then
                sErr = "Rcv NAK"
                bRet = False
            Else
                sErr = "Rcv ?"
                bRet = False
            End If
            Exit Do
        Loop
        RaiseEvent CloseStatus(bRet, sErr)
        ' The port is marked closed even if the write failed or the device refused. Later commands
        ' then return False until OpenPort succeeds again.
        bOpenPort = False
        ClosePort = bRet
    End Function

    ''' <summary>
    ''' Sends the start command and counts any reply other than a refusal as success. No data is
    ''' read back.
    ''' </summary>
    Friend Function StartMeas(Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        ' A closed port returns False without setting sErr. The same guard opens every command
        ' below.
        If bOpenPort = False Then
            Exit Function
        End If

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
        AddBcc(MsgStartMeas)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgStartMeas(0), MsgStartMeas.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err StartMeas:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            ' A reply is treated as a refusal only if byte 0 is SH and byte 5 is NAK. Any other
            ' six bytes count as acceptance.
            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err StartMeas:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            bRet = True
            Exit Do
        Loop
        StartMeas = bRet
    End Function

    ''' <summary>
    ''' Reads the device clock. The reply is a six-byte acknowledgement followed by a 20-byte data
    ''' frame. The frame is checked and acknowledged, then its fields are decoded and parsed into
    ''' dtMachTime according to the global sLang and sArea settings.
    ''' </summary>
    Friend Function GetMachTime(ByRef dtMachTime As DateTime, Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        If bOpenPort = False Then
            Exit Function
        End If

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
        AddBcc(MsgGetTime)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgGetTime(0), MsgGetTime.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err GetMachTime:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            ' Asks WaitAndRcvtLoop for 26 bytes: the 6-byte acknowledgement plus the 20-byte data
            ' frame.
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 26, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err GetMachTime:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' UBound 25 means 26 bytes. Anything shorter fails here, before the fixed indexes
            ' below are read.
            If UBound(tmpMsg) < 25 Then
                sErr = "Err GetMachTime:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' Indexes 7, 13 and 14 are frame positions 1, 7 and 8 shifted by six; they must hold
            ' the same bytes as those positions in MsgSetTime2.
            If (tmpMsg(6) <> SX) Or (tmpMsg(7) <> &H44) Or _
               (tmpMsg(13) <> &H41) Or (tmpMsg(14) <> &H30) Then
                sErr = "Err GetMachTime:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' The check starts at offset 6, where the data frame begins after the acknowledgement.
            If ChkBcc(tmpMsg, 6) = False Then
                sErr = "Err GetMachTime:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' MsgAck is sent only after the frame has passed the length, layout and check-byte
            ' tests. The device gets no acknowledgement for a rejected frame.
            iSta = FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err GetMachTime:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If

            Dim sYear As String
            Dim sMonth As String
            Dim sDay As String
            Dim sHour As String
            Dim sMin As String

            ' Each field is two ASCII hex digits joined behind "&H" and converted with CInt. For
            ' example, the characters "0" and "C" give &H0C = 12, so the month becomes "12". The
            ' year adds 1900 to the decoded value and is padded to four digits.
            sYear = Format$(CInt("&H" & Chr(tmpMsg(15)).ToString & Chr(tmpMsg(16)).ToString) + 1900, "0000")
            sMonth = Format$(CInt("&H" & Chr(tmpMsg(17)).ToString & Chr(tmpMsg(18)).ToString), "00")
            sDay = Format$(CInt("&H" & Chr(tmpMsg(19)).ToString & Chr(tmpMsg(20)).ToString), "00")
            sHour = Format$(CInt("&H" & Chr(tmpMsg(21)).ToString & Chr(tmpMsg(22)).ToString), "00")
            sMin = Format$(CInt("&H" & Chr(tmpMsg(23)).ToString & Chr(tmpMsg(24)).ToString), "00")

            ' An invalid date still returns True, but with the default DateTime value instead of a
            ' parsed time. Callers must check for that value.
            If ChkCorrectDateTime(sYear, sMonth, sDay, sHour, sMin) = False Then
                dtMachTime = New DateTime
                bRet = True

            Else
                ' Builds a culture name such as "en-US", or just "ja" when sArea is empty. sLang
                ' and sArea are module-level settings.
                Dim sCulture As String = sLang & IIf(sArea <> "", "-" & sArea, "")

                Dim oCI As CultureInfo = New CultureInfo(sCulture, True)

                Try
                    ' The separators and field order built here must match the format string given
                    ' to ParseExact in each case. Seconds are a literal ":00". "fr", "es", "ru"
                    ' and any language not listed are parsed day first.
                    Select Case sLang

                        Case "ja"
                            dtMachTime = DateTime.ParseExact(sYear & "/" & _
                                                            sMonth & "/" & _
                                                            sDay & " " & _
                                                            sHour & ":" & _
                                                            sMin & ":00", _
                                                            "yyyy/MM/dd HH:mm:00", _
                                                            oCI, _
                                                            DateTimeStyles.NoCurrentDateDefault)

                        Case "en"
                            Select Case sArea
                                Case "US"
                                    dtMachTime = DateTime.ParseExact(sMonth & "-" & _
                                                                    sDay & "-" & _
                                                                    sYear & " " & _
                                                                    sHour & ":" & _
                                                                    sMin & ":00", _
                                                                    "MM-dd-yyyy HH:mm:00", _
                                                                    oCI, _
                                                                    DateTimeStyles.NoCurrentDateDefault)

                                Case Else
                                    dtMachTime = DateTime.ParseExact(sDay & "-" & _
                                                                    sMonth & "-" & _
                                                                    sYear & " " & _
                                                                    sHour & ":" & _
                                                                    sMin & ":00", _
                                                                    "dd-MM-yyyy HH:mm:00", _
                                                                    oCI, _
                                                                    DateTimeStyles.NoCurrentDateDefault)

                            End Select

                        Case "zh"
                            dtMachTime = DateTime.ParseExact(sYear & "-" & _
                                                           sMonth & "-" & _
                                                           sDay & " " & _
                                                           sHour & ":" & _
                                                           sMin & ":00", _
                                                           "yyyy-MM-dd HH:mm:00", _
                                                           oCI, _
                                                           DateTimeStyles.NoCurrentDateDefault)

                        Case Else
                            dtMachTime = DateTime.ParseExact(sDay & "-" & _
                                                            sMonth & "-" & _
                                                            sYear & " " & _
                                                            sHour & ":" & _
                                                            sMin & ":00", _
                                                            "dd-MM-yyyy HH:mm:00", _
                                                            oCI, _
                                                            DateTimeStyles.NoCurrentDateDefault)

                    End Select
                Catch ex As Exception
                    ' A parse failure is not reported as an error; dtMachTime comes from
                    ' GetDefaultDate and the method still returns True.
                    dtMachTime = GetDefaultDate(sLang, sArea, oCI)

                End Try
                bRet = True
            End If
            Exit Do
        Loop
        GetMachTime = bRet
    End Function

    ''' <summary>
    ''' Writes a clock time to the device in two steps. MsgSetTime1 announces the change, and once
    ''' it is accepted, MsgSetTime2 carries the date and time as ASCII hex digit pairs.
    ''' </summary>
    Friend Function SetMachTime(ByVal dtSet As DateTime, Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        If bOpenPort = False Then
            Exit Function
        End If

        ' Format "yyyyy" gives the year padded to five digits; subtracting 1900 converts the
        ' string to a number. An offset of 123 becomes Hex "7B". Right(..., 2) keeps only the low
        ' two hex digits, so an offset of 256 or more is cut short.
        Dim sHexYr As String = Right("00" & Hex(Format$(dtSet, "yyyyy") - 1900), 2)
        Dim sHexMo As String = Right("00" & Hex(Format$(dtSet, "MM")), 2)
        Dim sHexDa As String = Right("00" & Hex(Format$(dtSet, "dd")), 2)
        Dim sHexH As String = Right("00" & Hex(Format$(dtSet, "HH")), 2)
        Dim sHexM As String = Right("00" & Hex(Format$(dtSet, "mm")), 2)

        ' Each byte holds the ASCII code of one hex digit, high digit first, as GetMachTime reads
        ' them. Month "0C" becomes "0" and "C" at indexes 11 and 12.
        MsgSetTime2(9) = AscW(Left$(sHexYr, 1))
        MsgSetTime2(10) = AscW(Right$(sHexYr, 1))
        MsgSetTime2(11) = AscW(Left$(sHexMo, 1))
        MsgSetTime2(12) = AscW(Right$(sHexMo, 1))
        MsgSetTime2(13) = AscW(Left$(sHexDa, 1))
        MsgSetTime2(14) = AscW(Right$(sHexDa, 1))
        MsgSetTime2(15) = AscW(Left$(sHexH, 1))
        MsgSetTime2(16) = AscW(Right$(sHexH, 1))
        MsgSetTime2(17) = AscW(Left$(sHexM, 1))
        MsgSetTime2(18) = AscW(Right$(sHexM, 1))

        ' Check bytes are added to both frames before the purge, so the second frame is complete
        ' before the exchange starts.
        AddBcc(MsgSetTime1)
        AddBcc(MsgSetTime2)

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        Do
            ' First step: if the announce frame is refused or cannot be written, the loop is left
            ' and the data frame is never sent.
            iSta = FT_Write_Bytes(_FT_Handle, MsgSetTime1(0), MsgSetTime1.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err SetMachTime:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err SetMachTime:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' iRet is cleared so the value the first WaitAndRcvtLoop call left in it is not passed
            ' into the second exchange.
            iRet = 0

            ' Inner loop for the data frame. Its Continue Do resends only MsgSetTime2, not the
            ' announce frame, and its Exit Do leads to the outer Exit Do below.
            Do
                iSta = FT_Write_Bytes(_FT_Handle, MsgSetTime2(0), MsgSetTime2.Length, iByte)
                If iSta <> FT_OK Then
                    sErr = "Err SetMachTime:FT_Write_Bytes:" & Format$(iSta)
                    WriteLogFile(sErr)
                    Exit Do
                End If
                Call Sleep(SLEEP_INTVAL)

                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                    Exit Do
                End If
                Call Sleep(SLEEP_INTVAL)
                If bOver Then Continue Do

                If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                    sErr = "Err SetMachTime:Command Refused(RCV NAK)"
                    WriteLogFile(sErr)
                    Exit Do
                End If

                bRet = True
                Exit Do
            Loop
            ' Leaves the outer loop after the inner exchange, whatever its result, so bRet is True
            ' only if the data frame was accepted.
            Exit Do
        Loop

        SetMachTime = bRet
    End Function

    ''' <summary>
    ''' Reads a ten-character ID. It uses the same 26-byte reply and the same checks as GetMachTime,
    ''' then builds the string from the data bytes in reverse order.
    ''' </summary>
    Friend Function GetIDNumber(ByRef sIDNumber As String, Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        If bOpenPort = False Then
            Exit Function
        End If

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
        AddBcc(MsgGetID)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgGetID(0), MsgGetID.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err GetIDNumber:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 26, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err GetIDNumber:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            If UBound(tmpMsg) < 25 Then
                sErr = "Err GetIDNumber:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            If (tmpMsg(6) <> SX) Or (tmpMsg(7) <> &H44) Or _
               (tmpMsg(13) <> &H41) Or (tmpMsg(14) <> &H30) Then
                sErr = "Err GetIDNumber:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            If ChkBcc(tmpMsg, 6) = False Then
                sErr = "Err GetIDNumber:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            iSta = FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err GetIDNumber:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If

            ' Characters are read from index 24 down to 15. This undoes the reversed order that
            ' SetIDNumber writes (first character at frame index 18, which arrives at reply index
            ' 24).
            sIDNumber = Chr(tmpMsg(24)).ToString & Chr(tmpMsg(23)).ToString & Chr(tmpMsg(22)).ToString & Chr(tmpMsg(21)).ToString & _
                        Chr(tmpMsg(20)).ToString & Chr(tmpMsg(19)).ToString & Chr(tmpMsg(18)).ToString & Chr(tmpMsg(17)).ToString & _
                        Chr(tmpMsg(16)).ToString & Chr(tmpMsg(15)).ToString

            bRet = True
            Exit Do
        Loop
        GetIDNumber = bRet
    End Function

    ''' <summary>
    ''' Writes a ten-character ID using the same two-frame exchange as SetMachTime.
    ''' </summary>
    Friend Function SetIDNumber(ByVal sIDNumber As String, Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        If bOpenPort = False Then
            Exit Function
        End If

        ' IDs shorter than ten characters return False without setting sErr. Longer IDs are
        ' accepted, and only the first ten characters are sent.
        If sIDNumber.Length < 10 Then
            Exit Function
        End If

        ' Reversed order: character 1 goes to index 18 and character 10 goes to index 9. AscW
        ' takes the UTF-16 code of each character and stores it in a Byte.
        MsgSetID2(18) = AscW(Mid$(sIDNumber, 1, 1))
        MsgSetID2(17) = AscW(Mid$(sIDNumber, 2, 1))
        MsgSetID2(16) = AscW(Mid$(sIDNumber, 3, 1))
        MsgSetID2(15) = AscW(Mid$(sIDNumber, 4, 1))
        MsgSetID2(14) = AscW(Mid$(sIDNumber, 5, 1))
        MsgSetID2(13) = AscW(Mid$(sIDNumber, 6, 1))
        MsgSetID2(12) = AscW(Mid$(sIDNumber, 7, 1))
        MsgSetID2(11) = AscW(Mid$(sIDNumber, 8, 1))
        MsgSetID2(10) = AscW(Mid$(sIDNumber, 9, 1))
        MsgSetID2(9) = AscW(Mid$(sIDNumber, 10, 1))

        AddBcc(MsgSetID1)
        AddBcc(MsgSetID2)

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgSetID1(0), MsgSetID1.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err SetIDNumber:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err SetIDNumber:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            iRet = 0

            Do
                iSta = FT_Write_Bytes(_FT_Handle, MsgSetID2(0), MsgSetID2.Length, iByte)
                If iSta <> FT_OK Then
                    sErr = "Err SetIDNumber:FT_Write_Bytes:" & Format$(iSta)
                    WriteLogFile(sErr)
                    Exit Do
                End If
                Call Sleep(SLEEP_INTVAL)

                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                    Exit Do
                End If
                Call Sleep(SLEEP_INTVAL)
                If bOver Then Continue Do

                If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                    sErr = "Err SetIDNumber:Command Refused(RCV NAK)"
                    WriteLogFile(sErr)
                    Exit Do
                End If

                bRet = True
                Exit Do
            Loop
            Exit Do
        Loop

        SetIDNumber = bRet
    End Function

    ''' <summary>
    ''' Reads six alarm times into TimeSet from a 50-byte reply: the 6-byte acknowledgement plus a
    ''' 44-byte frame matching MsgSetAlarm2.
    ''' </summary>
    Friend Function GetAlarmInfo(ByRef TimeSet As clsABPM.tTimeSet, Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        If bOpenPort = False Then
            Exit Function
        End If

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
        AddBcc(MsgGetAlarm)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgGetAlarm(0), MsgGetAlarm.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err GetAlarmInfo:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 50, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err GetAlarmInfo:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' UBound 49 means 50 bytes. This makes indexes up to 46, the last alarm minute, safe
            ' to read.
            If UBound(tmpMsg) < 49 Then
                sErr = "Err GetAlarmInfo:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            ' Unlike the time and ID replies, only the frame start and the byte after it are
            ' checked here.
            If (tmpMsg(6) <> SX) Or (tmpMsg(7) <> &H44) Then
                sErr = "Err GetAlarmInfo:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            If ChkBcc(tmpMsg, 6) = False Then
                sErr = "Err GetAlarmInfo:Bcc Error"
                WriteLogFile(sErr)
                Exit Do
            End If

            iSta = FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err GetAlarmInfo:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If

            ' The six hour and minute pairs are decoded in order from indexes 23 to 46, two hex
            ' digits per value. For example, "1" and "7" give &H17 = 23.
            With TimeSet
                .hour1 = CInt("&H" & Chr(tmpMsg(23)).ToString & Chr(tmpMsg(24)).ToString)
                .min1 = CInt("&H" & Chr(tmpMsg(25)).ToString & Chr(tmpMsg(26)).ToString)
                .hour2 = CInt("&H" & Chr(tmpMsg(27)).ToString & Chr(tmpMsg(28)).ToString)
                .min2 = CInt("&H" & Chr(tmpMsg(29)).ToString & Chr(tmpMsg(30)).ToString)
                .hour3 = CInt("&H" & Chr(tmpMsg(31)).ToString & Chr(tmpMsg(32)).ToString)
                .min3 = CInt("&H" & Chr(tmpMsg(33)).ToString & Chr(tmpMsg(34)).ToString)
                .hour4 = CInt("&H" & Chr(tmpMsg(35)).ToString & Chr(tmpMsg(36)).ToString)
                .min4 = CInt("&H" & Chr(tmpMsg(37)).ToString & Chr(tmpMsg(38)).ToString)
                .hour5 = CInt("&H" & Chr(tmpMsg(39)).ToString & Chr(tmpMsg(40)).ToString)
                .min5 = CInt("&H" & Chr(tmpMsg(41)).ToString & Chr(tmpMsg(42)).ToString)
                .hour6 = CInt("&H" & Chr(tmpMsg(43)).ToString & Chr(tmpMsg(44)).ToString)
                .min6 = CInt("&H" & Chr(tmpMsg(45)).ToString & Chr(tmpMsg(46)).ToString)
            End With

            bRet = True
            Exit Do
        Loop
        GetAlarmInfo = bRet
    End Function

    ''' <summary>
    ''' Sends six alarm times with the same two-frame exchange as SetMachTime.
    ''' </summary>
    Friend Function SetAlarmInfo(ByVal TimeSet As clsABPM.tTimeSet, Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        If bOpenPort = False Then
            Exit Function
        End If

        ' TransAsciiToByte fills two bytes per hour or minute, at frame indexes 17 to 40. These
        ' are the positions GetAlarmInfo reads six bytes later in a reply.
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
        ' Both frames get their check bytes after the alarm fields are written, so the check
        ' covers the new values.
        AddBcc(MsgSetAlarm1)
        AddBcc(MsgSetAlarm2)

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgSetAlarm1(0), MsgSetAlarm1.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err SetAlarmInfo:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err SetAlarmInfo:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            iRet = 0

            Do
                iSta = FT_Write_Bytes(_FT_Handle, MsgSetAlarm2(0), MsgSetAlarm2.Length, iByte)
                If iSta <> FT_OK Then
                    sErr = "Err SetAlarmInfo:FT_Write_Bytes:" & Format$(iSta)
                    WriteLogFile(sErr)
                    Exit Do
                End If

                Call Sleep(SLEEP_INTVAL)

                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                    Exit Do
                End If
                Call Sleep(SLEEP_INTVAL)
                If bOver Then Continue Do

                If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                    sErr = "Err SetAlarmInfo:Command Refused(RCV NAK)"
                    WriteLogFile(sErr)
                    Exit Do
                End If

                bRet = True
                Exit Do
            Loop
            Exit Do
        Loop

        SetAlarmInfo = bRet
    End Function

    ''' <summary>
    ''' Downloads the stored readings into MeasData, with an option to ask for erasure in the same
    ''' command. The reply holds a four-digit hex byte count, followed by records of 22 bytes each,
    ''' every record being ten two-digit hex fields.
    ''' </summary>
    Friend Function GetMeasData(ByRef MeasData() As clsABPM.tMeasData, Optional ByVal bErase As Boolean = False, Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        Dim iDataCount, iCount, iLine As Integer
        If bOpenPort = False Then
            Exit Function
        End If

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        ' bErase chooses the value of byte 5 in the request. The array is a field, so whichever
        ' value is set stays there until the next call.
        If bErase = False Then
            MsgGetMeasData(5) = &H30
        ElseIf bErase = True Then
            MsgGetMeasData(5) = &H36
        End If

        AddBcc(MsgGetMeasData)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgGetMeasData(0), MsgGetMeasData.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err GetMeasData:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            ' Uses the longer MAX_TMOUT2, and True instead of the False every other command
            ' passes. The 6 is the same minimum that the short replies use, since the full length
            ' is only known from the count field.
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT2, MAX_RETRY, SLEEP_INTVAL, True, iRet, bOver, tmpMsg, 6, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err GetMeasData:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If


            ' Four ASCII hex digits at indexes 10 to 13 give the data byte count. For example,
            ' "00B0" gives &H00B0 = 176 bytes.
            iDataCount = "&H" & Chr(tmpMsg(10)).ToString & Chr(tmpMsg(11)).ToString & Chr(tmpMsg(12)).ToString & Chr(tmpMsg(13)).ToString

            ' The whole reply must hold at least count + 16 bytes. With a count of 176, that means
            ' 192 bytes.
            If UBound(tmpMsg) + 1 < 16 + iDataCount Then
                sErr = "Err GetMeasData:Lenght of Recieved Message is incomplete"
                WriteLogFile(sErr)
                Exit Do
            End If

            If (tmpMsg(6) <> SX) Or (tmpMsg(7) <> &H44) Then
                sErr = "Err GetMeasData:Message is not right"
                WriteLogFile(sErr)
                Exit Do
            End If

            iSta = FT_Write_Bytes(_FT_Handle, MsgAck(0), MsgAck.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err GetMeasData:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If

            ' The count is divided by 22, the record size, and the result is stored in an Integer:
            ' 176 / 22 gives 8 records. A count that is not a multiple of 22 is rounded.
            iLine = iDataCount / 22
            ' A count of zero gives ReDim MeasData(0 To -1), which is an empty array, and the
            ' method still returns True.
            ReDim MeasData(0 To iLine - 1)

            For iCount = 0 To iLine - 1
                With MeasData(iCount)
                    ' Record n starts at 22 * n + 15, so record 1 begins at 37. Each record's ten
                    ' fields take 20 bytes, from offset 15 to 34 within the record.
                    .SysDia = "&H" & Chr(tmpMsg(22 * iCount + 15)).ToString & Chr(tmpMsg(22 * iCount + 16)).ToString
                    .dia = "&H" & Chr(tmpMsg(22 * iCount + 17)).ToString & Chr(tmpMsg(22 * iCount + 18)).ToString
                    .pul = "&H" & Chr(tmpMsg(22 * iCount + 19)).ToString & Chr(tmpMsg(22 * iCount + 20)).ToString
                    .errcode = "&H" & Chr(tmpMsg(22 * iCount + 21)).ToString & Chr(tmpMsg(22 * iCount + 22)).ToString
                    .eventcode = "&H" & Chr(tmpMsg(22 * iCount + 23)).ToString & Chr(tmpMsg(22 * iCount + 24)).ToString
                    ' Only the year goes through CInt explicitly before 1900 is added. The other
                    ' fields assign the "&H.." string and rely on implicit conversion to the
                    ' field's type.
                    .yy = CInt("&H" & Chr(tmpMsg(22 * iCount + 25)).ToString & Chr(tmpMsg(22 * iCount + 26)).ToString) + 1900
                    .mm = "&H" & Chr(tmpMsg(22 * iCount + 27)).ToString & Chr(tmpMsg(22 * iCount + 28)).ToString
                    .dd = "&H" & Chr(tmpMsg(22 * iCount + 29)).ToString & Chr(tmpMsg(22 * iCount + 30)).ToString
                    .hh = "&H" & Chr(tmpMsg(22 * iCount + 31)).ToString & Chr(tmpMsg(22 * iCount + 32)).ToString
                    .nn = "&H" & Chr(tmpMsg(22 * iCount + 33)).ToString & Chr(tmpMsg(22 * iCount + 34)).ToString
                    ' An invalid date does not stop the download; the record is kept, with
                    ' bCorrectDate False.
                    If ChkCorrectDateTime(.yy.ToString, _
                                            .mm.ToString, _
                                            .dd.ToString, _
                                            .hh.ToString, _
                                            .nn.ToString) Then
                        .bCorrectDate = True
                    Else
                        .bCorrectDate = False
                    End If
                End With
            Next

            bRet = True
            Exit Do
        Loop
        GetMeasData = bRet
    End Function

    ''' <summary>
    ''' Sends the erase command. As with StartMeas, any reply other than a refusal counts as
    ''' success.
    ''' </summary>
    Friend Function EraseData(Optional ByRef sErr As String = "") As Boolean
        Dim tmpMsg() As Byte = Nothing
        Dim iByte As Integer
        Dim iSta As Integer
        Dim iRet As Integer
        Dim bRet As Boolean = False
        Dim bOver As Boolean

        If bOpenPort = False Then
            Exit Function
        End If

        FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
        AddBcc(MsgEraseData)

        Do
            iSta = FT_Write_Bytes(_FT_Handle, MsgEraseData(0), MsgEraseData.Length, iByte)
            If iSta <> FT_OK Then
                sErr = "Err EraseData:FT_Write_Bytes:" & Format$(iSta)
                WriteLogFile(sErr)
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, iRet, bOver, tmpMsg, 6, False) = False Then
                Exit Do
            End If
            Call Sleep(SLEEP_INTVAL)
            If bOver Then Continue Do

            If (tmpMsg(0) = SH) And (tmpMsg(5) = NAK) Then
                sErr = "Err EraseData:Command Refused(RCV NAK)"
                WriteLogFile(sErr)
                Exit Do
            End If

            bRet = True
            Exit Do
        Loop
        EraseData = bRet
    End Function

End Class
