''' <summary>
''' The one frmMain of the test run, shown on a thread of its own as the program shows its main
''' form, with its Load handler run in the test folder that holds the shipped ini. Each call goes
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
        Return created
    End Function

    ''' <summary>Calls one of frmMain's Private members by name.</summary>
    Public Shared Function Run(ByVal name As String, ParamArray args() As Object) As Object
        Dim member As Reflection.MethodInfo = GetType(frmMain).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return Form.Invoke(New Func(Of Object)(Function() member.Invoke(Form, args)))
    End Function

    ''' <summary>The Text of the named control, read on the form's thread.</summary>
    Public Shared Function Text(ByVal name As String) As String
        Return Form.Invoke(New Func(Of Object)(Function() Form.Controls.Find(name, True)(0).Text))
    End Function
End Class

<CollectionDefinition("frmMain", DisableParallelization:=True)>
Public Class FormCollection
End Class
