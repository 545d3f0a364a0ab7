''' <summary>
''' Calls frmMain's private ini loader and frame helpers through FormHost, on the form's thread, and
''' checks them against fixed frames made from the STX, ETX and EOT characters below.
''' </summary>
<Collection("frmMain")>
Public Class FrameTests
    Private ReadOnly STX As String = Chr(&H2)
    Private ReadOnly ETX As String = Chr(&H3)
    Private ReadOnly EOT As String = Chr(&H4)

    <Fact>
    Public Sub LoadIniFileReadsTheShippedIni()
        Dim info As Object

        Assert.True(FormHost.Run("LoadIniFile"))
        ' Sdm3r and its members are reached late-bound on an Object, so a renamed member fails
        ' only at run time.
        info = GetType(frmMain).GetField("IniFileInfo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(FormHost.Form).Sdm3r
        Assert.NotEqual("", info.MotFilePath)
        Assert.Equal(&HFFE00000UI, info.Sdm3rStartAddr)
        Assert.Equal(&HFFEFFFFFUI, info.Sdm3rEndAddr)
        Assert.Equal(&H100000UI, info.MaxDataSize)
    End Sub

    <Fact>
    Public Sub CalcSumGivesTheProbeFramesSum()
        Assert.Equal(&HFB, FormHost.Run("CalcSum", STX & "0001RC,R," & ETX))
    End Sub

    <Fact>
    Public Sub CheckSumTakesOnlyAWholeFrameWithItsSum()
        Dim reply As String = STX & "0000VP,R,06085" & ETX & "E8" & EOT

        Assert.True(FormHost.Run("CheckSum", reply))
        ' A changed sum digit, a frame cut before its EOT and an empty string must all fail.
        Assert.False(FormHost.Run("CheckSum", reply.Replace("E8", "E9")))
        Assert.False(FormHost.Run("CheckSum", reply.Substring(0, reply.Length - 1)))
        Assert.False(FormHost.Run("CheckSum", ""))
    End Sub

    <Fact>
    Public Sub GetCmdDataGivesTheTextAfterTheEchoedCommand()
        Assert.Equal("06085", FormHost.Run("GetCmdData", STX & "0000VP,R,06085" & ETX & "E8" & EOT))
        Assert.Equal("", FormHost.Run("GetCmdData", ""))
    End Sub
End Class
