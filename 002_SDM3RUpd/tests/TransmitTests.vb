<Collection("frmMain")>
Public Class TransmitTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "sdm3r-transmit")).FullName
    Private ReadOnly m_Flash As String = IO.Path.Combine(m_Folder, "flash.bin")
    Private ReadOnly m_Firmware As String = IO.Path.Combine(m_Folder, "SDM3R_06090.mot")
    Private ReadOnly m_Sum As String

    Public Sub New()
        ' With no flash file at the start, File.Exists tells the tests whether a transfer wrote
        ' anything.
        IO.File.Delete(m_Flash)
        ' 256 KB at the ini's start address, an image of realistic size.
        m_Sum = Firmware.Write(m_Firmware, &HFFE00000UI, &H40000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Assert.True(Instrument.Dropped())
    End Sub

    ''' <summary>Plugs the instrument in, waits for the form to read it and chooses the firmware.</summary>
    Private Function Plug(ByVal pNo As String, Optional ByVal refuse As String = Nothing) As Instrument
        Dim plugged As New Instrument(m_Flash, pNo, refuse)
        ' Detected waits for txtSumNow to fill, so the form has read the instrument before the
        ' firmware is chosen.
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

        ' A new instrument on the same flash file shows the sum of what the transfer wrote.
        Using New Instrument(m_Flash, "06085")
            Assert.True(Instrument.Detected())
            Assert.Equal(m_Sum, FormHost.Text("txtSumNow"))
            ' Once the instrument holds the firmware's sum, btnStart is expected to stay disabled.
            Assert.False(Enabled("btnStart"))
        End Using
    End Sub

    <Fact>
    Public Sub StartWritesASmallFirmwareAndWritesABlockAgainWhenOneOfItsPagesIsRefused()
        ' 40 KB: a whole 32 KB block and a part of the next.
        Dim small As String = IO.Path.Combine(m_Folder, "SDM3R_06091.mot")
        Dim sum As String = Firmware.Write(small, &HFFE00000UI, &HA000)
        Dim start As Integer

        ' The sixth page of the first block fails all three tries of one write.
        Using Plug("06085", "EL,W,2005 3")
            ' Replaces the firmware that Plug chose with the small one.
            Firmware.Choose(small)
            start = FormHost.LogLength()
            FormHost.Press("btnStart")
            Assert.True(FormHost.Logged(start, "Transmission complete."))
        End Using
        Assert.True(Instrument.Dropped())

        Using New Instrument(m_Flash, "06085")
            Assert.True(Instrument.Detected())
            ' The sum matches only if every page reached the flash, the refused one included.
            Assert.Equal(sum, FormHost.Text("txtSumNow"))
        End Using
    End Sub

    <Fact>
    Public Sub StartThatCanNotWriteWritesNothingAndSaysWhy()
        Dim start As Integer
        Dim plugged As Instrument

        ' The instrument reports 05831, and the form must refuse with "Old version." before any
        ' flash file is created.
        Using Plug("05831")
            start = FormHost.LogLength()
            FormHost.Press("btnStart")
            Assert.True(FormHost.Logged(start, "Old version."))
            Assert.False(IO.File.Exists(m_Flash))
        End Using
        Assert.True(Instrument.Dropped())

        ' The instrument turns down a request as given, and the form must log a communication
        ' failure without writing the flash.
        Using Plug("06085", "EN,S, 1")
            start = FormHost.LogLength()
            FormHost.Press("btnStart")
            Assert.False(IO.File.Exists(m_Flash))
            Assert.True(FormHost.Logged(start, "Communication failure."))
        End Using
        Assert.True(Instrument.Dropped())

        ' Unplugged the moment before Start is pressed, before the scan has seen it go.
        plugged = Plug("06085")
        start = FormHost.LogLength()
        ' Unplugging and clicking happen in one call on the form's thread, which leaves the scan
        ' no chance to drop the instrument first.
        FormHost.OnControl("btnStart", Function(c)
                                           plugged.Dispose()
                                           DirectCast(c, Button).PerformClick()
                                           Return Nothing
                                       End Function)
        Assert.True(FormHost.Logged(start, "Communication failure."))
    End Sub

    <Fact>
    Public Sub CancelStopsTheTransferAndStartRunsAgain()
        Dim start As Integer

        Using Plug("06085")
            start = FormHost.LogLength()
            FormHost.Press("btnStart", Sub()
                                           ' Runs on its own thread while the transfer goes on:
                                           ' once the progress bar reaches 20, within 60 seconds,
                                           ' it presses btnAbort.
                                           FormHost.WaitFor(Function() FormHost.OnControl("pBar", Function(c) DirectCast(c, ProgressBar).Value) >= 20, 60)
                                           FormHost.Press("btnAbort")
                                       End Sub)
            Assert.True(FormHost.Logged(start, "Transmission canceled."))
            Assert.False(IO.File.Exists(m_Flash))
            ' Start shown again and the file box enabled mark the form as back at rest.
            Assert.True(FormHost.OnControl("btnStart", Function(c) c.Visible))
            Assert.True(Enabled("txtFilePath"))

            start = FormHost.LogLength()
            FormHost.Press("btnStart")
            Assert.True(FormHost.Logged(start, "Transmission complete."))
        End Using
    End Sub
End Class
