''' <summary>
''' Entity that posts a saved document to accounting, created by NTSIstanziaDll ("BEVEPNFA").
''' </summary>
Public Class CLEVEPNFA

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    Public LogError As Boolean = False
    Public LogFileName As String = ""

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, _
                                     ByVal strTabella As String, ByVal bRemoting As Boolean, _
                                     ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function ElaboraSingoloDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                                  ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strDatdoc As String, _
                                                  ByVal lNumEscomp As Integer, ByVal bModifica As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

End Class
