' Stand-in for FTDI's D2XX driver (FTD2XX.DLL) and for the blood-pressure recorder on the other
' end of the cable, neither of which can be had on this machine. It keeps the driver's call forms,
' and behind them one simulated recorder answers the frames that the drivers send.
' Settings, environment variables read each time they are used:
'   ABPM_STUB_MODEL     TM-2431, UA-767PC or UB-511USB plugs in that recorder; empty or unset, no
'                       device; OTHER-USB, an adapter with another id; any other name, a recorder
'                       that waits for open-link and answers with model code "99". Several names,
'                       separated by commas, plug in several adapters in that index order.
'   ABPM_STUB_READINGS  a text file of stored readings, one a line:
'                       systolic diastolic pulse error event yyyy-MM-dd HH:mm
Imports System.IO
Imports System.Runtime.CompilerServices

Module D2XX_Unit_NET

    Public Const FT_OK As Integer = 0
    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2
    Private Const FT_INVALID_HANDLE As Integer = 1
    Private Const FT_DEVICE_NOT_FOUND As Integer = 2

    Private nHandle As Integer          ' handle of the open device, 0 while it is closed
    Private nLastHandle As Integer
    Private nIndex As Integer           ' index of the device opened last
    Private lstQueue As New List(Of Byte)   ' the recorder's answers, not read yet

    ' The recorder: model code, link state and memory
    Private sCode As String
    Private bLinkOpen As Boolean
    Private tsClock As TimeSpan         ' recorder's clock less the computer's
    Private sID As String
    Private sAlarm As String
    Private sPending As String          ' set command whose data frame comes next
    Private lstReadings As New List(Of String)

    Private Function Models() As String()
        Dim sModels As String = If(Environment.GetEnvironmentVariable("ABPM_STUB_MODEL"), "")
        Return If(sModels = "", New String() {}, sModels.Split(","c))
    End Function

    Private Function Model() As String
        Dim sModels() As String = Models()
        Return If(nIndex < sModels.Length, sModels(nIndex), "")
    End Function

    Private Function IsOpen(ByVal lngHandle As Integer) As Boolean
        Return lngHandle <> 0 AndAlso lngHandle = nHandle AndAlso Model() <> ""
    End Function

    Private Function Status(ByVal lngHandle As Integer) As Integer
        Return If(IsOpen(lngHandle), FT_OK, FT_INVALID_HANDLE)
    End Function

    Private Function Hex2(ByVal nValue As Integer) As String
        Return Right("00" & Hex(nValue), 2)
    End Function

    Public Sub Sleep(ByVal dwMilliseconds As Integer)
        Threading.Thread.Sleep(dwMilliseconds)
    End Sub

    Public Function FT_GetNumberOfDevices(ByRef lngNumberOfDevices As Integer, ByVal pvArg1 As String, ByVal lngFlags As Integer) As Integer
        lngNumberOfDevices = Models().Length
        Return FT_OK
    End Function

    ''' <summary>
    ''' Opens a device and makes the recorder's memory afresh: clock at the computer's local
    ''' time, ID "0000000000", alarm schedule all zero, readings from ABPM_STUB_READINGS.
    ''' </summary>
    Public Function FT_OpenByIndex(ByVal intDeviceNumber As Integer, ByRef lngHandle As Integer) As Integer
        If intDeviceNumber >= Models().Length Then Return FT_DEVICE_NOT_FOUND
        nIndex = intDeviceNumber
        nLastHandle += 1
        nHandle = nLastHandle
        lngHandle = nHandle
        Select Case Model()
            Case TM2431 : sCode = "30"
            Case UA767PC : sCode = "70"
            Case UB511USB : sCode = "50"
            Case Else : sCode = "99"
        End Select
        bLinkOpen = (sCode = "30")
        tsClock = TimeSpan.Zero
        sID = "0000000000"
        sAlarm = New String("0"c, 34)
        sPending = ""
        lstQueue.Clear()
        lstReadings.Clear()
        Dim sFile As String = Environment.GetEnvironmentVariable("ABPM_STUB_READINGS")
        If sFile <> "" Then
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim sField() As String = sLine.Split(New Char() {" "c, "-"c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
                If sField.Length <> 10 Then Continue For
                ' Ten two-digit hex fields, the year from 1900, then two spare characters
                Dim sRecord As String = ""
                For i As Integer = 0 To 9
                    sRecord &= Hex2(CInt(sField(i)) - If(i = 5, 1900, 0))
                Next
                lstReadings.Add(sRecord & "00")
            Next
        End If
        Return FT_OK
    End Function

    Public Function FT_GetDeviceInfo(ByVal lngHandle As Integer, ByRef lngFT_Type As Integer, ByRef lngID As Integer, ByVal pucSerialNumber As String, ByVal pucDescription As String, ByVal pvDummy As Integer) As Integer
        If Not IsOpen(lngHandle) Then Return FT_INVALID_HANDLE
        lngFT_Type = 5
        lngID = If(Model() = "OTHER-USB", &H4036001, CInt("&H" & VID & PID))
        Return FT_OK
    End Function

    Public Function FT_Close(ByVal lngHandle As Integer) As Integer
        If lngHandle = 0 OrElse lngHandle <> nHandle Then Return FT_INVALID_HANDLE
        nHandle = 0
        Return FT_OK
    End Function

    Public Function FT_ResetDevice(ByVal lngHandle As Integer) As Integer
        Return Status(lngHandle)
    End Function

    Public Function FT_SetBaudRate(ByVal lngHandle As Integer, ByVal lngBaudRate As Integer) As Integer
        Return Status(lngHandle)
    End Function

    Public Function FT_SetDataCharacteristics(ByVal lngHandle As Integer, ByVal byWordLength As Byte, ByVal byStopBits As Byte, ByVal byParity As Byte) As Integer
        Return Status(lngHandle)
    End Function

    Public Function FT_SetFlowControl(ByVal lngHandle As Integer, ByVal intFlowControl As Short, ByVal byXonChar As Byte, ByVal byXoffChar As Byte) As Integer
        Return Status(lngHandle)
    End Function

    Public Function FT_SetLatencyTimer(ByVal lngHandle As Integer, ByVal byLatency As Byte) As Integer
        Return Status(lngHandle)
    End Function

    Public Function FT_Purge(ByVal lngHandle As Integer, ByVal lngMask As Integer) As Integer
        If Not IsOpen(lngHandle) Then Return FT_INVALID_HANDLE
        If (lngMask And FT_PURGE_RX) <> 0 Then lstQueue.Clear()
        Return FT_OK
    End Function

    Public Function FT_GetQueueStatus(ByVal lngHandle As Integer, ByRef lngRxBytes As Integer) As Integer
        If Not IsOpen(lngHandle) Then Return FT_INVALID_HANDLE
        lngRxBytes = lstQueue.Count
        Return FT_OK
    End Function

    ''' <summary>
    ''' lpvBuffer is the first element of the caller's array; the bytes read go into it and the
    ''' elements after it.
    ''' </summary>
    Public Function FT_Read_Bytes(ByVal lngHandle As Integer, ByRef lpvBuffer As Byte, ByVal lngBytesToRead As Integer, ByRef lngBytesReturned As Integer) As Integer
        If Not IsOpen(lngHandle) Then Return FT_INVALID_HANDLE
        lngBytesReturned = Math.Min(lngBytesToRead, lstQueue.Count)
        For i As Integer = 0 To lngBytesReturned - 1
            Unsafe.Add(lpvBuffer, i) = lstQueue(i)
        Next
        lstQueue.RemoveRange(0, lngBytesReturned)
        Return FT_OK
    End Function

    Public Function FT_Write_Bytes(ByVal lngHandle As Integer, ByRef lpvBuffer As Byte, ByVal lngBytesToWrite As Integer, ByRef lngBytesWritten As Integer) As Integer
        If Not IsOpen(lngHandle) Then Return FT_INVALID_HANDLE
        Dim buf(lngBytesToWrite - 1) As Byte
        For i As Integer = 0 To lngBytesToWrite - 1
            buf(i) = Unsafe.Add(lpvBuffer, i)
        Next
        lngBytesWritten = lngBytesToWrite
        RecorderReceive(buf)
        Return FT_OK
    End Function

    ''' <summary>
    ''' The recorder takes one frame from the PC and queues its answer: SOH m1 m2 'P' 'C' and ACK
    ''' or NAK, for a read followed by a data frame. An acknowledgement from the PC is taken
    ''' silently, and so is every frame but open-link while the link is closed.
    ''' </summary>
    Private Sub RecorderReceive(ByVal buf() As Byte)
        If buf.Length < 7 OrElse buf(0) <> SX Then Exit Sub
        Dim sCmd As String = Chr(buf(4)) & Chr(buf(5))
        If Not bLinkOpen AndAlso Not (buf(1) = AscW("C") AndAlso sCmd = "05") Then Exit Sub
        If Not ChkBcc(buf, 0) Then
            RecorderReply(NAK)
            Exit Sub
        End If

        If buf(1) = AscW("D") Then
            ' Data frame of a set command: STX 'D' 'P' 'C', data length in four hex digits, '0',
            ' the data, BCC
            Dim sData As String = ""
            For i As Integer = 9 To buf.Length - 2
                sData &= Chr(buf(i))
            Next
            Try
                If sData.Length <> CInt("&H" & Chr(buf(4)) & Chr(buf(5)) & Chr(buf(6)) & Chr(buf(7))) Then Throw New FormatException
                Select Case sPending
                    Case "31"
                        Dim n(4) As Integer
                        For i As Integer = 0 To 4
                            n(i) = CInt("&H" & sData.Substring(2 * i, 2))
                        Next
                        tsClock = New DateTime(n(0) + 1900, n(1), n(2), n(3), n(4), 0) - Now
                    Case "30"
                        sAlarm = sData
                    Case "71", "wq"
                        sID = sData
                    Case Else
                        Throw New InvalidOperationException
                End Select
            Catch ex As Exception
                RecorderReply(NAK)
                Exit Sub
            Finally
                sPending = ""
            End Try
            RecorderReply(ACK)
            Exit Sub
        End If

        sPending = ""
        Select Case sCmd
            Case "05"
                bLinkOpen = True
                RecorderReply(ACK)
            Case "04"
                bLinkOpen = (sCode = "30")
                RecorderReply(ACK)
            Case "31", "30", "71", "wq"
                sPending = sCmd
                RecorderReply(ACK)
            Case "13"
                Dim dt As DateTime = Now + tsClock
                RecorderReply(ACK, Hex2(dt.Year - 1900) & Hex2(dt.Month) & Hex2(dt.Day) & Hex2(dt.Hour) & Hex2(dt.Minute))
            Case "11"
                RecorderReply(ACK, sAlarm)
            Case "70", "wp"
                RecorderReply(ACK, sID)
            Case "10", "16"
                RecorderReply(ACK, String.Concat(lstReadings))
                If sCmd = "16" Then lstReadings.Clear()
            Case "12"
                lstReadings.Clear()
                RecorderReply(ACK)
            Case "40", "45"
                RecorderReply(ACK)
            Case "50"
                RecorderReply(ACK, "0100")
            Case "19", "1A"
                Dim lstSys As List(Of Integer) = lstReadings.ConvertAll(Function(s) CInt("&H" & s.Substring(0, 2)))
                Dim nSys As Integer = If(lstSys.Count = 0, 0, If(sCmd = "19", lstSys.Max(), lstSys.Min()))
                RecorderReply(ACK, Right("0000" & Hex(nSys), 4))
            Case Else
                RecorderReply(NAK)
        End Select
    End Sub

    Private Sub RecorderReply(ByVal byCode As Byte, Optional ByVal sData As String = Nothing)
        lstQueue.AddRange(Text.Encoding.ASCII.GetBytes(Chr(SH) & sCode & "PC" & Chr(byCode)))
        If sData Is Nothing Then Exit Sub
        Dim buf() As Byte = Text.Encoding.ASCII.GetBytes(Chr(SX) & "D" & sCode & Right("0000" & Hex(sData.Length), 4) & "0" & sData & Chr(0))
        AddBcc(buf)
        lstQueue.AddRange(buf)
    End Sub

End Module
