Imports Microsoft.Data.Sqlite

''' <summary>
''' Base data layer: the services every document data layer shares (code-table look-ups, options,
''' currency decimals and conversions). The entity reaches it through ocldBase / oCldDocu, and
''' CLDVEBOLL inherits it.
''' </summary>
Public Class CLD__BASE

    Public oApp As CLE__APP
    ''' <summary>The transaction of a save in progress: Esegui and OpenRecordset run inside it.</summary>
    Protected oTrans As SqliteTransaction = Nothing

#Region " Init "
    ''' <summary>Hands the data layer the application object (oCldBoll.Init(oApp)).</summary>
    Public Overridable Sub Init(ByRef oApp As CLE__APP)
        Me.oApp = oApp
    End Sub
#End Region

#Region " Accesso ai dati "
    ''' <summary>Opens a connection to the database file of oApp.</summary>
    Protected Overridable Function ApriConnessione() As SqliteConnection
        Dim dbConn As New SqliteConnection("Data Source=" & oApp.strDbFile)
        dbConn.Open()
        Return dbConn
    End Function

    Private Function CreaComando(ByVal dbConn As SqliteConnection, ByVal strSQL As String, ByVal aValori() As Object) As SqliteCommand
        Dim dbCmd As SqliteCommand = dbConn.CreateCommand()
        dbCmd.CommandText = strSQL
        dbCmd.Transaction = oTrans
        For i As Integer = 0 To aValori.Length - 1
            dbCmd.Parameters.AddWithValue("@p" & i.ToString, If(aValori(i) Is Nothing, DBNull.Value, aValori(i)))
        Next
        Return dbCmd
    End Function

    ''' <summary>
    ''' Runs a query whose values are the parameters @p0, @p1, ... and returns its rows, with the
    ''' .NET type that each column's declared type means: INTEGER Integer, DECIMAL Decimal,
    ''' DATETIME Date, TEXT String (an expression column gets the type of its values).
    ''' </summary>
    Public Overridable Function OpenRecordset(ByVal strSQL As String, ParamArray aValori() As Object) As DataTable
        Dim dttOut As New DataTable
        Dim dbConn As SqliteConnection = If(oTrans Is Nothing, ApriConnessione(), oTrans.Connection)
        Try
            Using dbCmd As SqliteCommand = CreaComando(dbConn, strSQL, aValori)
                Using dbRead As SqliteDataReader = dbCmd.ExecuteReader()
                    For i As Integer = 0 To dbRead.FieldCount - 1
                        dttOut.Columns.Add(dbRead.GetName(i), TipoColonna(dbRead.GetDataTypeName(i), dbRead.GetFieldType(i)))
                    Next
                    While dbRead.Read()
                        Dim dtrNew As DataRow = dttOut.NewRow()
                        For i As Integer = 0 To dbRead.FieldCount - 1
                            If Not dbRead.IsDBNull(i) Then dtrNew(i) = ConvValore(dbRead.GetValue(i), dttOut.Columns(i).DataType)
                        Next
                        dttOut.Rows.Add(dtrNew)
                    End While
                End Using
            End Using
        Finally
            If oTrans Is Nothing Then dbConn.Dispose()
        End Try
        dttOut.AcceptChanges()
        Return dttOut
    End Function

    ''' <summary>Runs a statement whose values are the parameters @p0, @p1, ...; returns the rows it touched.</summary>
    Public Overridable Function Esegui(ByVal strSQL As String, ParamArray aValori() As Object) As Integer
        Dim dbConn As SqliteConnection = If(oTrans Is Nothing, ApriConnessione(), oTrans.Connection)
        Try
            Using dbCmd As SqliteCommand = CreaComando(dbConn, strSQL, aValori)
                Return dbCmd.ExecuteNonQuery()
            End Using
        Finally
            If oTrans Is Nothing Then dbConn.Dispose()
        End Try
    End Function

    ''' <summary>Starts the transaction that the following statements run in.</summary>
    Public Overridable Sub IniziaTransazione()
        oTrans = ApriConnessione().BeginTransaction()
    End Sub

    ''' <summary>Commits (bConferma) or rolls back the transaction in progress and closes it.</summary>
    Public Overridable Sub ChiudiTransazione(ByVal bConferma As Boolean)
        If oTrans Is Nothing Then Return
        Dim dbConn As SqliteConnection = oTrans.Connection
        Try
            If bConferma Then oTrans.Commit() Else oTrans.Rollback()
        Finally
            oTrans.Dispose()
            oTrans = Nothing
            dbConn.Dispose()
        End Try
    End Sub

    Private Shared Function TipoColonna(ByVal strTipoDichiarato As String, ByVal tpValore As Type) As Type
        Select Case strTipoDichiarato.ToUpperInvariant()
            Case "INTEGER" : Return GetType(Integer)
            Case "DECIMAL" : Return GetType(Decimal)
            Case "DATETIME" : Return GetType(Date)
            Case "TEXT" : Return GetType(String)
        End Select
        If tpValore Is GetType(Long) Then Return GetType(Integer)
        If tpValore Is GetType(Double) Then Return GetType(Decimal)
        Return GetType(String)
    End Function

    Private Shared Function ConvValore(ByVal oValore As Object, ByVal tpColonna As Type) As Object
        If tpColonna Is GetType(Date) Then
            If TypeOf oValore Is String Then Return Date.Parse(CStr(oValore), Globalization.CultureInfo.InvariantCulture)
        End If
        Return Convert.ChangeType(oValore, tpColonna, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' SQL of the stock movements of company @p0 in the warehouse placeholder strMagaz, narrowed by
    ''' strFiltro (" AND ..."): the columns strColonne (each followed by ", "), then lp_quant, the
    ''' quantity signed by the tb_esist (+1 load, -1 unload, 0 none) of the causale; a movement's
    ''' second warehouse (mm_magaz2) counts with its second causale.
    ''' </summary>
    Friend Shared Function SqlMovimentiEsist(ByVal strColonne As String, ByVal strMagaz As String, ByVal strFiltro As String) As String
        Return "SELECT " & strColonne & "mm_quant * tb_esist AS lp_quant FROM movmag JOIN tabcaum ON tb_codcaum = mm_causale" &
               " WHERE codditt = @p0 AND mm_magaz = " & strMagaz & strFiltro &
               " UNION ALL SELECT " & strColonne & "mm_quant * tb_esist FROM movmag JOIN tabcaum ON tb_codcaum = mm_causale2" &
               " WHERE codditt = @p0 AND mm_magaz2 = " & strMagaz & strFiltro
    End Function
#End Region

#Region " Code tables "
    ''' <summary>
    ''' Looks strCodice up in the code table named strTabella ("ANAGRA", "TABCAUM", "ARTICO",
    ''' "TABPEVE", ...) of company strDitta. strTipoCodice: "N" numeric code, "S" text code.
    ''' Returns True when the code exists; its row(s) come back in dttOut (a new table each call:
    ''' callers reuse one variable for different tables, or pass Nothing to test existence only)
    ''' and the description in strDescr. strOpz1..3: every caller passes "" or omits them.
    ''' </summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, ByVal strTipoCodice As String,
                                            Optional ByRef strDescr As String = "", Optional ByRef dttOut As DataTable = Nothing,
                                            Optional ByVal strOpz1 As String = "", Optional ByVal strOpz2 As String = "", Optional ByVal strOpz3 As String = "") As Boolean
        ' The table is the one named (ANAGRACF: the customers and suppliers of ANAGRA; a short
        ' name such as CAUM: TABCAUM); the code is its primary-key column other than codditt
        ' (codditt itself when the company is the code, as in ANADITAC; the first other column
        ' when it has none), and the company filter applies when the table has codditt. The
        ' description is its first "des" column.
        Dim strNomeTab As String = If(strTabella.ToUpper = "ANAGRACF", "ANAGRA", strTabella.ToUpper)
        Dim dttColonne As DataTable = OpenRecordset("SELECT name, pk FROM pragma_table_info(@p0) ORDER BY cid", strNomeTab.ToLower)
        If dttColonne.Rows.Count = 0 Then
            strNomeTab = "TAB" & strNomeTab
            dttColonne = OpenRecordset("SELECT name, pk FROM pragma_table_info(@p0) ORDER BY cid", strNomeTab.ToLower)
        End If

        Dim strChiave As String = ""
        Dim strPrimaColonna As String = ""
        Dim strCampoDescr As String = ""
        Dim bDitta As Boolean = False
        For Each dtrCol As DataRow In dttColonne.Rows
            Dim strCol As String = dtrCol("name").ToString
            If strCol = "codditt" Then bDitta = True
            If strPrimaColonna = "" And strCol <> "codditt" Then strPrimaColonna = strCol
            If CInt(dtrCol("pk")) > 0 And (strChiave = "" Or strChiave = "codditt") Then strChiave = strCol
            If strCampoDescr = "" And strCol.Contains("_des") Then strCampoDescr = strCol
        Next
        If strChiave = "" Then strChiave = strPrimaColonna

        Dim strSQL As String = "SELECT * FROM " & strNomeTab.ToLower & " WHERE " & strChiave & " = @p0"
        If bDitta And strChiave <> "codditt" Then strSQL &= " AND codditt = @p1"
        If strTabella.ToUpper = "ANAGRACF" Then strSQL &= " AND an_tipo IN ('C', 'F')"
        Dim oCodice As Object = If(strTipoCodice = "N", CObj(CLN__STD.NTSCInt(strCodice)), CObj(strCodice))

        dttOut = OpenRecordset(strSQL, oCodice, strDitta)
        dttOut.TableName = strNomeTab
        strDescr = ""
        If dttOut.Rows.Count = 0 Then Return False
        If strCampoDescr <> "" Then strDescr = CLN__STD.NTSCStr(dttOut.Rows(0)(strCampoDescr))
        Return True
    End Function

    ''' <summary>Tells whether the barcode and the customer/supplier article-code tables are empty.</summary>
    Public Overridable Sub CheckBarcodeCodarfo(ByVal strDitta As String, ByRef bTableBarcodeEmpty As Boolean, ByRef bTableCodarfoEmpty As Boolean)
        bTableBarcodeEmpty = OpenRecordset("SELECT 1 FROM barcode WHERE codditt = @p0 LIMIT 1", strDitta).Rows.Count = 0
        bTableCodarfoEmpty = OpenRecordset("SELECT 1 FROM codarfo WHERE codditt = @p0 LIMIT 1", strDitta).Rows.Count = 0
    End Sub

    ''' <summary>
    ''' Accounting year (escomp) that covers dtData: lEscomp gets 0 when none does; dttSerie
    ''' (callers pass Nothing or an empty variable) gets its rows.
    ''' </summary>
    Public Overridable Sub EscompFromDate(ByVal strDitta As String, ByVal dtData As Date, ByRef lEscomp As Integer, ByRef dttSerie As DataTable)
        dttSerie = OpenRecordset("SELECT * FROM tabesco WHERE codditt = @p0 AND tb_dtineser <= @p1 AND tb_dtfieser >= @p1", strDitta, dtData.Date)
        lEscomp = If(dttSerie.Rows.Count = 0, 0, CLN__STD.NTSCInt(dttSerie.Rows(0)("tb_codesco")))
    End Sub
#End Region

#Region " Options "
    ''' <summary>
    ''' Reads option strProgramma/strSezione/strSottoSezione/strNome and returns its text, or
    ''' strDefault when it is not set. strTipoDoc " " = no document-type qualifier;
    ''' strDefaultGlobale is, at every call site, the same value as strDefault.
    ''' </summary>
    Public Overridable Function GetSettingBus(ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottoSezione As String, ByVal strNome As String,
                                              ByVal strDefault As String, Optional ByVal strTipoDoc As String = " ", Optional ByVal strDefaultGlobale As String = "") As String
        ' Options of every company are the REGISTRO rows with codditt ' '. Without a document type
        ' (" " or ".") a missing option gives strDefault; with one, strDefaultGlobale.
        Dim bPerTipo As Boolean = strTipoDoc.Trim <> "" And strTipoDoc <> "."
        Dim dttOpz As DataTable = OpenRecordset("SELECT rg_valore FROM registro WHERE codditt = ' ' AND rg_programma = @p0 AND rg_sezione = @p1" &
                                                " AND rg_sottosez = @p2 AND rg_nome = @p3 AND rg_tipodoc = @p4",
                                                strProgramma, strSezione, strSottoSezione, strNome, If(bPerTipo, strTipoDoc, " "))
        If dttOpz.Rows.Count = 0 Then Return If(bPerTipo, strDefaultGlobale, strDefault)
        Return CLN__STD.NTSCStr(dttOpz.Rows(0)("rg_valore"))
    End Function
#End Region

#Region " Currencies "
    ''' <summary>Decimals of amounts in currency nValuta (0 = account currency).</summary>
    Public Overridable Function TrovaNdec(ByVal nValuta As Integer) As Integer
        ' A currency missing from TABVALU takes the decimals of the account currency (code 0).
        Dim dttValu As DataTable = OpenRecordset("SELECT tb_ndec FROM tabvalu WHERE tb_codvalu IN (@p0, 0) ORDER BY tb_codvalu DESC", nValuta)
        If dttValu.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCInt(dttValu.Rows(0)("tb_ndec"))
    End Function

    ''' <summary>Decimals of unit prices in currency nValuta (0 = account currency).</summary>
    Public Overridable Function TrovaNdecSuPrzUn(ByVal nValuta As Integer) As Integer
        Dim dttValu As DataTable = OpenRecordset("SELECT tb_ndecpu FROM tabvalu WHERE tb_codvalu IN (@p0, 0) ORDER BY tb_codvalu DESC", nValuta)
        If dttValu.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCInt(dttValu.Rows(0)("tb_ndecpu"))
    End Function

    ''' <summary>
    ''' Converts dImporto from the account currency into currency nValuta at dCambio on dtData
    ''' (mma_prezzo -> mma_prezval). bArrotonda: every caller passes True. bOpz: every caller
    ''' passes False or omits it.
    ''' </summary>
    Public Overridable Function ConvImpEur(ByVal bArrotonda As Boolean, ByVal dImporto As Decimal, ByVal nValuta As Integer, ByVal dtData As Date,
                                           ByVal dCambio As Decimal, Optional ByVal bOpz As Boolean = False) As Decimal
        ' dCambio is the units of currency nValuta worth one unit of the account currency.
        If nValuta = 0 Then Return dImporto
        Dim dImpValuta As Decimal = dImporto * dCambio
        If bArrotonda Then dImpValuta = CLN__STD.ArrDbl(dImpValuta, TrovaNdecSuPrzUn(nValuta))
        Return dImpValuta
    End Function

    ''' <summary>
    ''' Converts dImporto from currency nValuta into the account currency at dCambio on dtData
    ''' (mm_prezvalc -> price). bArrotonda: every caller passes True; bOpz: every caller passes False.
    ''' </summary>
    Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bArrotonda As Boolean, ByVal dImporto As Decimal, ByVal nValuta As Integer,
                                              ByVal dtData As Date, ByVal dCambio As Decimal, ByVal bOpz As Boolean) As Decimal
        If nValuta = 0 Or dCambio = 0 Then Return dImporto
        Dim dImpConto As Decimal = dImporto / dCambio
        If bArrotonda Then dImpConto = CLN__STD.ArrDbl(dImpConto, TrovaNdecSuPrzUn(0))
        Return dImpConto
    End Function
#End Region

End Class
