''' <summary>
''' Commercial conditions of an article for a document: the input that the entity fills and the
''' price that CLELBMENU.CercaCondCommerciali finds.
''' </summary>
Public Class NTSCondCommerciali

    Public bCalcolaPrezzo As Boolean = False
    Public Input As New CondInput
    Public OutputPrezzo As New CondOutputPrezzo

    Public Class CondInput
        Public strDitta As String = ""
        Public strCodart As String = ""
        Public strUnmis As String = ""
        Public strUmp As String = ""
        Public nFase As Integer = 0
        Public nListino As Integer = 0
        Public strTipoval As String = ""
        Public bConspromo As Boolean = False
        Public dtDatdoc As Date
        Public dColli As Decimal = 0
        Public dQuant As Decimal = 0
        Public bConsideraPrezziUnmis As Boolean = False
        Public bPrezziPerUnmis As Boolean = False
    End Class

    Public Class CondOutputPrezzo
        Public dPrezzo As Decimal = 0
    End Class

End Class
