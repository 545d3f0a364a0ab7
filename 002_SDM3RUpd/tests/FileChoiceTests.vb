<Collection("frmMain")>
Public Class FileChoiceTests
    <Fact>
    Public Sub ChoosingAFirmwareFileFillsTheTargetPnoAndSumFromItsNameAndContents()
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "sdm3r-choice")).FullName
        Dim named As String = IO.Path.Combine(folder, "SDM3R_06090.mot")
        Dim unnamed As String = IO.Path.Combine(folder, "SDM3R_new.mot")
        Dim placed As String = IO.Path.Combine(Application.StartupPath, "CheckSum.exe")
        Dim sum As String = Firmware.Write(named, &HFFE00000UI, 1024)
        IO.File.Copy(named, unnamed, True)

        ' The program starts CheckSum.exe from its own folder, which here is the test host's.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CheckSum.exe"), placed, True)
        Try
            Firmware.Choose(named)
            Assert.Equal("06090", FormHost.Text("txtPnoNew"))
            Assert.Equal(sum, FormHost.Text("txtSumNew"))
            Assert.Contains("SDM3R_06090.mot selected.", FormHost.Text("rxtLog"))

            Firmware.Choose(unnamed)
            Assert.Equal("", FormHost.Text("txtPnoNew"))
            Assert.Equal("", FormHost.Text("txtSumNew"))
        Finally
            IO.File.Delete(placed)
        End Try
    End Sub
End Class
