Imports CommABPM
Imports Xunit

Public Class JobTests

    <Theory>
    <InlineData("TM-2431")>
    <InlineData("UA-767PC")>
    <InlineData("UB-511USB")>
    Public Sub StartWaitLoopIdentifiesTheRecorder(ByVal sModel As String)
        Using c As New Caller(sModel)
            Assert.Equal("JudgesMach " & sModel, c.WaitFor("JudgesMach"))
        End Using
    End Sub

End Class
