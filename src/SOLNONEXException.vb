''' <summary>Error of the SOLNONEX checks (an NTSException, so it is handled the same way).</summary>
Public Class SOLNONEXException
    Inherits NTSException

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class
