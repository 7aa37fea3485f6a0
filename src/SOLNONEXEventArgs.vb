''' <summary>
''' The NTSEventArgs of the SOLNONEX checks (raised in the same way; the host answers through
''' RetValue).
''' </summary>
Public Class SOLNONEXEventArgs
    Inherits NTSEventArgs

    Public Sub New(Optional ByVal strTipoEvento As String = "", Optional ByVal strMessage As String = "")
        MyBase.New(strTipoEvento, strMessage)
    End Sub
End Class
