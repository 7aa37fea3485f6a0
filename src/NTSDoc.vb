''' <summary>Key of a stock document: company, type, year, series and number.</summary>
Public Class NTSDoc
    Public strDitta As String
    Public strTipork As String
    Public nAnno As Integer
    Public strSerie As String
    Public lNumdoc As Integer

    Public Sub New(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer)
        Me.strDitta = strDitta
        Me.strTipork = strTipork
        Me.nAnno = nAnno
        Me.strSerie = strSerie
        Me.lNumdoc = lNumdoc
    End Sub
End Class
