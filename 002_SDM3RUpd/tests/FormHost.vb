''' <summary>
''' The one frmMain of the test run, shown on a thread of its own as the program shows its main
''' form, with its Load handler run in the test folder that holds the shipped ini. Every call goes
''' through the form's own thread.
''' </summary>
Public Class FormHost
    Public Shared ReadOnly Form As frmMain = Start()

    Private Shared Function Start() As frmMain
        Dim shown As New Threading.ManualResetEvent(False)
        Dim created As frmMain = Nothing
        Dim ui As New Threading.Thread(Sub()
                                           created = New frmMain()
                                           AddHandler created.Shown, Sub() shown.Set()
                                           Application.Run(created)
                                       End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        shown.WaitOne()
        Dim answerer As New Threading.Thread(AddressOf AnswerBoxes)
        answerer.IsBackground = True
        answerer.Start()
        Return created
    End Function

    ''' <summary>Calls one of frmMain's Private members by name.</summary>
    Public Shared Function Run(ByVal name As String, ParamArray args() As Object) As Object
        Dim member As Reflection.MethodInfo = GetType(frmMain).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return Form.Invoke(New Func(Of Object)(Function() member.Invoke(Form, args)))
    End Function

    ''' <summary>Reads or changes the named control on the form's thread.</summary>
    Public Shared Function OnControl(ByVal name As String, ByVal action As Func(Of Control, Object)) As Object
        Return Form.Invoke(New Func(Of Object)(Function() action(Form.Controls.Find(name, True)(0))))
    End Function

    Public Shared Function Text(ByVal name As String) As String
        Return OnControl(name, Function(c) c.Text)
    End Function

    ''' <summary>
    ''' Clicks the named button on the form's thread; duringRun, if given, runs on a thread of its
    ''' own meanwhile.
    ''' </summary>
    Public Shared Sub Press(ByVal button As String, Optional ByVal duringRun As Action = Nothing)
        If duringRun IsNot Nothing Then
            Dim other As New Threading.Thread(Sub() duringRun())
            other.IsBackground = True
            other.Start()
        End If
        OnControl(button, Function(c)
                              DirectCast(c, Button).PerformClick()
                              Return Nothing
                          End Function)
    End Sub

    ''' <summary>
    ''' Answers OK to every message box the form shows, as the user does, for the whole run.
    ''' </summary>
    Private Shared Sub AnswerBoxes()
        Dim box As Form
        Do
            For Each box In Application.OpenForms.Cast(Of Form).ToArray()
                If box IsNot Form AndAlso box.Modal Then
                    box.BeginInvoke(New Action(Sub() box.DialogResult = DialogResult.OK))
                End If
            Next
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>Waits up to the given seconds for the condition, and tells whether it came.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As DateTime = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > until Then
                Return False
            End If
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    Public Shared Function LogLength() As Integer
        Return Text("rxtLog").Length
    End Function

    ''' <summary>Waits for the text to be logged to the form's list after its first start characters.</summary>
    Public Shared Function Logged(ByVal start As Integer, ByVal logText As String) As Boolean
        Return WaitFor(Function() Text("rxtLog").Substring(start).Contains(logText), 10)
    End Function
End Class

<CollectionDefinition("frmMain", DisableParallelization:=True)>
Public Class FormCollection
    Implements ICollectionFixture(Of CheckSumBesideHost)
End Class

''' <summary>
''' The program starts CheckSum.exe from its own folder, which in a test run is the test host's:
''' the replacement is put there for the run.
''' </summary>
Public Class CheckSumBesideHost
    Implements IDisposable

    Private ReadOnly m_Path As String = IO.Path.Combine(Application.StartupPath, "CheckSum.exe")

    Public Sub New()
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CheckSum.exe"), m_Path, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(m_Path)
    End Sub
End Class
