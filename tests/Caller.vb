Imports System.Windows.Forms
Imports CommABPM
Imports Xunit

' The stand-in recorder's state is shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Holds a clsABPM as a Windows program does: does Windows's part of the locale, plugs in the
''' stand-in recorder, starts polling and pumps messages while it waits for an event.
''' </summary>
Public NotInheritable Class Caller
    Implements IDisposable

    Public WithEvents Abpm As clsABPM
    Public ReadOnly Seen As New List(Of String)
    Public TimeSet As clsABPM.tTimeSet
    Public dtMach As DateTime

    Public Sub New(ByVal sModel As String, Optional ByVal sLocale As String = "00000411", Optional ByVal sReadings As String = "")
        Environment.SetEnvironmentVariable("ABPM_STUB_MODEL", sModel)
        Environment.SetEnvironmentVariable("ABPM_STUB_READINGS", sReadings)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Control Panel\International").SetValue("Locale", sLocale)
        Abpm = New clsABPM
        Abpm.StartWaitLoop()
    End Sub

    ''' <summary>
    ''' A caller whose recorder has been identified; UA-767PC and UB-511USB also have their link
    ''' opened, as their commands need.
    ''' </summary>
    Public Shared Function Connected(ByVal sModel As String, Optional ByVal sLocale As String = "00000411", Optional ByVal sReadings As String = "") As Caller
        Dim c As New Caller(sModel, sLocale, sReadings)
        Assert.Equal("JudgesMach " & sModel, c.WaitFor("JudgesMach"))
        Assert.True(c.Abpm.OpenPort(False))
        Return c
    End Function

    ''' <summary>
    ''' Pumps messages until an event whose text starts with sEvent has been seen, and returns
    ''' that text, or Nothing after nSeconds.
    ''' </summary>
    Public Function WaitFor(ByVal sEvent As String, Optional ByVal nSeconds As Integer = 20) As String
        Dim dtEnd As DateTime = Now.AddSeconds(nSeconds)
        Do
            Dim sFound As String = Seen.Find(Function(s) s.StartsWith(sEvent))
            If sFound IsNot Nothing OrElse Now > dtEnd Then Return sFound
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Function

    Private Sub Abpm_JudgesMach(ByVal bRet As Boolean, ByVal sConnected As String, ByVal TimeSet As clsABPM.tTimeSet, ByVal dtMach As DateTime, ByVal sErr As String) Handles Abpm.JudgesMach
        Me.TimeSet = TimeSet
        Me.dtMach = dtMach
        Seen.Add("JudgesMach " & sConnected)
    End Sub

    Private Sub Abpm_ConnectedUSB(ByVal bRet As Boolean, ByVal sConn As String) Handles Abpm.ConnectedUSB
        Seen.Add("ConnectedUSB " & bRet & " " & sConn)
    End Sub

    Private Sub Abpm_UnConnectedUSB(ByVal sConn As String) Handles Abpm.UnConnectedUSB
        Seen.Add("UnConnectedUSB " & sConn)
    End Sub

    Private Sub Abpm_OpenStatus(ByVal bRet As Boolean, ByVal sErr As String, ByVal sKind As String) Handles Abpm.OpenStatus
        Seen.Add("OpenStatus " & bRet & " " & sKind)
    End Sub

    Private Sub Abpm_CloseStatus(ByVal bRet As Boolean, ByVal sErr As String) Handles Abpm.CloseStatus
        Seen.Add("CloseStatus " & bRet)
    End Sub

    Private Sub Abpm_RetryOver() Handles Abpm.RetryOver
        Seen.Add("RetryOver")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Abpm.StopWaitLoop(True)
        Abpm.Dispose()
    End Sub

End Class
