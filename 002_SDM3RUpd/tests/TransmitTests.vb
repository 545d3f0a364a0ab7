<Collection("frmMain")>
Public Class TransmitTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "sdm3r-transmit")).FullName
    Private ReadOnly m_Flash As String = IO.Path.Combine(m_Folder, "flash.bin")
    Private ReadOnly m_Firmware As String = IO.Path.Combine(m_Folder, "SDM3R_06090.mot")
    Private ReadOnly m_Sum As String

    Public Sub New()
        IO.File.Delete(m_Flash)
        ' 256 KB at the ini's start address, an image of realistic size.
        m_Sum = Firmware.Write(m_Firmware, &HFFE00000UI, &H40000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Assert.True(Instrument.Dropped())
    End Sub

    ''' <summary>Plugs the instrument in, waits for the form to read it and chooses the firmware.</summary>
    Private Function Plug(ByVal pNo As String) As Instrument
        Dim plugged As New Instrument(m_Flash, pNo)
        Assert.True(Instrument.Detected())
        Firmware.Choose(m_Firmware)
        Return plugged
    End Function

    Private Shared Function Enabled(ByVal name As String) As Boolean
        Return FormHost.OnControl(name, Function(c) c.Enabled)
    End Function

    <Fact>
    Public Sub StartWritesTheFirmwareSoThatTheRestartedInstrumentHasTheTargetSum()
        Dim start As Integer

        Using Plug("06085")
            Assert.True(Enabled("btnStart"))
            start = FormHost.LogLength()
            FormHost.Press("btnStart")
            Assert.True(FormHost.Logged(start, "Transmission complete."))
        End Using
        Assert.True(Instrument.Dropped())

        Using New Instrument(m_Flash, "06085")
            Assert.True(Instrument.Detected())
            Assert.Equal(m_Sum, FormHost.Text("txtSumNow"))
            Assert.False(Enabled("btnStart"))
        End Using
    End Sub

    <Fact>
    Public Sub StartRefusesAnInstrumentOfAnOldVersion()
        Dim start As Integer

        Using Plug("05831")
            start = FormHost.LogLength()
            FormHost.Press("btnStart")
            Assert.True(FormHost.Logged(start, "Old version."))
            Assert.False(IO.File.Exists(m_Flash))
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsTheTransferAndStartRunsAgain()
        Dim start As Integer

        Using Plug("06085")
            start = FormHost.LogLength()
            FormHost.Press("btnStart", Sub()
                                           FormHost.WaitFor(Function() FormHost.OnControl("pBar", Function(c) DirectCast(c, ProgressBar).Value) >= 20, 60)
                                           FormHost.Press("btnAbort")
                                       End Sub)
            Assert.True(FormHost.Logged(start, "Transmission canceled."))
            Assert.False(IO.File.Exists(m_Flash))
            Assert.True(FormHost.OnControl("btnStart", Function(c) c.Visible))
            Assert.True(Enabled("txtFilePath"))

            start = FormHost.LogLength()
            FormHost.Press("btnStart")
            Assert.True(FormHost.Logged(start, "Transmission complete."))
        End Using
    End Sub
End Class
