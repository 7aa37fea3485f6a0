''' <summary>
''' Commercial conditions of an article for a document: the input that the entity fills and the
''' price and discounts that CLELBMENU.CercaCondCommerciali finds.
''' </summary>
Public Class NTSCondCommerciali

    Public bCalcolaPrezzo As Boolean = False
    Public Input As New CondInput
    Public OutputPrezzo As New CondOutputPrezzo
    Public OutputSconti As New CondOutputSconti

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
        ''' <summary>The customer and its discount class, and the article's discount class.</summary>
        Public lConto As Integer = 0
        Public nClscan As Integer = 0
        Public nClascon As Integer = 0
    End Class

    Public Class CondOutputPrezzo
        Public dPrezzo As Decimal = 0
    End Class

    ''' <summary>The row discounts 1 to 6 (dSconti(0) to dSconti(5)) that the conditions give.</summary>
    Public Class CondOutputSconti
        Public dSconti(5) As Decimal
    End Class

End Class
