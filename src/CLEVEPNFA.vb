Imports SytaVan.CLN__STD

''' <summary>
''' Entity that posts a saved document to accounting, created by NTSIstanziaDll ("BEVEPNFA").
''' A document becomes one registration in the journal (PRINOT) dated as the document: the
''' customer's (supplier's) account for the document total, the accounts of the rows'
''' counterparts for their amounts and the VAT account for the tax of each VAT code. The
''' registration is written back on the document (tm_datregef, tm_numregef, tm_flcont "S").
''' What stops a posting is written to the log file LogFileName, and LogError tells so.
''' </summary>
Public Class CLEVEPNFA

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    Public LogError As Boolean = False
    Public LogFileName As String = ""

    Private oApp As CLE__APP
    Private ocldBase As CLD__BASE

#Region " Init "
    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, _
                                     ByVal strTabella As String, ByVal bRemoting As Boolean, _
                                     ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Try
            oApp = App
            ocldBase = New CLD__BASE
            ocldBase.Init(oApp)
            LogFileName = System.IO.Path.Combine(oApp.NetDir, "BEVEPNFA.log")
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Dim e As New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False))
            RaiseEvent RemoteEvent(Me, e)
        End Try
    End Function
#End Region

#Region " Contabilizzazione "
    ''' <summary>
    ''' Posts document strTipork/nAnno/strSerie/lNumdoc of strDitta, dated strDatdoc, in accounting
    ''' year lNumEscomp. Issued documents debit the customer and credit the revenues and the VAT of
    ''' sales; received ones (L, K, J) credit the supplier and debit the costs and the VAT of
    ''' purchases; credit notes (N, J) swap the sides. A row takes the account of its counterpart
    ''' (mm_controp, or the header's tm_controp when it has none); what the rows do not cover of
    ''' the total less VAT (expenses, stamps, rounding) goes to the header's counterpart. bModifica:
    ''' the document was changed, so its earlier registration is replaced.
    ''' </summary>
    Public Overridable Function ElaboraSingoloDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                                  ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strDatdoc As String, _
                                                  ByVal lNumEscomp As Integer, ByVal bModifica As Boolean) As Boolean
        Dim strDoc As String = strTipork & "/" & nAnno.ToString & "/" & strSerie & "/" & lNumdoc.ToString
        Try
            LogError = False
            If System.IO.File.Exists(LogFileName) Then System.IO.File.Delete(LogFileName)

            Dim dttTm As DataTable = ocldBase.OpenRecordset("SELECT * FROM testmag WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4", _
                                                            strDitta, strTipork, nAnno, strSerie, lNumdoc)
            If dttTm.Rows.Count = 0 Then Return ScriviLog(strDoc, "documento inesistente.")
            Dim dtrTm As DataRow = dttTm.Rows(0)
            If NTSCStr(dtrTm("tm_flcont")) = "S" And Not bModifica Then Return ScriviLog(strDoc, "documento già contabilizzato.")

            Dim bRicevuto As Boolean = "LKJ".Contains(strTipork)
            ' The side of the customer/supplier; the other accounts take the opposite one.
            Dim strLatoConto As String = If(bRicevuto Xor (strTipork = "N" Or strTipork = "J"), "A", "D")
            Dim strLatoContro As String = If(strLatoConto = "D", "A", "D")

            Dim dttPecg As DataTable = Nothing
            ocldBase.ValCodiceDb("1", strDitta, "TABPECG", "N", "", dttPecg)
            Dim lContoIva As Integer = 0
            If dttPecg.Rows.Count > 0 Then lContoIva = NTSCInt(dttPecg.Rows(0)(If(bRicevuto, "tb_conivaa", "tb_conivav")))

            ' The journal rows: account, side, amount, VAT code, taxable.
            Dim dttRighe As New DataTable
            dttRighe.Columns.Add("conto", GetType(Integer))
            dttRighe.Columns.Add("darave", GetType(String))
            dttRighe.Columns.Add("importo", GetType(Decimal))
            dttRighe.Columns.Add("codiva", GetType(Integer))
            dttRighe.Columns.Add("imponib", GetType(Decimal))

            If NTSCInt(dtrTm("tm_conto")) = 0 Then Return ScriviLog(strDoc, "conto cliente/fornitore mancante.")
            dttRighe.Rows.Add(NTSCInt(dtrTm("tm_conto")), strLatoConto, NTSCDec(dtrTm("tm_totdoc")), 0, 0D)

            ' The total less VAT is credited (debited) to the rows' counterparts; the remainder
            ' to the header's.
            Dim dResiduo As Decimal = NTSCDec(dtrTm("tm_totdoc"))
            For n As Integer = 1 To 8
                dResiduo -= NTSCDec(dtrTm("tm_imposta_" & n))
            Next
            Dim dttMm As DataTable = ocldBase.OpenRecordset("SELECT mm_controp, TOTAL(mm_valore) AS valore FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1" & _
                                                            " AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 GROUP BY mm_controp ORDER BY mm_controp", _
                                                            strDitta, strTipork, nAnno, strSerie, lNumdoc)
            For Each dtrMm As DataRow In dttMm.Rows
                Dim dValore As Decimal = NTSCDec(dtrMm("valore"))
                If dValore = 0 Then Continue For
                Dim nControp As Integer = If(NTSCInt(dtrMm("mm_controp")) <> 0, NTSCInt(dtrMm("mm_controp")), NTSCInt(dtrTm("tm_controp")))
                Dim lConto As Integer = ContoDaControp(nControp)
                If lConto = 0 Then Return ScriviLog(strDoc, "la contropartita " & nControp.ToString & " non ha un conto.")
                dttRighe.Rows.Add(lConto, strLatoContro, dValore, 0, 0D)
                dResiduo -= dValore
            Next
            If dResiduo <> 0 Then
                Dim lConto As Integer = ContoDaControp(NTSCInt(dtrTm("tm_controp")))
                If lConto = 0 Then Return ScriviLog(strDoc, "importo di " & dResiduo.ToString & " senza contropartita: indicare la contropartita di testata.")
                dttRighe.Rows.Add(lConto, strLatoContro, dResiduo, 0, 0D)
            End If
            For n As Integer = 1 To 8
                If NTSCDec(dtrTm("tm_imposta_" & n)) <> 0 Then
                    If lContoIva = 0 Then Return ScriviLog(strDoc, "conto IVA mancante nella tabella dei parametri di contabilità generale.")
                    dttRighe.Rows.Add(lContoIva, strLatoContro, NTSCDec(dtrTm("tm_imposta_" & n)), NTSCInt(dtrTm("tm_codiva_" & n)), NTSCDec(dtrTm("tm_imponib_" & n)))
                End If
            Next

            Dim dtDatreg As Date = NTSCDate(strDatdoc)
            ocldBase.IniziaTransazione()
            Try
                If bModifica Then
                    ocldBase.Esegui("DELETE FROM prinot WHERE codditt = @p0 AND pn_tipork = @p1 AND pn_anno = @p2 AND pn_serie = @p3 AND pn_numdoc = @p4", _
                                    strDitta, strTipork, nAnno, strSerie, lNumdoc)
                End If
                Dim lNumreg As Integer = NTSCInt(ocldBase.OpenRecordset("SELECT MAX(pn_numreg) AS numreg FROM prinot WHERE codditt = @p0 AND date(pn_datreg) = date(@p1)", _
                                                                        strDitta, dtDatreg).Rows(0)("numreg")) + 1
                Dim nRiga As Integer = 0
                For Each dtrRiga As DataRow In dttRighe.Rows
                    ' A negative amount goes on the other side.
                    Dim strLato As String = NTSCStr(dtrRiga("darave"))
                    If NTSCDec(dtrRiga("importo")) < 0 Then strLato = If(strLato = "D", "A", "D")
                    nRiga += 1
                    ocldBase.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_darave, pn_importo, pn_codiva, pn_imponib, pn_escomp," & _
                                    " pn_tipork, pn_anno, pn_serie, pn_numdoc) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)", _
                                    strDitta, dtDatreg, lNumreg, nRiga, dtrRiga("conto"), strLato, Math.Abs(NTSCDec(dtrRiga("importo"))), dtrRiga("codiva"), _
                                    dtrRiga("imponib"), lNumEscomp, strTipork, nAnno, strSerie, lNumdoc)
                Next
                ocldBase.Esegui("UPDATE testmag SET tm_datregef = @p5, tm_numregef = @p6, tm_flcont = 'S' WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2" & _
                                " AND tm_serie = @p3 AND tm_numdoc = @p4", strDitta, strTipork, nAnno, strSerie, lNumdoc, dtDatreg, lNumreg)
                ocldBase.ChiudiTransazione(True)
            Catch
                ocldBase.ChiudiTransazione(False)
                Throw
            End Try
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Dim e As New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False))
            RaiseEvent RemoteEvent(Me, e)
        End Try
    End Function

    ''' <summary>The general account of counterpart nControp (tabcove); 0 when it has none.</summary>
    Private Function ContoDaControp(ByVal nControp As Integer) As Integer
        Dim dttCove As DataTable = Nothing
        If nControp = 0 OrElse Not ocldBase.ValCodiceDb(nControp.ToString, "", "TABCOVE", "N", "", dttCove) Then Return 0
        Return NTSCInt(dttCove.Rows(0)("tb_concove"))
    End Function

    ''' <summary>Appends why document strDoc was not posted to the log; returns False (not posted).</summary>
    Private Function ScriviLog(ByVal strDoc As String, ByVal strMsg As String) As Boolean
        System.IO.File.AppendAllText(LogFileName, oApp.Tr(Me, 0, "Documento |" & strDoc & "| non contabilizzato: ") & strMsg & Environment.NewLine)
        LogError = True
        Return False
    End Function
#End Region

End Class
