Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports SytaVan.CLN__STD

''' <summary>
''' Groups the rows of a DataTable into another DataTable, like a SELECT ... WHERE ... GROUP BY:
'''   strCampi   "col, col AS alias, Sum(col) AS alias, Min(col), Max(col), Count(col), First(col), Last(col)"
'''   strFiltro  a DataTable.Select filter ("" keeps every current row)
'''   strGroupBy "col, col, ..." ("" for none)
''' With group-by columns: one row per distinct key, in the order the keys first appear. Without
''' group-by but with an aggregate: one row over all the filtered rows, also when the filter keeps
''' none (Sum, Min, Max give DBNull then, Count 0). Without group-by and without aggregates: one
''' row per filtered row. A plain column that is not a group-by column takes the value of the
''' first row of its group. Sum skips DBNull and gives DBNull when the group has no value; Count
''' counts the values that are not DBNull.
''' The destination table is emptied of rows and columns first, so it can be reused with other
''' fields; its rows come back accepted (Unchanged).
''' </summary>
Public Class CLEGROUPBY

    Private Class CampoGroupBy
        Public strFunzione As String = ""     ' "" for a plain column, else SUM MIN MAX COUNT FIRST LAST
        Public dtcOrig As DataColumn
        Public strNome As String = ""
    End Class

    Private Shared ReadOnly rgxCampo As New Regex("^(?:(?<fn>[A-Za-z]+)\s*\(\s*(?<col>[^()\s]+)\s*\)|(?<col>[^()\s]+))(?:\s+AS\s+(?<alias>[^\s]+))?$", RegexOptions.IgnoreCase)

#Region " Raggruppamenti "
    ''' <summary>Groups dttOrig into dttDest (see the class). An error is thrown as NTSException.</summary>
    Public Overridable Function NTSGroupBy(ByVal dttOrig As DataTable, ByRef dttDest As DataTable, ByVal strCampi As String, ByVal strFiltro As String, ByVal strGroupBy As String) As Boolean
        Try
            Raggruppa(dttOrig, dttDest, strCampi, strFiltro, strGroupBy)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", "", "", False))
        End Try
    End Function

    ''' <summary>Same grouping as NTSGroupBy; an error is thrown as SOLNONEXException.</summary>
    Public Overridable Function SOLNONEXGroupBy(ByVal dttOrig As DataTable, ByRef dttDest As DataTable, ByVal strCampi As String, ByVal strFiltro As String, ByVal strGroupBy As String) As Boolean
        Try
            Raggruppa(dttOrig, dttDest, strCampi, strFiltro, strGroupBy)
            Return True
        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, "", "", "", False))
        End Try
    End Function
#End Region

#Region " Implementazione "
    Private Sub Raggruppa(ByVal dttOrig As DataTable, ByRef dttDest As DataTable, ByVal strCampi As String, ByVal strFiltro As String, ByVal strGroupBy As String)
        If dttOrig Is Nothing Then Throw New ArgumentException("Tabella di origine del raggruppamento non indicata.")

        ' --- fields
        Dim lCampi As New List(Of CampoGroupBy)
        Dim bAggregati As Boolean = False
        For Each strElem As String In DividiElenco(strCampi)
            Dim m As Match = rgxCampo.Match(strElem)
            If Not m.Success Then Throw New ArgumentException("Campo di raggruppamento non riconosciuto: '" & strElem & "'.")
            Dim oCampo As New CampoGroupBy
            oCampo.strFunzione = m.Groups("fn").Value.ToUpperInvariant
            Select Case oCampo.strFunzione
                Case "", "SUM", "MIN", "MAX", "COUNT", "FIRST", "LAST"
                Case Else
                    Throw New ArgumentException("Funzione di aggregazione non gestita: '" & strElem & "'.")
            End Select
            If oCampo.strFunzione <> "" Then bAggregati = True
            oCampo.dtcOrig = ColonnaOrig(dttOrig, m.Groups("col").Value)
            oCampo.strNome = If(m.Groups("alias").Success, m.Groups("alias").Value, oCampo.dtcOrig.ColumnName)
            lCampi.Add(oCampo)
        Next
        If lCampi.Count = 0 Then Throw New ArgumentException("Nessun campo indicato per il raggruppamento.")

        ' --- group-by columns
        Dim lGroup As New List(Of DataColumn)
        For Each strElem As String In DividiElenco(strGroupBy)
            lGroup.Add(ColonnaOrig(dttOrig, strElem))
        Next

        ' --- destination: emptied of rows and columns
        If dttDest Is Nothing Then dttDest = New DataTable
        dttDest.Reset()
        For Each oCampo As CampoGroupBy In lCampi
            Dim strNome As String = oCampo.strNome
            Dim n As Integer = 1
            While dttDest.Columns.Contains(strNome)
                strNome = oCampo.strNome & n.ToString
                n += 1
            End While
            oCampo.strNome = strNome
            dttDest.Columns.Add(strNome, TipoRisultato(oCampo))
        Next

        ' --- filtered rows
        Dim dtrRighe() As DataRow = dttOrig.Select(If(strFiltro, ""))

        If lGroup.Count = 0 AndAlso Not bAggregati Then
            ' plain projection
            For Each dtrOrig As DataRow In dtrRighe
                Dim dtrNew As DataRow = dttDest.NewRow
                For Each oCampo As CampoGroupBy In lCampi
                    dtrNew(oCampo.strNome) = dtrOrig(oCampo.dtcOrig)
                Next
                dttDest.Rows.Add(dtrNew)
            Next
            dttDest.AcceptChanges()
            Exit Sub
        End If

        ' --- groups, in the order their keys first appear
        Dim lGruppi As New List(Of List(Of DataRow))
        If lGroup.Count = 0 Then
            lGruppi.Add(New List(Of DataRow)(dtrRighe))
        Else
            Dim dicGruppi As New Dictionary(Of String, List(Of DataRow))
            For Each dtrOrig As DataRow In dtrRighe
                Dim strChiave As String = Chiave(dtrOrig, lGroup, dttOrig)
                Dim lRighe As List(Of DataRow) = Nothing
                If Not dicGruppi.TryGetValue(strChiave, lRighe) Then
                    lRighe = New List(Of DataRow)
                    dicGruppi.Add(strChiave, lRighe)
                    lGruppi.Add(lRighe)
                End If
                lRighe.Add(dtrOrig)
            Next
        End If

        For Each lRighe As List(Of DataRow) In lGruppi
            Dim dtrNew As DataRow = dttDest.NewRow
            For Each oCampo As CampoGroupBy In lCampi
                dtrNew(oCampo.strNome) = Aggrega(oCampo, lRighe, dttOrig)
            Next
            dttDest.Rows.Add(dtrNew)
        Next
        dttDest.AcceptChanges()
    End Sub

    ' Splits "a, Sum(b) AS c" at the commas outside parentheses; empty items are dropped.
    Private Shared Function DividiElenco(ByVal strElenco As String) As List(Of String)
        Dim lRis As New List(Of String)
        If strElenco Is Nothing Then Return lRis
        Dim nLivello As Integer = 0
        Dim nInizio As Integer = 0
        For i As Integer = 0 To strElenco.Length
            If i = strElenco.Length OrElse (strElenco(i) = ","c AndAlso nLivello = 0) Then
                Dim strElem As String = strElenco.Substring(nInizio, i - nInizio).Trim
                If strElem <> "" Then lRis.Add(strElem)
                nInizio = i + 1
            ElseIf strElenco(i) = "("c Then
                nLivello += 1
            ElseIf strElenco(i) = ")"c Then
                nLivello -= 1
            End If
        Next
        Return lRis
    End Function

    Private Shared Function ColonnaOrig(ByVal dttOrig As DataTable, ByVal strNome As String) As DataColumn
        Dim strCol As String = strNome.Trim.Trim("["c, "]"c)
        If Not dttOrig.Columns.Contains(strCol) Then
            Throw New ArgumentException("La colonna '" & strCol & "' non esiste nella tabella '" & dttOrig.TableName & "'.")
        End If
        Return dttOrig.Columns(strCol)
    End Function

    Private Shared Function TipoRisultato(ByVal oCampo As CampoGroupBy) As Type
        Dim tipo As Type = oCampo.dtcOrig.DataType
        Select Case oCampo.strFunzione
            Case "COUNT"
                Return GetType(Integer)
            Case "SUM"
                If tipo Is GetType(Decimal) Then Return GetType(Decimal)
                If tipo Is GetType(Double) OrElse tipo Is GetType(Single) Then Return GetType(Double)
                If tipo Is GetType(Byte) OrElse tipo Is GetType(SByte) OrElse tipo Is GetType(Short) OrElse tipo Is GetType(UShort) OrElse
                   tipo Is GetType(Integer) OrElse tipo Is GetType(UInteger) OrElse tipo Is GetType(Long) Then Return GetType(Long)
                Throw New ArgumentException("Sum non applicabile alla colonna '" & oCampo.dtcOrig.ColumnName & "' di tipo " & tipo.Name & ".")
            Case Else
                Return tipo
        End Select
    End Function

    ' Key of the group-by values of a row: text compared as the source table compares it
    ' (case-insensitive unless CaseSensitive is set).
    Private Shared Function Chiave(ByVal dtrOrig As DataRow, ByVal lGroup As List(Of DataColumn), ByVal dttOrig As DataTable) As String
        Dim sb As New System.Text.StringBuilder
        For Each dtc As DataColumn In lGroup
            Dim oVal As Object = dtrOrig(dtc)
            If TypeOf oVal Is DBNull Then
                sb.Append("N")
            ElseIf TypeOf oVal Is Decimal Then
                ' 1,5 and 1,500 are the same key
                sb.Append("V").Append(DirectCast(oVal, Decimal).ToString("G29", CultureInfo.InvariantCulture))
            ElseIf TypeOf oVal Is String Then
                sb.Append("S").Append(If(dttOrig.CaseSensitive, DirectCast(oVal, String), DirectCast(oVal, String).ToUpper(dttOrig.Locale)))
            Else
                sb.Append("V").Append(Convert.ToString(oVal, CultureInfo.InvariantCulture))
            End If
            sb.Append(ChrW(1))
        Next
        Return sb.ToString
    End Function

    Private Shared Function Aggrega(ByVal oCampo As CampoGroupBy, ByVal lRighe As List(Of DataRow), ByVal dttOrig As DataTable) As Object
        Select Case oCampo.strFunzione
            Case "", "FIRST"
                If lRighe.Count = 0 Then Return DBNull.Value
                Return lRighe(0)(oCampo.dtcOrig)

            Case "LAST"
                If lRighe.Count = 0 Then Return DBNull.Value
                Return lRighe(lRighe.Count - 1)(oCampo.dtcOrig)

            Case "COUNT"
                Dim nConta As Integer = 0
                For Each dtr As DataRow In lRighe
                    If Not TypeOf dtr(oCampo.dtcOrig) Is DBNull Then nConta += 1
                Next
                Return nConta

            Case "SUM"
                Dim bValori As Boolean = False
                Dim tipo As Type = TipoRisultato(oCampo)
                Dim dSomma As Decimal = 0D
                Dim dblSomma As Double = 0
                Dim lSomma As Long = 0
                For Each dtr As DataRow In lRighe
                    Dim oVal As Object = dtr(oCampo.dtcOrig)
                    If TypeOf oVal Is DBNull Then Continue For
                    bValori = True
                    If tipo Is GetType(Decimal) Then
                        dSomma += Convert.ToDecimal(oVal)
                    ElseIf tipo Is GetType(Double) Then
                        dblSomma += Convert.ToDouble(oVal)
                    Else
                        lSomma += Convert.ToInt64(oVal)
                    End If
                Next
                If Not bValori Then Return DBNull.Value
                If tipo Is GetType(Decimal) Then Return dSomma
                If tipo Is GetType(Double) Then Return dblSomma
                Return lSomma

            Case Else ' MIN, MAX
                Dim oRis As Object = DBNull.Value
                Dim bMax As Boolean = (oCampo.strFunzione = "MAX")
                For Each dtr As DataRow In lRighe
                    Dim oVal As Object = dtr(oCampo.dtcOrig)
                    If TypeOf oVal Is DBNull Then Continue For
                    If TypeOf oRis Is DBNull Then
                        oRis = oVal
                    Else
                        Dim nCfr As Integer
                        If TypeOf oVal Is String Then
                            nCfr = String.Compare(DirectCast(oVal, String), DirectCast(oRis, String), Not dttOrig.CaseSensitive, dttOrig.Locale)
                        Else
                            nCfr = DirectCast(oVal, IComparable).CompareTo(oRis)
                        End If
                        If (bMax AndAlso nCfr > 0) OrElse (Not bMax AndAlso nCfr < 0) Then oRis = oVal
                    End If
                Next
                Return oRis
        End Select
    End Function
#End Region

End Class
