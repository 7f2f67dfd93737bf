Imports System.Windows.Forms
Imports CommABPM

''' <summary>
''' Example of a caller: finds the recorder, prints its model, clock and alarm schedule, then
''' downloads and prints the stored readings. Its argument is the log folder.
''' </summary>
Module Program

    Private WithEvents Abpm As clsABPM
    Private nExitCode As Integer

    Function Main(ByVal args() As String) As Integer
        ' Windows's part: the user's locale, which clsABPM reads when it is created
        Dim rgkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Control Panel\International")
        If rgkey.GetValue("Locale") Is Nothing Then rgkey.SetValue("Locale", "00000409")

        Abpm = New clsABPM
        Abpm.StartAction(If(args.Length > 0, args(0), Environment.CurrentDirectory), True)
        Abpm.StartWaitLoop()
        Application.Run()
        Return nExitCode
    End Function

    Private Sub Abpm_JudgesMach(ByVal bRet As Boolean, ByVal sConnected As String, ByVal TimeSet As clsABPM.tTimeSet, ByVal dtMach As DateTime, ByVal sErr As String) Handles Abpm.JudgesMach
        Console.WriteLine("Recorder: " & sConnected)
        Console.WriteLine("Clock: " & dtMach.ToString("yyyy-MM-dd HH:mm"))
        With TimeSet
            Console.WriteLine(String.Format("Alarm schedule: mode {0}, {1:00}:{2:00} {3:00}:{4:00} {5:00}:{6:00} {7:00}:{8:00} {9:00}:{10:00} {11:00}:{12:00}",
                .nMode, .hour1, .min1, .hour2, .min2, .hour3, .min3, .hour4, .min4, .hour5, .min5, .hour6, .min6))
        End With

        Dim MeasData() As clsABPM.tMeasData = Nothing
        Abpm.OpenPort(False)
        If Abpm.GetMeasData(MeasData) Then
            For Each m As clsABPM.tMeasData In MeasData
                Console.WriteLine(String.Format("{0:0000}-{1:00}-{2:00} {3:00}:{4:00}  {5}/{6}  pulse {7}", m.yy, m.mm, m.dd, m.hh, m.nn, m.SysDia, m.dia, m.pul))
            Next
        End If
        Abpm.ClosePort()
        Abpm.StopWaitLoop(True)
        Application.Exit()
    End Sub

    Private Sub Abpm_RetryOver() Handles Abpm.RetryOver
        Console.WriteLine("No recorder answered.")
        nExitCode = 1
        Application.Exit()
    End Sub

End Module
