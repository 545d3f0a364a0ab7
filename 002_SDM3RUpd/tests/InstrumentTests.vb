<Collection("frmMain")>
Public Class InstrumentTests
    <Fact>
    Public Sub AutoDetectReadsThePluggedInstrumentAndUnpluggingClearsIt()
        Dim flash As String = IO.Path.GetTempFileName()
        Dim start As Integer = FormHost.LogLength()
        IO.File.Delete(flash)

        Using New Instrument(flash, "06085")
            Assert.True(Instrument.Detected())
            Assert.Equal(Instrument.PORT, FormHost.Text("cmbCOM"))
            Assert.Equal("SDM-3R", FormHost.Text("txtModel"))
            Assert.Equal(Instrument.SERIAL_NO, FormHost.Text("txtSerialNo"))
            Assert.Equal("06085", FormHost.Text("txtPnoNow"))
            ' A blank 4 MB flash, all 0xFF, sums to 0x3FC00000.
            Assert.Equal("0000", FormHost.Text("txtSumNow"))
        End Using

        Assert.True(Instrument.Dropped())
        Assert.Equal("", FormHost.Text("txtModel"))
        Assert.Equal("", FormHost.Text("txtSumNow"))
        Assert.True(FormHost.Logged(start, Instrument.PORT & " SDM-3R disconnected."))
    End Sub
End Class
