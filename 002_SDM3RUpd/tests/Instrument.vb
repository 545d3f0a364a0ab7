''' <summary>
''' The SDM-3R stand-in, plugged in for a test: started on the default port with its flash in a
''' file of the test's, unplugged (its standard input closed) when disposed; refuse, if given, is
''' its SDM3R_REFUSE, "<request start> <times>".
''' </summary>
Public Class Instrument
    Implements IDisposable

    Public Const PORT As String = "/dev/ttyUSB0"
    Public Const SERIAL_NO As String = "T35T0001"
    Private ReadOnly m_Process As Process

    Public Sub New(ByVal flashFile As String, ByVal pNo As String, Optional ByVal refuse As String = Nothing)
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SDM3R.exe") & """ """ & flashFile & """ " & SERIAL_NO & " " & pNo)
        start.UseShellExecute = False
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        If refuse IsNot Nothing Then
            start.EnvironmentVariables("SDM3R_REFUSE") = refuse
        End If
        m_Process = Process.Start(start)
        ' Its first line tells that the port is linked and registered.
        m_Process.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Process.StandardInput.Close()
        m_Process.WaitForExit()
    End Sub

    ''' <summary>Waits until the form has read the instrument on its own, as auto-detect does.</summary>
    Public Shared Function Detected() As Boolean
        Return FormHost.WaitFor(Function() FormHost.Text("txtSumNow") <> "", 20)
    End Function

    ''' <summary>Waits until the form has dropped the unplugged instrument.</summary>
    Public Shared Function Dropped() As Boolean
        Return FormHost.WaitFor(Function() FormHost.OnControl("cmbCOM", Function(c) DirectCast(c, ComboBox).Items.Count) = 0, 20)
    End Function
End Class
