Imports System.IO
Imports CommABPM
Imports Xunit

''' <summary>
''' One test a job, each through clsABPM as a caller holds it, on the stand-in recorder.
''' </summary>
Public Class JobTests

    Public Shared ReadOnly Property Models As New List(Of Object()) From {({"TM-2431"}), ({"UA-767PC"}), ({"UB-511USB"})}

    Private Shared Function ReadingsFile() As String
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllLines(sFile, {"135 85 70 0 0 2026-12-01 08:30", "150 95 82 1 2 2026-02-30 09:05"})
        Return sFile
    End Function

    ''' <summary>
    ''' Only the six alarm times are filled; nMode and nID stay zero, so the models that keep
    ''' neither give the same value back.
    ''' </summary>
    Private Shared Function Schedule() As clsABPM.tTimeSet
        Dim ts As New clsABPM.tTimeSet
        ts.hour1 = 7 : ts.min1 = 30 : ts.hour2 = 10 : ts.min2 = 5 : ts.hour3 = 13 : ts.min3 = 15
        ts.hour4 = 16 : ts.min4 = 20 : ts.hour5 = 19 : ts.min5 = 40 : ts.hour6 = 22 : ts.min6 = 45
        Return ts
    End Function

    <Fact>
    Public Sub StartActionLogsFailuresOnlyWithLoggingOn()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(sDir)
        ' The log name carries today's date, so this test expects the file that StartAction writes
        ' on the day the test runs.
        Dim sLog As String = Path.Combine(sDir, "CommABPM_" & Now.ToString("yyyyMMdd") & ".log")
        ' XY-100 gives a recorder that waits for open-link and answers with code 99, so polling
        ' ends in RetryOver.
        Using c As New Caller("XY-100")
            Try
                Assert.True(c.Abpm.StartAction(sDir, False))
                Assert.NotNull(c.WaitFor("RetryOver"))
                Assert.False(File.Exists(sLog))

                ' Without this clear, the RetryOver from the first run would satisfy the next
                ' WaitFor at once.
                c.Seen.Clear()
                Assert.True(c.Abpm.StartAction(sDir, True))
                ' Polling ended at the first RetryOver, so the loop is stopped and started again
                ' to make a second attempt with logging on.
                c.Abpm.StopWaitLoop(True)
                c.Abpm.StartWaitLoop()
                Assert.NotNull(c.WaitFor("RetryOver"))
                Assert.Contains("Err JudgesABPM:Other Device", File.ReadAllText(sLog))
            Finally
                ' Turns logging off again before the caller is disposed, whether or not the
                ' asserts passed.
                c.Abpm.StartAction(sDir, False)
            End Try
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub StartWaitLoopIdentifiesTheRecorder(ByVal sModel As String)
        Using c As New Caller(sModel)
            Assert.Equal("JudgesMach " & sModel, c.WaitFor("JudgesMach"))
            ' The recorder's schedule is all zero; UA-767PC reports no mode and gets 3
            Assert.Equal(New clsABPM.tTimeSet With {.nMode = CByte(If(sModel = "UA-767PC", 3, 0))}, c.TimeSet)
            Assert.InRange((Now - c.dtMach).TotalMinutes, 0, 2)
        End Using
    End Sub

    <Fact>
    Public Sub AForeignAdapterIsReportedAndAnUnknownRecorderEndsPolling()
        Using c As New Caller("OTHER-USB")
            Assert.Equal("ConnectedUSB False Other device", c.WaitFor("ConnectedUSB"))
        End Using
        Using c As New Caller("XY-100")
            Assert.NotNull(c.WaitFor("RetryOver"))
            Assert.Null(c.Seen.Find(Function(s) s.StartsWith("JudgesMach")))
        End Using
        ' A foreign adapter at index 0 does not hide the recorder behind it
        Using c As New Caller("OTHER-USB,UA-767PC")
            Assert.Equal("JudgesMach UA-767PC", c.WaitFor("JudgesMach"))
        End Using
    End Sub

    <Fact>
    Public Sub UnpluggingIsReportedAndTheCallsFailAfterIt()
        Using c As Caller = Caller.Connected("TM-2431")
            Environment.SetEnvironmentVariable("ABPM_STUB_MODEL", "")
            Assert.Equal("UnConnectedUSB TM-2431", c.WaitFor("UnConnectedUSB"))
            ' Both calls go through the driver after the unplug, so both return False.
            Assert.False(c.Abpm.OpenPort(False))
            Assert.False(c.Abpm.GetMachTime(Now))
        End Using
    End Sub

    <Fact>
    Public Sub DoCancelClosesTheLinkAndStopsPollingUntilTheLoopIsRestarted()
        Using c As Caller = Caller.Connected("UA-767PC")
            c.Abpm.DoCancel()
            Assert.Equal("CloseStatus True", c.WaitFor("CloseStatus"))
            Assert.False(c.Abpm.GetMachTime(Now))
            Environment.SetEnvironmentVariable("ABPM_STUB_MODEL", "")
            ' Nothing is expected here, so the wait is cut to two seconds. With polling stopped,
            ' the unplug goes unreported.
            Assert.Null(c.WaitFor("UnConnectedUSB", 2))

            Environment.SetEnvironmentVariable("ABPM_STUB_MODEL", "UA-767PC")
            ' Clears the JudgesMach seen by Connected, so the wait below only passes on a fresh
            ' identification.
            c.Seen.Clear()
            c.Abpm.StartWaitLoop()
            Assert.Equal("JudgesMach UA-767PC", c.WaitFor("JudgesMach"))
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub OpenPortAndClosePortReportTheirStatus(ByVal sModel As String)
        Using c As New Caller(sModel)
            c.WaitFor("JudgesMach")
            Assert.True(c.Abpm.OpenPort(True))
            Assert.True(c.Abpm.OpenPort(False))
            Assert.True(c.Abpm.ClosePort())
            ' Skip(1) drops the JudgesMach entry. Both open modes report the model name as the
            ' kind.
            Assert.Equal({"OpenStatus True " & sModel, "OpenStatus True " & sModel, "CloseStatus True"}, c.Seen.Skip(1))
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub GetMachTimeGivesBackTheTimeSetInTheLocalesOrder(ByVal sModel As String)
        ' English (US) builds the date month first; 4 March would come back as 3 April otherwise.
        ' Russian, like any language not listed, builds it day first.
        For Each sLocale As String In {"00000409", "00000419"}
            Using c As Caller = Caller.Connected(sModel, sLocale)
                Assert.InRange((Now - c.dtMach).TotalMinutes, 0, 2)
                Dim dtSet As New DateTime(2027, 3, 4, 10, 20, 0)
                Dim dtGot As DateTime = Nothing
                Assert.True(c.Abpm.SetMachTime(dtSet))
                Assert.True(c.Abpm.GetMachTime(dtGot))
                Assert.Equal(dtSet, dtGot)
            End Using
        Next
    End Sub

    <Theory>
    <InlineData("UA-767PC")>
    <InlineData("UB-511USB")>
    Public Sub GetIDNumberGivesBackTheIDSet(ByVal sModel As String)
        Using c As Caller = Caller.Connected(sModel)
            Dim sID As String = Nothing
            Assert.True(c.Abpm.SetIDNumber("AB12345678"))
            Assert.True(c.Abpm.GetIDNumber(sID))
            Assert.Equal("AB12345678", sID)
            Assert.False(c.Abpm.SetIDNumber("AB1234567"))
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub GetAlarmInfoGivesBackTheScheduleSet(ByVal sModel As String)
        Using c As Caller = Caller.Connected(sModel)
            Dim tsGot As clsABPM.tTimeSet
            Assert.True(c.Abpm.SetAlarmInfo(Schedule(), nID:=2, nSet:=3))
            Assert.True(c.Abpm.GetAlarmInfo(tsGot))
            ' For UA-767PC and UB-511USB, the read-back schedule is expected with nID and nMode
            ' still zero.
            Dim tsWant As clsABPM.tTimeSet = Schedule()
            If sModel = "TM-2431" Then
                ' TM-2431 also keeps the measurement ID and the kind of schedule, 3 the user's own
                tsWant.nID = 2
                tsWant.nMode = 3
            End If
            Assert.Equal(tsWant, tsGot)
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub StartMeasStartsAndOnlyTM2431Stops(ByVal sModel As String)
        Using c As Caller = Caller.Connected(sModel)
            Assert.True(c.Abpm.StartMeas())
            ' StartMeas is expected to succeed on every model, but StopMeas only on TM-2431.
            Assert.Equal(sModel = "TM-2431", c.Abpm.StopMeas())
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub GetMeasDataGivesTheStoredReadings(ByVal sModel As String)
        Using c As Caller = Caller.Connected(sModel, , ReadingsFile())
            Dim MeasData() As clsABPM.tMeasData = Nothing
            ' Reads with bErase on. Both readings come back whatever their dates are.
            Assert.True(c.Abpm.GetMeasData(MeasData, bErase:=True))
            Assert.Equal(2, MeasData.Length)
            With MeasData(0)
                Assert.Equal({135, 85, 70, 0, 0, 2026, 12, 1, 8, 30}, {.SysDia, .dia, .pul, .errcode, .eventcode, .yy, .mm, .dd, .hh, .nn})
                Assert.True(.bCorrectDate)
            End With
            With MeasData(1)
                Assert.Equal({150, 95, 82, 1, 2, 2026, 2, 30, 9, 5}, {.SysDia, .dia, .pul, .errcode, .eventcode, .yy, .mm, .dd, .hh, .nn})
                ' The impossible 30 February is still given back field by field, but it is flagged
                ' through bCorrectDate.
                Assert.False(.bCorrectDate)
            End With
            ' bErase reaches only UB-511USB
            Assert.True(c.Abpm.GetMeasData(MeasData))
            Assert.Equal(If(sModel = "UB-511USB", 0, 2), MeasData.Length)
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub EraseDataEmptiesTheMemory(ByVal sModel As String)
        Using c As Caller = Caller.Connected(sModel, , ReadingsFile())
            Dim MeasData() As clsABPM.tMeasData = Nothing
            Assert.True(c.Abpm.EraseData())
            Assert.True(c.Abpm.GetMeasData(MeasData))
            Assert.Empty(MeasData)
        End Using
    End Sub

    <Fact>
    Public Sub GetInfoReadsVersionHighestAndLowestSystolicOnTM2431()
        Using c As Caller = Caller.Connected("TM-2431", , ReadingsFile())
            Dim sInfo As String = Nothing
            Assert.True(c.Abpm.GetInfo(1, sInfo))
            Assert.Equal("0100", sInfo)
            Assert.True(c.Abpm.GetInfo(2, sInfo))
            ' The highest systolic is 150, which is hex 96, padded to four digits.
            Assert.Equal("0096", sInfo)
            Assert.True(c.Abpm.GetInfo(3, sInfo))
            ' The lowest systolic is 135, which is hex 87.
            Assert.Equal("0087", sInfo)
            ' Info kinds run 1 to 3; kind 4 returns False.
            Assert.False(c.Abpm.GetInfo(4, sInfo))
        End Using
    End Sub

End Class
