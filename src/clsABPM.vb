' Polls the USB adapter list on a Windows Forms timer. When an adapter whose identifier equals VID
' & PID appears, it configures the serial line, probes the device with request frames to learn
' which of three models answered, and creates the matching driver with the shared handle. Each
' tick runs tmrWait_Tick, then CheckConnectUSB, then InitDevice and JudgesABPM, and JudgesABPM
' ends with GetMachTimeForAutoJudge; the outcome is raised through JudgesMach. sConnected holds
' the model string, bConnected whether a driver was created, and _FT_Handle the open handle that
' this class and the driver share. The command methods pick the driver by sConnected and return
' False when it is empty or the driver is Nothing. StopWaitLoop, DoCancel and Dispose dispose the
' driver, and with the flag set they also clear the connection state.
Option Explicit On 
Imports CommABPM.D2XX_Unit_NET

Public Class clsABPM
    Inherits System.ComponentModel.Component


#Region "Events"

    ''' <summary>
    ''' In this class ConnectedUSB is raised only with False and "Other device", once for each
    ''' listed adapter whose identifier does not match.
    ''' </summary>
    Public Event ConnectedUSB(ByVal bRet As Boolean, ByVal sConn As String)
    ''' <summary>
    ''' Raised with the model that was connected when the adapter count drops to zero, before that
    ''' model's driver is disposed.
    ''' </summary>
    Public Event UnConnectedUSB(ByVal sConn As String)

    ''' <summary>
    ''' Forwarded unchanged from whichever driver raised it.
    ''' </summary>
    Public Event OpenStatus(ByVal bRet As Boolean, ByVal sErr As String, ByVal sKind As String)
    ''' <summary>
    ''' Raised by the driver close handlers, after they have closed and zeroed the shared handle.
    ''' </summary>
    Public Event CloseStatus(ByVal bRet As Boolean, ByVal sErr As String)
    ''' <summary>
    ''' Raised by InitDevice with the result of the serial setup and the error text that InitRS232
    ''' built.
    ''' </summary>
    Public Event InitStatus(ByVal bRet As Boolean, ByVal sErr As String)

    ''' <summary>
    ''' Raised after a successful probe with the model string, the alarm schedule and the device
    ''' clock, or with "Other device" when the probe succeeds but no driver case matches.
    ''' </summary>
    Public Event JudgesMach(ByVal bRet As Boolean, ByVal sConnected As String, ByVal TimeSet As tTimeSet, ByVal dtMach As DateTime, ByVal sErr As String)

    ''' <summary>
    ''' Raised by the timer when the failure count reaches 30; the wait loop is stopped at that
    ''' point.
    ''' </summary>
    Public Event RetryOver()
#End Region

    ''' <summary>
    ''' One record per reading, filled by the drivers' GetMeasData and handed back through
    ''' GetMeasData here.
    ''' </summary>
    Public Structure tMeasData
        Dim SysDia As Integer
        Dim dia As Integer
        Dim pul As Integer
        Dim errcode As Integer
        Dim eventcode As Integer
        Dim yy As Integer
        Dim mm As Integer
        Dim dd As Integer
        Dim hh As Integer
        Dim nn As Integer
        Dim idcode As Integer
        Dim ExDup As Boolean
        Dim bCorrectDate As Boolean
    End Structure

    ''' <summary>
    ''' Alarm schedule of six hour and minute pairs plus mode and ID, parsed by JudgesABPM from the
    ''' alarm reply for two of the models.
    ''' </summary>
    Public Structure tTimeSet
        Dim nMode As Byte
        ''' <summary>
        ''' Read from the reply only for the mTM2431 model; the mUA767 path leaves it unchanged.
        ''' </summary>
        Dim nID As Integer
        Dim hour1 As Byte
        Dim min1 As Byte
        Dim hour2 As Byte
        Dim min2 As Byte
        Dim hour3 As Byte
        Dim min3 As Byte
        Dim hour4 As Byte
        Dim min4 As Byte
        Dim hour5 As Byte
        Dim min5 As Byte
        Dim hour6 As Byte
        Dim min6 As Byte
    End Structure


    ''' <summary>
    ''' After a successful probe only the field for the model in sConnected is set. WithEvents lets
    ''' their status events be forwarded by the handlers below.
    ''' </summary>
    Public WithEvents mTM2431 As clsTM2431
    Public WithEvents mUA767 As clsUA767
    Public WithEvents m511USB As clsUB511

    ''' <summary>
    ''' Once True, CheckConnectUSB skips the probe and returns True for as long as at least one
    ''' adapter is listed.
    ''' </summary>
    Private bConnected As Boolean
    ''' <summary>
    ''' Model string written by JudgesABPM. Every dispatcher selects on it, and an empty string
    ''' sends them all to their False result.
    ''' </summary>
    Private sConnected As String
    ''' <summary>
    ''' Zero when closed. The same value is given to the driver through SetHandle, so closing it
    ''' here closes the handle the driver holds.
    ''' </summary>
    Private _FT_Handle As Integer
    ''' <summary>
    ''' Gates the work of each tick; StopWaitLoop and the retry limit clear it.
    ''' </summary>
    Private bLoop As Boolean

    ''' <summary>
    ''' MsgGetTime, MsgOpenPort and MsgGetAlarm go through AddBcc before they are written. The three
    ''' ack frames are written as they stand, one for each model.
    ''' </summary>
    Private MsgGetVersion() As Byte = {&H2, &H43, &H50, &H43, &H35, &H30, &H0}
    Private MsgAck2430() As Byte = {&H1, &H50, &H43, &H33, &H30, &H6}
    Private MsgAck767() As Byte = {&H1, &H50, &H43, &H37, &H30, &H6}
    Private MsgAck511() As Byte = {&H1, &H50, &H43, &H35, &H30, &H6}
    Private MsgOpenPort() As Byte = {&H2, &H43, &H50, &H43, &H30, &H35, &H0}
    Private MsgClosePort() As Byte = {&H2, &H43, &H50, &H43, &H30, &H34, &H0}
    Private MsgGetAlarm() As Byte = {&H2, &H43, &H50, &H43, &H31, &H31, &H0}
    Private MsgGetTime() As Byte = {&H2, &H43, &H50, &H43, &H31, &H33, &H0}

    ''Retry Tometer Connect,Open,Close
    Private Const MAX_RETRY As Integer = 1
    ''Timeout Tometer Connect,Open,Close
    Private Const MAX_TMOUT As Integer = 3000
    ''Sleep FT_Read_Bytes
    Private Const SLEEP_INTVAL As Integer = 125

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        ' MyClass.New runs the parameterless constructor, so the timer and the language settings
        ' exist before the component joins the container.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)

    End Sub

    ''' <summary>
    ''' Besides creating the timer, fills sLang and sArea, which GetMachTimeForAutoJudge uses to
    ''' build a culture and pick the date order.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        Call GetLangInfo(sLang, sArea)

    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The drivers and the FT handle are released with the component.
            Call StopWaitLoop(True)
            ' Only a nonzero handle is closed. Zeroing it keeps the other close paths, which all
            ' test for nonzero, from closing it again.
            If _FT_Handle <> 0 Then
                Call FT_Close(_FT_Handle)
                _FT_Handle = 0
            End If
            ' tmrWait was created inside components, so disposing the container also disposes the
            ' timer.
            If Not (components Is Nothing) Then
                GC.SuppressFinalize(Me)
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Drives the polling. It is created in InitializeComponent inside the components container.
    ''' </summary>
    Friend WithEvents tmrWait As System.Windows.Forms.Timer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer


    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.tmrWait = New System.Windows.Forms.Timer(Me.components)
    End Sub

#Region "Private Methods"

    ''' <summary>
    ''' Asks the current driver to close its port and ignores the result. With no model set, it
    ''' closes the raw handle directly. It then stops the loop and forgets the model.
    ''' </summary>
    Public Sub DoCancel()
        Dim sErr As String = ""
        Dim ex As Exception
        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then Exit Sub
                m511USB.ClosePort(sErr)

            Case "UA-767PC"
                If mUA767 Is Nothing Then Exit Sub
                mUA767.ClosePort(sErr)

            Case "TM-2431"
                If mTM2431 Is Nothing Then Exit Sub
                mTM2431.ClosePort(sErr)

            Case Else
                ' A failed probe returns without closing the handle and may leave sConnected
                ' empty, so this branch closes the handle itself. Any exception is swallowed.
                Try
                    If _FT_Handle <> 0 Then
                        Call FT_Close(_FT_Handle)
                        _FT_Handle = 0
                    End If
                Catch ex
                End Try
        End Select
        ' bMode True forgets the model as well, so a later wait loop probes the device again.
        Call StopWaitLoop(True)
    End Sub


    ''' <summary>
    ''' Each tick disables the timer, runs one connection check if bLoop is set, and re-enables the
    ''' timer in Finally. Ticks therefore keep arriving after the loop stops, but do nothing while
    ''' bLoop is False.
    ''' </summary>
    Private Sub tmrWait_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrWait.Tick
        ' Failure count kept across ticks and passed ByRef, so JudgesABPM can add to it. With no
        ' adapter only this tick adds 1, so 30 ticks at 500 ms reach RetryOver after about 15 s. A
        ' failed probe adds 2 per tick. An unknown reply sets 999, and this line's +1 gives 1000,
        ' so the limit is reached on the same tick.
        Static nCnt As Integer
        Dim ex As Exception

        Try
            ' The timer is disabled during the check because a probe sleeps and waits for replies
            ' for longer than the interval, and no second tick may start while it runs.
            tmrWait.Enabled = False

            If Not bLoop Then Exit Try

            ' From the first tick on the interval is 500 ms; the first tick used whatever interval
            ' the timer had when StartWaitLoop enabled it.
            tmrWait.Interval = 500
            If CheckConnectUSB(_FT_Handle, nCnt) = False Then
                nCnt += 1
                If nCnt >= 30 Then
                    tmrWait.Enabled = False
                    bLoop = False
                    RaiseEvent RetryOver()
                    ' Reset so that a later StartWaitLoop counts from zero again.
                    nCnt = 0
                End If
            Else
                ' Any True result resets the count, including the quick True that comes while
                ' already connected.
                nCnt = 0
            End If

        Catch ex

        Finally
            tmrWait.Enabled = True
        End Try
    End Sub

#End Region

#Region "Judges BP Device"

    ''' <summary>
    ''' Returns True when a model is known to be connected. The ByRef _FT_Handle parameter hides the
    ''' field, but the tick passes the field itself, so every open and close here updates the shared
    ''' handle.
    ''' </summary>
    Private Function CheckConnectUSB(ByRef _FT_Handle As Integer, ByRef nRetryCnt As Integer) As Boolean
        Dim FT_Status As Integer
        Dim Dev_Num As Integer
        Dim FT_Type As Integer
        Dim FT_ID As Integer
        Dim serial As String
        Dim desc As String
        Dim FT_LocId As Integer
        Dim sTmp As String
        Dim sErr As String = ""
        Dim sVidPid As String
        Dim dtMach As DateTime
        Dim TimeSet As tTimeSet

        ' If the count cannot be read, the handle is closed and the tick counts the result as a
        ' failure.
        FT_Status = FT_GetNumberOfDevices(Dev_Num, "" & Chr(0), &H80000000)
        If FT_Status <> FT_OK Then
            Call WriteLogFile("Err CheckConnectUSB:FT_GetNumberOfDevices:" & Format(FT_Status))
            Call FT_Close(_FT_Handle)
            _FT_Handle = 0
            Return False
        End If

        ' With no adapters listed, a previous connection is torn down: the event is raised, the
        ' driver disposed and the state cleared. Each such tick returns False and counts toward
        ' RetryOver.
        If Dev_Num = 0 Then
            'USBが取り外された時の処理を入れる。
            If bConnected Then
                RaiseEvent UnConnectedUSB(sConnected)
                Select Case sConnected
                    Case "TM-2431"
                        If mTM2431 Is Nothing Then
                        Else
                            mTM2431.Dispose()
                            mTM2431 = Nothing
                        End If
                    Case "UA-767PC"
                        If mUA767 Is Nothing Then
                        Else
                            mUA767.Dispose()
                            mUA767 = Nothing
                        End If
                    Case "UB-511USB"
                        If m511USB Is Nothing Then
                        Else
                            m511USB.Dispose()
                            m511USB = Nothing
                        End If
                End Select
                bConnected = False
                sConnected = ""
            End If

            Return False
        Else
            ' Already connected: returns True without touching the device, so the tick resets its
            ' count.
            If bConnected Then
                Return True
            End If

            ' A handle left open by an earlier failed probe is closed before the adapters are
            ' reopened by index.
            If _FT_Handle <> 0 Then
                Call FT_Close(_FT_Handle)
                _FT_Handle = 0
            End If

            ' Adapters are opened in index order. The first one that matches and passes the probe
            ' is used, and later ones are not opened.
            For FT_ID = 1 To Dev_Num
                FT_Status = FT_OpenByIndex(FT_ID - 1, _FT_Handle)
                If FT_Status = FT_OK Then
                    ' The buffers are sized to 16 and 64 characters before the call so the driver
                    ' can write into them.
                    serial = Space(16)
                    desc = Space(64)
                    FT_Status = FT_GetDeviceInfo(_FT_Handle, FT_Type, FT_LocId, serial, desc, 0)
                    If FT_Status <> FT_OK Then
                        Call WriteLogFile("Err CheckConnectUSB:FT_GetDeviceInfo:" & Format(FT_Status))
                        Call FT_Close(_FT_Handle)
                        _FT_Handle = 0
                        Return False
                    End If
                    sTmp = GetFtType(FT_Type)
                    sVidPid = ChgVidPid(FT_LocId)
                    ' The comparison uses upper case, so ChgVidPid may return either case. A
                    ' device that does not match is closed and the next one is tried.
                    If sVidPid.ToUpper <> VID & PID Then
                        RaiseEvent ConnectedUSB(False, "Other device")
                        Call FT_Close(_FT_Handle)
                        _FT_Handle = 0
                        Continue For
                    Else
                        sErr = ""
                        ' Returns False with the handle still open. The next tick closes it at the
                        ' start of its retry.
                        If InitDevice(sErr) = False Then
                            Return False
                        End If

                        ' A failed probe also leaves the handle open, and sConnected may already
                        ' hold a model string; bConnected stays False, so the next tick probes
                        ' again.
                        If JudgesABPM(sConnected, TimeSet, sErr, nRetryCnt, dtMach) = False Then
                            Return False
                        Else
                            Select Case sConnected
                                Case "TM-2431"
                                    mTM2431 = New clsTM2431
                                    mTM2431.SetHandle = _FT_Handle
                                Case "UA-767PC"
                                    mUA767 = New clsUA767
                                    mUA767.SetHandle = _FT_Handle
                                Case "UB-511USB"
                                    m511USB = New clsUB511
                                    m511USB.SetHandle = _FT_Handle
                                Case Else
                                    RaiseEvent JudgesMach(True, "Other device", TimeSet, dtMach, sErr)
                                    Return False

                            End Select
                            bConnected = True
                            ' The driver was created before this event, so a handler can call the
                            ' command methods at once.
                            RaiseEvent JudgesMach(True, sConnected, TimeSet, dtMach, sErr)
                            Exit For
                        End If
                    End If
                Else
                    Call WriteLogFile("Err CheckConnectUSB:FT_GetDeviceInfo:" & sErr)
                    Call FT_Close(_FT_Handle)
                    _FT_Handle = 0
                    Return False
                End If
            Next

            ' Only a loop that ran out without Exit For leaves FT_ID above Dev_Num. With two
            ' adapters that both fail the identifier test, FT_ID ends at 3 and the result is
            ' False.
            If FT_ID > Dev_Num Then
                Return False
            End If
        End If
        Return True

    End Function

    Private Sub m511USB_OpenStatus(ByVal bRet As Boolean, ByVal sErr As String, ByVal sKind As String) Handles m511USB.OpenStatus
        RaiseEvent OpenStatus(bRet, sErr, sKind)
    End Sub
    Private Sub mUA767_OpenStatus(ByVal bRet As Boolean, ByVal sErr As String, ByVal sKind As String) Handles mUA767.OpenStatus
        RaiseEvent OpenStatus(bRet, sErr, sKind)
    End Sub
    Private Sub mTM2431_OpenStatus(ByVal bRet As Boolean, ByVal sErr As String, ByVal sKind As String) Handles mTM2431.OpenStatus
        RaiseEvent OpenStatus(bRet, sErr, sKind)
    End Sub
    ''' <summary>
    ''' Each close handler closes and zeroes the shared handle before forwarding the status, so the
    ''' later close paths here find zero and skip it.
    ''' </summary>
    Private Sub m511USB_CloseStatus(ByVal bRet As Boolean, ByVal sErr As String) Handles m511USB.CloseStatus
        FT_Close(_FT_Handle)
        _FT_Handle = 0
        RaiseEvent CloseStatus(bRet, sErr)
    End Sub
    Private Sub mUA767_CloseStatus(ByVal bRet As Boolean, ByVal sErr As String) Handles mUA767.CloseStatus
        FT_Close(_FT_Handle)
        _FT_Handle = 0
        RaiseEvent CloseStatus(bRet, sErr)
    End Sub
    Private Sub mTM2431_CloseStatus(ByVal bRet As Boolean, ByVal sErr As String) Handles mTM2431.CloseStatus
        FT_Close(_FT_Handle)
        _FT_Handle = 0
        RaiseEvent CloseStatus(bRet, sErr)
    End Sub

    ''' <summary>
    ''' Stores the log switch and the path in shared variables. Returns False only if an assignment
    ''' throws.
    ''' </summary>
    Public Function StartAction(ByVal sPath As String, Optional ByVal bLogMode As Boolean = False) As Boolean

        Try
            bgLog = bLogMode
            sLogPath = sPath

        Catch ex As Exception
            Call WriteLogFile("Err StartAction:" & ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Only arms the timer. Detection happens on later ticks, so True does not mean that a device
    ''' was found.
    ''' </summary>
    Public Function StartWaitLoop() As Boolean
        Try
            tmrWait.Enabled = True
            bLoop = True

        Catch ex As Exception
            Call WriteLogFile("Err StartWaitLoop:" & ex.Message)
            Return False

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Stops the ticks and disposes the driver for the current model. With bMode False, bConnected
    ''' and sConnected stay set, so a restarted loop returns True on its checks without probing
    ''' again.
    ''' </summary>
    Public Function StopWaitLoop(Optional ByVal bMode As Boolean = False) As Boolean
        Try
            tmrWait.Enabled = False
            bLoop = False

            Select Case sConnected
                Case "TM-2431"
                    If mTM2431 Is Nothing Then
                    Else
                        mTM2431.Dispose()
                        mTM2431 = Nothing
                    End If
                Case "UA-767PC"
                    If mUA767 Is Nothing Then
                    Else
                        mUA767.Dispose()
                        mUA767 = Nothing
                    End If
                Case "UB-511USB"
                    If m511USB Is Nothing Then
                    Else
                        m511USB.Dispose()
                        m511USB = Nothing
                    End If
                Case Else

            End Select

            If bMode Then
                bConnected = False
                sConnected = ""
            End If

            bLoop = False

        Catch ex As Exception
            Call WriteLogFile("Err StopWaitLoop:" & ex.Message)
            Return False

        End Try

        Return True
    End Function

#End Region

#Region "Initialize Device"
    ''' <summary>
    ''' With a zero handle the function returns the default False and raises no InitStatus.
    ''' Otherwise it raises InitStatus with the InitRS232 result.
    ''' </summary>
    Private Function InitDevice(ByRef sErr As String) As Boolean
        Dim bRet As Boolean

        If _FT_Handle <> 0 Then
            bRet = InitRS232(_FT_Handle, sErr)
            RaiseEvent InitStatus(bRet, sErr)
            Return bRet
        End If

    End Function

    Private Function InitRS232(ByVal _FT_Handle As Integer, ByRef sErr As String) As Boolean
        Dim FT_Status As Integer
        ' Preset to False so that each Exit Function below reports failure. The steps run in
        ' order, and the first failing step names its call and status in sErr.
        InitRS232 = False

        FT_Status = FT_ResetDevice(_FT_Handle)
        If FT_Status <> FT_OK Then
            sErr = "Err InitRS232:FT_ResetDevice:" & Format(FT_Status)
            Call WriteLogFile(sErr)
            Exit Function
        End If
        ' Both buffers are purged, so stale bytes cannot be taken for a reply.
        FT_Status = FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
        If FT_Status <> FT_OK Then
            sErr = "Err InitRS232:FT_Purge:" & Format(FT_Status)
            Call WriteLogFile(sErr)
            Exit Function
        End If
        FT_Status = FT_SetBaudRate(_FT_Handle, 9600)
        If FT_Status <> FT_OK Then
            sErr = "Err InitRS232:FT_SetBaudRate:" & Format(FT_Status)
            Call WriteLogFile(sErr)
            Exit Function
        End If
        FT_Status = FT_SetDataCharacteristics(_FT_Handle, 8, 2, 0)
        If FT_Status <> FT_OK Then
            sErr = "Err InitRS232:FT_SetDataCharacteristics:" & Format(FT_Status)
            Call WriteLogFile(sErr)
            Exit Function
        End If
        FT_Status = FT_SetFlowControl(_FT_Handle, 0, XON, XOFF)
        If FT_Status <> FT_OK Then
            sErr = "Err InitRS232:FT_SetFlowControl:" & Format(FT_Status)
            Call WriteLogFile(sErr)
            Exit Function
        End If
        ' Sets the adapter latency timer to 1 ms.
        FT_Status = FT_SetLatencyTimer(_FT_Handle, 1)
        If FT_Status <> FT_OK Then
            sErr = "Err InitRS232:FT_SetLatencyTimer:" & Format(FT_Status)
            Call WriteLogFile(sErr)
            Exit Function
        End If

        Return True
    End Function
#End Region

#Region "Check BP Device"

    ''' <summary>
    ''' Identifies the model first with the time request and then, if that gets no reply, with the
    ''' open-port request. For two models it then reads the alarm schedule into TimeSet, and it ends
    ''' with the device clock in dtMach. sConnected is written as soon as a model is recognised,
    ''' even if a later step fails.
    ''' </summary>
    Private Function JudgesABPM(ByRef sConnected As String, _
                                ByRef TimeSet As clsABPM.tTimeSet, _
                                ByRef sErr As String, _
                                ByRef nRetryCnt As Integer, _
                                ByRef dtMach As DateTime) As Boolean
        Dim nRet As Integer
        Dim BytesWritten As Integer
        Dim nRetry As Integer
        Dim bRetry As Boolean
        Dim RxBuf() As Byte = Nothing

        ' Adds to the tick's counter, so a failed probe counts 2 once the tick adds its own 1.
        nRetryCnt += 1

        'GetMachTime using ABPM_Send_GetTime
        Call FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
        ' AddBcc runs on the shared array before every send of this request.
        Call AddBcc(MsgGetTime)         'Digital Chk for ABPM Judges

        nRet = FT_Write_Bytes(_FT_Handle, MsgGetTime(0), MsgGetTime.Length, BytesWritten)
        If nRet <> FT_OK Then
            sErr = "Err JudgesABPM:OpenPort1:FT_Write_Bytes:" & Format(nRet)
            Call WriteLogFile(sErr)
            Return False
        End If

        Call Sleep(SLEEP_INTVAL)

        ' A reply to the time request marks the mTM2431 model. The ack is written before the Bcc
        ' and type checks. A match needs '3' and '0' at bytes 1 and 2 and ACK at byte 5.
        If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, nRetry, bRetry, RxBuf, 26, True) Then
            nRet = FT_Write_Bytes(_FT_Handle, MsgAck2430(0), MsgAck2430.Length, BytesWritten)
            If nRet <> FT_OK Then
                sErr = "Err JudgesABPM:FT_Write_Bytes:" & Format(nRet)
                Call WriteLogFile(sErr)
                Return False
            End If

            Call Sleep(SLEEP_INTVAL)
            If ChkBcc(RxBuf, 6) = False Then
                sErr = "Err JudgesABPM:Bcc Error"
                Call WriteLogFile(sErr)
                Return False
            End If
            'ID send & get response
            If ((RxBuf(1) = Asc("3")) And (RxBuf(2) = Asc("0")) And (RxBuf(5) = ACK)) Then
                sConnected = "TM-2431"
            Else
                ' This failure does not set 999, so it counts toward the limit at the normal rate.
                Return False
            End If
        Else
            'Open Port
            Call FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)
            ' With no reply to the time request, the open-port request is sent twice with a pause
            ' between the sends.
            Call AddBcc(MsgOpenPort)         'Digital Chk for ABPM Judges

            nRet = FT_Write_Bytes(_FT_Handle, MsgOpenPort(0), MsgOpenPort.Length, BytesWritten)
            If nRet <> FT_OK Then
                sErr = "Err JudgesABPM:OpenPort2:FT_Write_Bytes:" & Format(nRet)
                Call WriteLogFile(sErr)
                Return False
            End If

            Call Sleep(SLEEP_INTVAL)

            'Open Command Header Re-send
            nRet = FT_Write_Bytes(_FT_Handle, MsgOpenPort(0), MsgOpenPort.Length, BytesWritten)
            If nRet <> FT_OK Then
                sErr = "Err JudgesABPM:OpenPort2:FT_Write_Bytes:" & Format(nRet)
                Call WriteLogFile(sErr)
                Return False
            End If

            Call Sleep(SLEEP_INTVAL)

            ' The 6-byte reply tells apart the other two models by byte 1, '7' or '5', with '0' at
            ' byte 2 and ACK at byte 5.
            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, nRetry, bRetry, RxBuf, 6, True) Then
                If ((RxBuf(1) = Asc("7")) And (RxBuf(2) = Asc("0")) And (RxBuf(5) = ACK)) Then
                    sConnected = "UA-767PC"
                ElseIf ((RxBuf(1) = Asc("5")) And (RxBuf(2) = Asc("0")) And (RxBuf(5) = ACK)) Then
                    sConnected = "UB-511USB"
                Else
                    ' 999 pushes the tick counter past 30 at once, so an unrecognised reply ends
                    ' the wait loop with RetryOver. The same applies to no reply at all below.
                    nRetryCnt = 999
                    sErr = "Err JudgesABPM:Other Device"
                    Call WriteLogFile(sErr)
                    Return False
                End If
            Else
                nRetryCnt = 999
                Return False
            End If
        End If

        'Device Check
        RxBuf = Nothing
        ' Purged between identification and the alarm request, so leftover identification bytes
        ' are not read as the alarm reply.
        Call FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        ' The m511USB model skips the alarm read, and its TimeSet stays as the caller passed it.
        Select Case sConnected
            Case "TM-2431", "UA-767PC"
                'Connect Response Send
                Call AddBcc(MsgGetAlarm)         'Digital Chk for ABPM Judges

                nRet = FT_Write_Bytes(_FT_Handle, MsgGetAlarm(0), MsgGetAlarm.Length, BytesWritten)
                If nRet <> FT_OK Then
                    sErr = "Err JudgesABPM:FT_Write_Bytes:" & Format(nRet)
                    Call WriteLogFile(sErr)
                    Return False
                End If

                Call Sleep(SLEEP_INTVAL)

                ' The 50 passed here matches the length check below, where UBound 49 means 50
                ' bytes.
                If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, nRetry, bRetry, RxBuf, 50, False) Then
                    Call Sleep(SLEEP_INTVAL)

                    '<ACK>1CP30<CR><LF>0<ACK>　or <ACK>1CP70<CR><LF>0<ACK>
                    If (((RxBuf(1) = Asc("3")) Or (RxBuf(1) = Asc("7"))) And (RxBuf(2) = Asc("0"))) Then     'Comp Judges Device Type Code
                    Else
                        sErr = "Err JudgesABPM:Not TM-2430 or UA767"
                        Call WriteLogFile(sErr)
                        Return False
                    End If
                Else
                    Return False
                End If

                ' The NAK test comes after the type check, and a NAK frame fails the probe even
                ' when the type bytes matched.
                If (RxBuf(0) = SH) And (RxBuf(5) = NAK) Then                        'NACk Recieved
                    sErr = "Err JudgesABPM:Command Refused(RCV NAK)"
                    Call WriteLogFile(sErr)
                    Return False
                End If

                If UBound(RxBuf) < 49 Then
                    sErr = "Err JudgesABPM:Lenght of Recieved Message is incomplete"
                    Call WriteLogFile(sErr)
                    Return False
                End If

                ' The data frame must start at byte 6 with SX followed by &H44.
                If (RxBuf(6) <> SX) Or (RxBuf(7) <> &H44) Then
                    sErr = "Err JudgesABPM:Message is not right"
                    Call WriteLogFile(sErr)
                    Return False
                End If

                If ChkBcc(RxBuf, 6) = False Then
                    sErr = "Err JudgesABPM:Bcc Error"
                    Call WriteLogFile(sErr)
                    Return False
                End If

                Select Case sConnected
                    Case "TM-2431"
                        nRet = FT_Write_Bytes(_FT_Handle, MsgAck2430(0), MsgAck2430.Length, BytesWritten)
                        If nRet <> FT_OK Then
                            sErr = "Err JudgesABPM:FT_Write_Bytes:" & Format(nRet)
                            Call WriteLogFile(sErr)
                            Return False
                        End If
                        ' Each field is two ASCII hex digits turned into a number, so the bytes
                        ' '1' and 'E' give "&H1E", which is 30. Bytes 21 and 22 are skipped. A
                        ' non-hex byte makes CInt throw, and that exception is caught only by the
                        ' Catch in tmrWait_Tick.
                        TimeSet.nID = CInt("&H" & Chr(RxBuf(17)).ToString & Chr(RxBuf(18)).ToString)
                        TimeSet.nMode = CByte(CInt("&H" & Chr(RxBuf(19)).ToString & Chr(RxBuf(20)).ToString))
                        TimeSet.hour1 = CByte(CInt("&H" & Chr(RxBuf(23)).ToString & Chr(RxBuf(24)).ToString))
                        TimeSet.min1 = CByte(CInt("&H" & Chr(RxBuf(25)).ToString & Chr(RxBuf(26)).ToString))
                        TimeSet.hour2 = CByte(CInt("&H" & Chr(RxBuf(27)).ToString & Chr(RxBuf(28)).ToString))
                        TimeSet.min2 = CByte(CInt("&H" & Chr(RxBuf(29)).ToString & Chr(RxBuf(30)).ToString))
                        TimeSet.hour3 = CByte(CInt("&H" & Chr(RxBuf(31)).ToString & Chr(RxBuf(32)).ToString))
                        TimeSet.min3 = CByte(CInt("&H" & Chr(RxBuf(33)).ToString & Chr(RxBuf(34)).ToString))
                        TimeSet.hour4 = CByte(CInt("&H" & Chr(RxBuf(35)).ToString & Chr(RxBuf(36)).ToString))
                        TimeSet.min4 = CByte(CInt("&H" & Chr(RxBuf(37)).ToString & Chr(RxBuf(38)).ToString))
                        TimeSet.hour5 = CByte(CInt("&H" & Chr(RxBuf(39)).ToString & Chr(RxBuf(40)).ToString))
                        TimeSet.min5 = CByte(CInt("&H" & Chr(RxBuf(41)).ToString & Chr(RxBuf(42)).ToString))
                        TimeSet.hour6 = CByte(CInt("&H" & Chr(RxBuf(43)).ToString & Chr(RxBuf(44)).ToString))
                        TimeSet.min6 = CByte(CInt("&H" & Chr(RxBuf(45)).ToString & Chr(RxBuf(46)).ToString))
                    Case "UA-767PC"
                        nRet = FT_Write_Bytes(_FT_Handle, MsgAck767(0), MsgAck767.Length, BytesWritten)
                        If nRet <> FT_OK Then
                            sErr = "Err JudgesABPM:FT_Write_Bytes:" & Format(nRet)
                            Call WriteLogFile(sErr)
                            Return False
                        End If
                        ' For this model nMode is fixed at 3 instead of read from the reply, and
                        ' nID is not set.
                        TimeSet.nMode = 3
                        TimeSet.hour1 = CByte(CInt("&H" & Chr(RxBuf(23)).ToString & Chr(RxBuf(24)).ToString))
                        TimeSet.min1 = CByte(CInt("&H" & Chr(RxBuf(25)).ToString & Chr(RxBuf(26)).ToString))
                        TimeSet.hour2 = CByte(CInt("&H" & Chr(RxBuf(27)).ToString & Chr(RxBuf(28)).ToString))
                        TimeSet.min2 = CByte(CInt("&H" & Chr(RxBuf(29)).ToString & Chr(RxBuf(30)).ToString))
                        TimeSet.hour3 = CByte(CInt("&H" & Chr(RxBuf(31)).ToString & Chr(RxBuf(32)).ToString))
                        TimeSet.min3 = CByte(CInt("&H" & Chr(RxBuf(33)).ToString & Chr(RxBuf(34)).ToString))
                        TimeSet.hour4 = CByte(CInt("&H" & Chr(RxBuf(35)).ToString & Chr(RxBuf(36)).ToString))
                        TimeSet.min4 = CByte(CInt("&H" & Chr(RxBuf(37)).ToString & Chr(RxBuf(38)).ToString))
                        TimeSet.hour5 = CByte(CInt("&H" & Chr(RxBuf(39)).ToString & Chr(RxBuf(40)).ToString))
                        TimeSet.min5 = CByte(CInt("&H" & Chr(RxBuf(41)).ToString & Chr(RxBuf(42)).ToString))
                        TimeSet.hour6 = CByte(CInt("&H" & Chr(RxBuf(43)).ToString & Chr(RxBuf(44)).ToString))
                        TimeSet.min6 = CByte(CInt("&H" & Chr(RxBuf(45)).ToString & Chr(RxBuf(46)).ToString))
                End Select
            Case "UB-511USB"
        End Select

        ' All three models finish with a clock read, and a failed read fails the whole probe.
        Call Sleep(SLEEP_INTVAL)
        If GetMachTimeForAutoJudge(dtMach, sErr) = False Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Dispatches by sConnected. bKickMode reaches only the m511USB and mUA767 drivers.
    ''' </summary>
    Public Function OpenPort(ByVal bKickMode As Boolean, _
                    Optional ByRef sErr As String = "") As Boolean
        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.OpenPort(bKickMode, sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.OpenPort(bKickMode, sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.OpenPort(sErr)
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Dispatches like DoCancel but leaves the loop running. With no model it closes the raw handle
    ''' and still returns False.
    ''' </summary>
    Public Function ClosePort(Optional ByRef sErr As String = "") As Boolean
        Dim ex As Exception
        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.ClosePort(sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.ClosePort(sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.ClosePort(sErr)
                End If
            Case Else
                Try
                    If _FT_Handle <> 0 Then
                        Call FT_Close(_FT_Handle)
                        _FT_Handle = 0
                    End If
                Catch ex
                End Try
        End Select
        Return False
    End Function

    ''' <summary>
    ''' bErase is passed only to the m511USB driver; the other two ignore it.
    ''' </summary>
    Public Function GetMeasData(ByRef MeasData() As tMeasData, _
                    Optional ByVal bErase As Boolean = False, _
                    Optional ByRef sErr As String = "") As Boolean

        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.GetMeasData(MeasData, bErase, sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.GetMeasData(MeasData, sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.GetMeasData(MeasData, sErr)
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Dispatches by sConnected and returns False when no driver is set.
    ''' </summary>
    Public Function GetMachTime(ByRef dtSet As DateTime, _
                        Optional ByRef sErr As String = "") As Boolean

        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.GetMachTime(dtSet, sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.GetMachTime(dtSet, sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.GetMachTime(dtSet, sErr)
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Dispatches by sConnected and returns False when no driver is set.
    ''' </summary>
    Public Function SetMachTime(ByVal dtSet As DateTime, _
                    Optional ByRef sErr As String = "") As Boolean

        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.SetMachTime(dtSet, sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.SetMachTime(dtSet, sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.SetMachTime(dtSet, sErr)
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' The mTM2431 model has an empty case, so this returns False for it.
    ''' </summary>
    Public Function GetIDNumber(ByRef sIDNumber As String, _
                    Optional ByRef sErr As String = "") As Boolean
        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.GetIDNumber(sIDNumber, sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.GetIDNumber(sIDNumber, sErr)
                End If
            Case "TM-2431"
        End Select

        Return False
    End Function

    ''' <summary>
    ''' As with GetIDNumber, the mTM2431 model falls through to False.
    ''' </summary>
    Public Function SetIDNumber(ByVal sIDNumber As String, _
                    Optional ByRef sErr As String = "") As Boolean
        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.SetIDNumber(sIDNumber, sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.SetIDNumber(sIDNumber, sErr)
                End If
            Case "TM-2431"
        End Select

        Return False
    End Function

    Public Function GetAlarmInfo(ByRef TimeSet As tTimeSet, _
                        Optional ByRef sErr As String = "") As Boolean

        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.GetAlarmInfo(TimeSet, sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.GetAlarmInfo(TimeSet, sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.GetAlarmInfo(TimeSet, sErr)
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' bDisp, nID and nSet are passed only to the mTM2431 driver.
    ''' </summary>
    Public Function SetAlarmInfo(ByVal TimeSet As tTimeSet, _
                        Optional ByVal bDisp As Boolean = True, _
                        Optional ByVal bBuzzer As Boolean = True, _
                        Optional ByVal nID As Short = 1, _
                        Optional ByVal nSet As Short = 1, _
                        Optional ByRef sErr As String = "") As Boolean

        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.SetAlarmInfo(TimeSet, sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.SetAlarmInfo(TimeSet, sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.SetAlarmInfo(TimeSet, bDisp, nID, nSet, sErr)
                End If
        End Select
        Return False
    End Function

    Public Function StartMeas(Optional ByRef sErr As String = "") As Boolean
        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.StartMeas(sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.StartMeas(sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.StartMeas(sErr)
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Only the mTM2431 driver supports stopping; the other models return False.
    ''' </summary>
    Public Function StopMeas(Optional ByRef sErr As String = "") As Boolean
        Select Case sConnected
            Case "UB-511USB"
                Return False
            Case "UA-767PC"
                Return False
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.StopMeas(sErr)
                End If
        End Select

        Return False
    End Function

    Public Function EraseData(Optional ByRef sErr As String = "") As Boolean
        Select Case sConnected
            Case "UB-511USB"
                If m511USB Is Nothing Then
                Else
                    Return m511USB.EraseData(sErr)
                End If
            Case "UA-767PC"
                If mUA767 Is Nothing Then
                Else
                    Return mUA767.EraseData(sErr)
                End If
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.EraseData(sErr)
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Only the mTM2431 driver answers, and the driver interprets nMode.
    ''' </summary>
    Public Function GetInfo(ByVal nMode As Short, ByRef stmp As String, _
                    Optional ByRef sErr As String = "") As Boolean

        Select Case sConnected
            Case "UB-511USB"
                Return False
            Case "UA-767PC"
                Return False
            Case "TM-2431"
                If mTM2431 Is Nothing Then
                Else
                    Return mTM2431.GetInfo(nMode, stmp, sErr)
                End If
        End Select
        Return False
    End Function

    Public Function GetMaxPrsOrFirstPrs(ByVal nMode As Short, ByRef nPrs As Short, _
                                Optional ByRef sErr As String = "") As Boolean

        Select Case sConnected
            Case "UB-511USB"
                Return False
            Case "UA-767PC"
                Return False
            Case "TM-2431"
                Return False
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Sends the time request and validates the reply. On success it sends the model's ack and
    ''' parses the clock into dtMachTime using the culture from sLang and sArea. bRet is set only
    ''' after a parse or its fallback.
    ''' </summary>
    Friend Function GetMachTimeForAutoJudge(ByRef dtMachTime As DateTime, Optional ByRef sErr As String = "") As Boolean
        Dim nRetry As Integer
        Dim BytesWritten As Integer
        Dim bRetry As Boolean
        Dim Rxbuf() As Byte = Nothing
        Dim sYY, sMM, sDD, sHH, sNN As String
        Dim culMach As System.Globalization.CultureInfo
        Dim sCulMach As String
        Dim ex As Exception = Nothing
        Dim nRet As Integer
        Dim bRet As Boolean = False

        ' Purged so that earlier traffic is not read as the time reply.
        Call FT_Purge(_FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

        Call AddBcc(MsgGetTime)         'Digital Chk for ABPM Judges

        ' This loop runs once, unless WaitAndRcvtLoop sets bRetry after a timeout short of the last
        ' retry. That case sends the request again. A data reply, a failed read or a write error
        ' ends the loop.
        Do While (1)
            nRet = FT_Write_Bytes(_FT_Handle, MsgGetTime(0), MsgGetTime.Length, BytesWritten)
            If nRet <> FT_OK Then
                sErr = "Err GetMachTime:FT_Write_Bytes:" & Format(nRet)
                Call WriteLogFile(sErr)
                Exit Do
            End If

            Call Sleep(SLEEP_INTVAL)

            If WaitAndRcvtLoop(_FT_Handle, MAX_TMOUT, MAX_RETRY, SLEEP_INTVAL, False, nRetry, bRetry, Rxbuf, 26, False) = False Then
                Exit Do
            End If

            Call Sleep(SLEEP_INTVAL)

            If bRetry = False Then
                ' A NAK frame sets sErr, leaves bRet False and ends the loop.
                If ((Rxbuf(0) = SH) And (Rxbuf(5) = NAK)) Then                        'NACk Recieved
                    sErr = "Err GetMachTime:Command Refused(RCV NAK)"
                    Call WriteLogFile(sErr)
                Else
                    'MessaeID,Date&Time
                    If UBound(Rxbuf) < 25 Then
                        sErr = "Err GetMachTime:Lenght of Recieved Message is incomplete"
                        Call WriteLogFile(sErr)
                    Else
                        ' The 26-byte frame (UBound 25) must carry SX and &H44 at bytes 6 and 7,
                        ' and &H41 and &H30 at bytes 13 and 14.
                        If (Rxbuf(6) <> SX) Or (Rxbuf(7) <> &H44) Or (Rxbuf(13) <> &H41) Or (Rxbuf(14) <> &H30) Then
                            sErr = "Err GetMachTime:Message is not right"
                            Call WriteLogFile(sErr)
                        Else
                            If ChkBcc(Rxbuf, 6) = False Then
                                sErr = "Err GetMachTime:Bcc Error"
                                Call WriteLogFile(sErr)
                            Else
                                ' The ack is sent only after every frame check has passed. A
                                ' failed write ends the loop with bRet False.
                                Select Case sConnected
                                    Case "TM-2431"
                                        'Judges Mach & PC Connected Message
                                        nRet = FT_Write_Bytes(_FT_Handle, MsgAck2430(0), MsgAck2430.Length, BytesWritten)
                                        If nRet <> FT_OK Then
                                            sErr = "Err GetMachTime:FT_Write_Bytes:" & Format(nRet)
                                            Call WriteLogFile(sErr)
                                            Exit Do
                                        End If
                                    Case "UA-767PC"
                                        'Judges Mach & PC Connected Message
                                        nRet = FT_Write_Bytes(_FT_Handle, MsgAck767(0), MsgAck767.Length, BytesWritten)
                                        If nRet <> FT_OK Then
                                            sErr = "Err GetMachTime:FT_Write_Bytes:" & Format(nRet)
                                            Call WriteLogFile(sErr)
                                            Exit Do
                                        End If

                                    Case "UB-511USB"
                                        nRet = FT_Write_Bytes(_FT_Handle, MsgAck511(0), MsgAck511.Length, BytesWritten)
                                        If nRet <> FT_OK Then
                                            sErr = "Err GetMachTime:FT_Write_Bytes:" & Format(nRet)
                                            Call WriteLogFile(sErr)
                                            Exit Do
                                        End If
                                End Select
                                ' Year from bytes 15 and 16 plus 1900, then month, day, hour and
                                ' minute, each from two hex digits. For example, '0','C' gives 12,
                                ' formatted as "12".
                                sYY = Format(CInt("&H" & Chr(Rxbuf(15)).ToString & Chr(Rxbuf(16)).ToString) + 1900, "0000")
                                sMM = Format(CInt("&H" & Chr(Rxbuf(17)).ToString & Chr(Rxbuf(18)).ToString), "00")
                                sDD = Format(CInt("&H" & Chr(Rxbuf(19)).ToString & Chr(Rxbuf(20)).ToString), "00")
                                sHH = Format(CInt("&H" & Chr(Rxbuf(21)).ToString & Chr(Rxbuf(22)).ToString), "00")
                                sNN = Format(CInt("&H" & Chr(Rxbuf(23)).ToString & Chr(Rxbuf(24)).ToString), "00")

                                ' Culture name from language and area, so "en" with "US" gives
                                ' "en-US". An empty area leaves just "en".
                                sCulMach = sLang & IIf(sArea <> "", "-" & sArea, "")
                                culMach = New System.Globalization.CultureInfo(sCulMach, True)

                                Try
                                    ' The order in which the parts are joined must match the
                                    ' format string. ja and zh put the year first, en with area US
                                    ' puts the month first, and other en areas put the day first.
                                    Select Case sLang
                                        Case "ja"
                                            dtMachTime = DateTime.ParseExact(sYY & "/" & sMM & "/" & sDD & " " & sHH & ":" & sNN & ":00", "yyyy/MM/dd HH:mm:00", culMach, System.Globalization.DateTimeStyles.NoCurrentDateDefault)
                                        Case "en"
                                            Select Case sArea
                                                Case "US"
                                                    dtMachTime = DateTime.ParseExact(sMM & "-" & sDD & "-" & sYY & " " & sHH & ":" & sNN & ":00", "MM-dd-yyyy HH:mm:00", culMach, System.Globalization.DateTimeStyles.NoCurrentDateDefault)
                                                Case Else
                                                    dtMachTime = DateTime.ParseExact(sDD & "-" & sMM & "-" & sYY & " " & sHH & ":" & sNN & ":00", "dd-MM-yyyy HH:mm:00", culMach, System.Globalization.DateTimeStyles.NoCurrentDateDefault)
                                            End Select
                                        Case "zh"
                                            dtMachTime = DateTime.ParseExact(sYY & "/" & sMM & "/" & sDD & " " & sHH & ":" & sNN & ":00", "yyyy/MM/dd HH:mm:00", culMach, System.Globalization.DateTimeStyles.NoCurrentDateDefault)
                                        ' "fr", "es", "ru" and any language not listed are parsed day first.
                                        Case Else
                                            dtMachTime = DateTime.ParseExact(sDD & "-" & sMM & "-" & sYY & " " & sHH & ":" & sNN & ":00", "dd-MM-yyyy HH:mm:00", culMach, System.Globalization.DateTimeStyles.NoCurrentDateDefault)
                                    End Select
                                Catch ex
                                    ' An impossible date such as month 13 makes ParseExact throw.
                                    ' The fallback date replaces it, and the call still succeeds.
                                    dtMachTime = GetDefaultDate(sLang, sArea, culMach)
                                End Try
                                bRet = True
                            End If
                        End If
                    End If
                End If
            Else
                Continue Do
            End If
            ' Every path that does not resend ends here. bRet is True only if the parse block ran.
            Exit Do
        Loop

        Return bRet
    End Function
#End Region

End Class
