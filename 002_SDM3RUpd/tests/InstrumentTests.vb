<Collection("frmMain")>
Public Class InstrumentTests
    <Fact>
    Public Sub AutoDetectReadsThePluggedInstrumentAndUnpluggingClearsIt()
        Dim flash As String = IO.Path.GetTempFileName()
        Dim start As Integer = FormHost.LogLength()
        ' The temp name is deleted so that no flash file exists when the instrument starts, which
        ' gives the blank flash whose sum is checked below.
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

        ' Ending the Using closes the instrument's input, and the form must then empty cmbCOM
        ' within 20 seconds.
        Assert.True(Instrument.Dropped())
        Assert.Equal("", FormHost.Text("txtModel"))
        Assert.Equal("", FormHost.Text("txtSumNow"))
        Assert.True(FormHost.Logged(start, Instrument.PORT & " SDM-3R disconnected."))
    End Sub

    <Fact>
    Public Sub ManualChoiceKeepsTheListedPortsAndTakesTheChoiceOfAPortThatIsGone()
        Dim flash As String = IO.Path.GetTempFileName()
        Dim start As Integer = FormHost.LogLength()
        Dim listed As Integer
        Dim plugged As Instrument
        IO.File.Delete(flash)

        ' Auto-detect is turned back on in Finally, because later tests that share this form rely
        ' on it.
        AutoDetect(False)
        Try
            ' Every serial port of the machine is listed, not only instruments, and stays so.
            FormHost.Run("cmbCOM_DropDown", Nothing, EventArgs.Empty)
            listed = PortCount()
            Assert.NotEqual(0, listed)
            ' Three seconds gives a scan time to run, and an unchanged count with no disconnect
            ' line shows that it left the list alone.
            Threading.Thread.Sleep(3000)
            Assert.Equal(listed, PortCount())
            Assert.DoesNotContain("disconnected", FormHost.Text("rxtLog").Substring(start))

            plugged = New Instrument(flash, "06085")
            FormHost.Run("cmbCOM_DropDown", Nothing, EventArgs.Empty)
            ' Unplugging and selecting happen in one call on the form's thread, so the selection
            ' handler meets a port that is already gone.
            FormHost.OnControl("cmbCOM", Function(c)
                                             plugged.Dispose()
                                             DirectCast(c, ComboBox).SelectedItem = Instrument.PORT
                                             Return Nothing
                                         End Function)
            Assert.Equal(Cursors.Default, FormHost.OnControl("cmbCOM", Function(c) c.FindForm().Cursor))
        Finally
            AutoDetect(True)
        End Try
    End Sub

    Private Shared Sub AutoDetect(ByVal checked As Boolean)
        FormHost.OnControl("chkAutoDetect", Function(c)
                                                DirectCast(c, CheckBox).Checked = checked
                                                Return Nothing
                                            End Function)
    End Sub

    Private Shared Function PortCount() As Integer
        Return FormHost.OnControl("cmbCOM", Function(c) DirectCast(c, ComboBox).Items.Count)
    End Function
End Class
