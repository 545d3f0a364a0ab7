''' <summary>Firmware files of the tests' own, and what the program is given of them.</summary>
Public Module Firmware
    ''' <summary>
    ''' Writes a .mot file of S3 records holding length bytes (a multiple of 128) from address top,
    ''' byte i being (i * 7) Mod 251, and returns the 16-bit sum of the 4 MB flash image
    ''' 0xFFC00000-0xFFFFFFFF that holds it, every other byte 0xFF, as four hex digits.
    ''' </summary>
    Public Function Write(ByVal path As String, ByVal top As UInteger, ByVal length As Integer) As String
        Dim lines As New List(Of String)
        Dim sum As Long = &HFFL * (&H400000 - length)
        Dim record As List(Of Byte)
        Dim address As UInteger
        Dim offset As Integer
        Dim i As Integer

        For offset = 0 To length - 1 Step 128
            address = top + CUInt(offset)
            record = New List(Of Byte) From {CByte(4 + 128 + 1), CByte(address >> 24), CByte((address >> 16) And &HFF), CByte((address >> 8) And &HFF), CByte(address And &HFF)}
            For i = offset To offset + 127
                record.Add(CByte((i * 7) Mod 251))
                sum = sum + record(record.Count - 1)
            Next
            record.Add(CByte(Not record.Sum(Function(b) CInt(b)) And &HFF))
            lines.Add("S3" & String.Concat(record.Select(Function(b) b.ToString("X2"))))
        Next
        IO.File.WriteAllLines(path, lines)
        Return (sum And &HFFFF).ToString("X4")
    End Function

    ''' <summary>Puts the path in the Firmware File box and leaves it, as the user does.</summary>
    Public Sub Choose(ByVal path As String)
        FormHost.OnControl("txtFilePath", Function(c)
                                              c.Text = path
                                              Return Nothing
                                          End Function)
        FormHost.Run("txtFilePath_Validated", Nothing, EventArgs.Empty)
    End Sub
End Module
