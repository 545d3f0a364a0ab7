' Writes text to one log file, filtered by the level set through Mode. Set Mode before Open: with
' NONE, Open, Write, WriteLine and Close all return early and never touch the file.
Namespace General

Public Class AppLog
    Private m_LogFileName As String
    Private m_LogFileMode As System.IO.FileMode
    Private m_FileStream As System.IO.FileStream
    Private m_StreamWriter As System.IO.StreamWriter
    Private m_LogMode As EnumLogMode

    Enum EnumLogMode
        NONE
        RELEASE
        DEBUG
    End Enum

    Public Property Mode() As EnumLogMode
        Get
            Return Me.m_LogMode
        End Get
        Set(ByVal Value As EnumLogMode)
            Me.m_LogMode = Value
        End Set
    End Property


    Public Sub Open(ByVal logFileName As String, ByVal logFileMode As Integer)

        If m_LogMode = EnumLogMode.NONE Then Exit Sub

        m_LogFileName = logFileName
        m_LogFileMode = logFileMode
        ' logFileMode is converted to a FileMode value.
        m_FileStream = New System.IO.FileStream(m_LogFileName, m_LogFileMode)
        m_StreamWriter = New System.IO.StreamWriter(m_FileStream, Text.Encoding.Default)
        m_StreamWriter.AutoFlush = True
    End Sub

    Public Sub Write(ByVal mode As EnumLogMode, ByVal logText As String)

        If m_LogMode = EnumLogMode.NONE Then Exit Sub
        ' A DEBUG message is dropped only when the log runs in RELEASE; a RELEASE message is
        ' written under both RELEASE and DEBUG.
        If mode = EnumLogMode.DEBUG And m_LogMode = EnumLogMode.RELEASE Then Exit Sub

        ' Every call locks on the same string literal, so concurrent writes do not interleave.
        SyncLock "AppLog"
            m_StreamWriter.Write(logText)
        End SyncLock

    End Sub

    Public Sub WriteLine(ByVal mode As EnumLogMode, ByVal logText As String)

        If m_LogMode = EnumLogMode.NONE Then Exit Sub
        If mode = EnumLogMode.DEBUG And m_LogMode = EnumLogMode.RELEASE Then Exit Sub

        SyncLock "AppLog"
            Try
                ' Each line is prefixed with the current date and time and a space; failed writes
                ' are ignored here, unlike in Write.
                m_StreamWriter.WriteLine(Now & " " & logText)
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub

    Public Sub Close()

        If m_LogMode = EnumLogMode.NONE Then Exit Sub

        ' Closing the writer also closes its FileStream.
        m_StreamWriter.Close()

    End Sub

End Class

End Namespace
