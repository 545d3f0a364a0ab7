''' <summary>
''' Checks that choosing a firmware file whose name holds a number fills txtPnoNew with that number
''' and txtSumNew with the file's sum, and that the same contents under a name without a number
''' leave both boxes empty.
''' </summary>
<Collection("frmMain")>
Public Class FileChoiceTests
    <Fact>
    Public Sub ChoosingAFirmwareFileFillsTheTargetPnoAndSumFromItsNameAndContents()
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "sdm3r-choice")).FullName
        Dim named As String = IO.Path.Combine(folder, "SDM3R_06090.mot")
        Dim unnamed As String = IO.Path.Combine(folder, "SDM3R_new.mot")
        Dim sum As String = Firmware.Write(named, &HFFE00000UI, 1024)
        ' Taken first so that Logged searches only the text logged after it.
        Dim start As Integer = FormHost.LogLength()
        IO.File.Copy(named, unnamed, True)

        Firmware.Choose(named)
        Assert.Equal("06090", FormHost.Text("txtPnoNew"))
        Assert.Equal(sum, FormHost.Text("txtSumNew"))
        Assert.True(FormHost.Logged(start, "SDM3R_06090.mot selected."))

        Firmware.Choose(unnamed)
        Assert.Equal("", FormHost.Text("txtPnoNew"))
        Assert.Equal("", FormHost.Text("txtSumNew"))
    End Sub
End Class
