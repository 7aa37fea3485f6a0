''' <summary>Error of an entity, carrying the text built by CLN__STD.GestError.</summary>
Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class
