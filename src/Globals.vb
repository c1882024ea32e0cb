' The program's stored options, kept in My.Settings.
Module Globals

    ''' <summary>
    ''' Both properties pass straight through to My.Settings, so the module keeps no state of its
    ''' own and each read returns the latest write.
    ''' </summary>
    Public Property My_ErrorLog() As Boolean
        Get
            Return My.Settings.ErrorLog
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ErrorLog = value
        End Set
    End Property

    Public Property My_ErrorLogFolder() As String
        Get
            Return My.Settings.ErrorLogFolder
        End Get
        Set(ByVal value As String)
            My.Settings.ErrorLogFolder = value
        End Set
    End Property
End Module
