Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_STR
Imports SytaVan.CLU_STR
Imports SytaVan.CLN_DATE
Imports SytaVan.CLU_DATE
Imports SytaVan.CLNUMERY
Imports SytaVan.CLUNMERY
Imports SytaVan.CLVARARR
Imports SytaVan.CLVARPUB
Imports SytaVan.CLLOGFIL
Imports SytaVan.CLNUMERR
Imports SytaVan.CLNUMERI
Imports SytaVan.CLUNMERI
Imports SytaVan.CLNUMERV
Imports SytaVan.CLUNMERV
Imports SytaVan.CLVAROBJ
Imports SytaVan.CLODBCAPI
Imports SytaVan.CLVARSYS
Imports SytaVan.CLFINSTR
Imports SytaVan.CLVARRPW
Imports SytaVan.CLVAREXP
Imports SytaVan.CLNTSFILE

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "VARIABILI OGGETTO"

#End Region

#Region "FUNZIONI"
    ''' <summary>
    ''' Appends one line to the document body dttEC that stands for a corrispettivo document:
    ''' quantity 1, the given VAT code, a price from the given taxable and tax amounts, and a
    ''' description and back-reference built from dtrCorr. It returns True on success. If an error
    ''' occurs, it either rethrows it as NTSException or raises a remote event and then returns the
    ''' Boolean default, False.
    ''' </summary>
    Public Overridable Function ImportaCorrispettivoInFatFigurativa_AggiungiRiga(ByVal dtrCorr As DataRow, ByVal lCodiva As Integer _
                                                                                 , ByVal dImponib As Decimal, ByVal dImposta As Decimal) As Boolean
        Try
            Dim tblEstCorr As DataTable
            Dim dtrNewRow As DataRow

            ' Rows.Add() with no arguments appends a row holding the column defaults. That row is
            ' then taken as the last one, so every assignment below writes straight into dttEC.
            dttEC.Rows.Add()
            dtrNewRow = dttEC.Rows(dttEC.Rows.Count - 1)
            'Produco in dtNewRow
            dtrNewRow("codditt") = "."
            ' The line carries the current company from strDittaCorrente, not the company code
            ' read from dtrCorr.
            dtrNewRow("codditt") = strDittaCorrente
            dtrNewRow("ec_codart") = "D"

            ' The corrispettivo's details are looked up by its full document key: company, type,
            ' year, series and number, all taken from dtrCorr.
            tblEstCorr = oCldBoll.EstremiCorrispettivo(New NTSDoc(NTSCStr(dtrCorr("codditt")), NTSCStr(dtrCorr("tm_tipork")), NTSCInt(dtrCorr("tm_anno")), NTSCStr(dtrCorr("tm_serie")), NTSCInt(dtrCorr("tm_numdoc"))))
            ' The corrispettivo text is used when the lookup returns no rows or its first row has
            ' tm_numsco equal to zero. For example, tm_numdoc 15 with series "A" gives "15/A", and
            ' a blank series gives just "15". Otherwise the receipt number and receipt date from
            ' the lookup are used.
            If Not (tblEstCorr.Rows.Count <> 0 AndAlso NTSCInt(tblEstCorr.Rows(0)("tm_numsco")) <> 0) Then
                'Provengo da articolo pseudo corrispettivo (non considero numero progressivo)
                dtrNewRow("ec_descr") = oApp.Tr(Me, 130671243846153220, "Rif. corr. n.|" & NTSCInt(dtrCorr("tm_numdoc")) & NTSCStr(IIf(NTSCStr(dtrCorr("tm_serie")).Trim <> "", "/" & NTSCStr(dtrCorr("tm_serie")), "")) & "| del |" & NTSCDate(dtrCorr("tm_datdoc")).ToShortDateString & "|")
            Else
                'Provengo da articolo in trasf.proprieta'
                dtrNewRow("ec_descr") = oApp.Tr(Me, 130651915544610263, "Rif. scontrino n.|" & NTSCInt(tblEstCorr.Rows(0)("tm_numsco")) & "| del |" & NTSCDate(tblEstCorr.Rows(0)("tm_datsco")).ToShortDateString & "|")
            End If

            ' With the quantity fixed at 1, the price alone equals the whole amount of the line.
            dtrNewRow("ec_quant") = 1

            dtrNewRow("ec_codiva") = lCodiva

            'Imputo al prezzo il totale corrispettivo
            'Imputo al prezzo l'imponibile se la trasf.propr. lavora in corpo non scorporo
            'Imputo al prezzo il totale corrispettivo se la trasf.propr. lavora in scorporo != da corpo
            If NTSCStr(dttET.Rows(0)("et_scorpo")) = "S" Then
                '2006-07-11: modifica
                dtrNewRow("ec_preziva") = dImponib + dImposta
            Else
                ' With dImponib 100 and dImposta 22, et_scorpo "S" sets ec_preziva to 122; any
                ' other value sets ec_prezzo to 100.
                dtrNewRow("ec_prezzo") = dImponib
            End If

            ' The warehouse is copied from the corrispettivo only when the new row's own warehouse
            ' converts to zero.
            If NTSCInt(dtrNewRow("ec_magaz")) = 0 Then
                dtrNewRow("ec_magaz") = dtrCorr("tm_magaz")
            End If
            '21/05/2008 - aggiunta rif riga corrispettivo x sapere che conto parcella e block
            dtrNewRow("xx_rifcorr") = NTSCStr(dtrCorr("tm_tipork")) & "|" & NTSCStr(dtrCorr("tm_anno")) & "|" & NTSCStr(dtrCorr("tm_serie")) & "|" & NTSCStr(dtrCorr("tm_numdoc")) & "|" & lCodiva

            ' This clears only the local reference; the row stays in dttEC.
            dtrNewRow = Nothing

            Return True
        Catch ex As Exception
            ' GestErrorCallThrow picks between rethrowing and notifying through a remote event.
            ' After the event path the function falls through without a Return, so it yields
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function
    ''' <summary>
    ''' Prepares the project-management data for the last body row. It first resets the object-level
    ''' PM fields and their defaults. When a task is given and the document type is neither "T" nor
    ''' "U", it validates the task in steps: sign, group flags, work table load, full task read,
    ''' progress type, cost management, residual and release. Each failed step raises a remote
    ''' event, except the first read, and returns False. Passing steps store the task's residuals in
    ''' the object fields and call SistemaPMSalconDaQta_VarF and CheckCongruenzaDati.
    ''' </summary>
    Public Overridable Function ScriviRigaOrdNota_InsertIntoPM(ByRef dttCorpo As DataTable, ByVal bDocumentoU As Boolean _
                                                               , ByVal lRifRigaT As Integer _
                                                               , ByVal lCommeca As Integer, ByVal lPmtaskid As Integer) As Boolean
        '********************
        ' .SalvaDatiPMInEc
        'CAUSALALE GENERA MOVIMENTI PM?
        '*******************
        Dim strOutTask As String = ""
        Dim strDarave As String = ""
        Dim strSalcon As String = ""
        Dim strGestcost As String = ""
        Dim dCostpro As Decimal = 0
        Dim dCosstpro As Decimal = 0
        Dim dCostprores As Decimal = 0
        Dim dCosstprores As Decimal = 0
        Dim strPrevgrup As String = ""
        Dim strDarawork As String = ""
        Dim strGrup As String = ""
        Dim dCostres As Decimal = 0
        Dim dQtares As Decimal = 0
        Dim dCosstres As Decimal = 0
        Try
            Dim dtrCorpo As DataRow

            ' dttCorpo must hold at least one row; with none, index -1 throws and the handler
            ' below catches it.
            dtrCorpo = dttCorpo.Rows(dttCorpo.Rows.Count - 1)

            ' These shared fields are reset on every call, even when no task is processed, so
            ' values from an earlier row do not carry over.
            dFQtarim = 0
            dFCostorim = 0
            dFQtares = 0
            dFCostores = 0

            'Quantita' e costi da disimpegnare (in pmt movprogetti inseriti movimenti di carico,scarico,frazionata, quindi dalla loro analisi devo ricavare le giacenze da disimpegnare)
            dFQtadisda = 0
            dFValdisda = 0

            'quantita' e costi gia' disimpegnate (in pmt movprogetti inseriti movimenti disimpegnati o frazionati e quindi da sottrarre al disimpegnabile)
            dFQtadis = 0
            dFValdis = 0

            strFSalcon = "C"
            strOutTask = ""
            strFPrevgrup = "N"
            strFGestcost = "1"
            ' Because And does not short-circuit, dttET must have a first row even when lPmtaskid
            ' is zero.
            If lPmtaskid <> 0 And dttET.Rows(0)("et_tipork").ToString <> "T" _
                 And dttET.Rows(0)("et_tipork").ToString <> "U" Then
                ' When the task read fails, the function returns False without a message of its
                ' own.
                If oCldBoll.LegTaskGr(strDittaCorrente, NTSCStr(lCommeca), NTSCStr(lPmtaskid), "TASKS", 0, False, strOut, strDarave, strSalcon, strGestcost _
                                   , strPrevgrup, strGrup, Nothing) = False Then
                    Return False
                End If


                '2009-07-17: Se in causale è abilitata la generazione automatica segno di C.A. in %commesse si usa segno di C.A. impostato nella causale
                Select Case strDarave
                    ' Signs "R" and "S" are compared as "A"; every other sign is compared as it
                    ' is.
                    Case "R", "S"
                        '2012-04-25 usato segno generico A che non va in contrasto con la causale
                        strDaravedef = "A"
                    Case Else
                        strDaravedef = strDarave
                End Select

                ' The empty Case accepts a match with strFDarave. For example, a task sign "S"
                ' passes only when strFDarave is "A".
                Select Case strDaravedef
                    Case strFDarave
                    Case Else
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443060733632813, "Task |" & NTSCStr(lPmtaskid) & "| ha un segno Dare/avere di C.A. non compatibile con quello della causale! Non ammesso.")))
                        Return False
                End Select

                ' Group-estimate tasks are rejected first, then group tasks.
                If strPrevgrup = "S" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443060747148438, "Task |" & NTSCStr(lPmtaskid) & "| di preventivazione di gruppo non compatibile con il tipo di registrazioni correnti")))
                    Return False
                ElseIf strGrup = "S" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443060761708985, "Task |" & NTSCStr(lPmtaskid) & "| di gruppo non compatibile con il tipo di registrazioni correnti")))
                    Return False
                End If

                ' The LegTaskGr output is kept here so that it can be passed into
                ' LegTasksCompleteDao.
                strOutTask = strOut

                ' The proeseb records must be loaded into the lIIttproesebappo work table before
                ' LegTasksCompleteDao reads from it.
                If oCldBoll.Caricattproesebappo(strDittaCorrente, lIIttproesebappo, lCommeca, lPmtaskid, Nothing) = False Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443061200029297, "Problemi a caricare i record di proeseb su ttproesebappo  ! ")))
                    Return False
                End If
                lEseddaes = 0
                ' This call returns the residual quantity and costs, the progress costs and the
                ' release flag strDarawork. It also refreshes strSalcon, strGestcost and
                ' strPrevgrup, which the checks below use.
                If oCldBoll.LegTasksCompleteDao(strDittaCorrente, "TTPROESEC", lIIttproesebappo, lIItttasks, lCommeca, lPmtaskid, lEseddaes, IntSetDate("31/12/2099") _
                                                , bPMControllaBaseCostMG, strOutTask, strDarave, strSalcon, strGestcost, dQtares, dCostres, dCosstres _
                                                , dCostpro, dCosstpro, dCostprores, dCosstprores, strPrevgrup, False, strDarawork) = False _
                                                Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443061222421875, "Sul Task |" & NTSCStr(lPmtaskid) & "| è stato rilevato  un problema in LegTaskCompleteDao ! ")))
                    Return False
                End If

                ' And binds tighter than Or. Progress types 1, 3 and 5 fit any document type, 7
                ' fits only B or W, and 8 fits only A, B, C or W. For example, type "7" on
                ' document type "A" is rejected.
                If Not (strSalcon = "1" Or strSalcon = "3" Or strSalcon = "5" _
                        Or strSalcon = "7" And (dttET.Rows(0)("et_tipork").ToString = "B" Or dttET.Rows(0)("et_tipork").ToString = "W") _
                        Or strSalcon = "8" And (dttET.Rows(0)("et_tipork").ToString = "A" Or dttET.Rows(0)("et_tipork").ToString = "B" _
                             Or dttET.Rows(0)("et_tipork").ToString = "C" Or dttET.Rows(0)("et_tipork").ToString = "W")) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443061241464844, "Task |" & NTSCStr(lPmtaskid) & "| non compatibile con il tipo di registrazioni correnti")))
                    Return False
                End If

                ' Only cost management types "2" and "3" are accepted.
                If strGestcost <> "2" And strGestcost <> "3" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443061262744141, "Task |" & NTSCStr(lPmtaskid) & "| con tipo gest. costi non compatibile con il tipo di registrazioni correnti")))
                    Return False
                End If
                ' The task is refused only when both the residual cost and the residual quantity
                ' are zero; either one being non-zero lets it through.
                If dCosstres = 0 And dQtares = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443061277226563, "Task |" & NTSCStr(lPmtaskid) & "| già completato (costo residuo = 0), non evadibile")))
                    Return False
                End If
                ' The release check applies only when bPMSoloTaskRilasciatiMG is set, and then
                ' requires strDarawork to be "S".
                If bPMSoloTaskRilasciatiMG Then
                    If strDarawork <> "S" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129443061291386719, "Task |" & NTSCStr(lPmtaskid) & "| non ancora rilasciato , non evadibile")))
                        Return False
                    End If
                End If

                ' The validated values go into the object fields that SistemaPMSalconDaQta_VarF
                ' and later steps use. The residual cost stored is dCosstres, not dCostres.
                strFPrevgrup = strPrevgrup
                strFGestcost = strGestcost
                dFCostores = dCosstres
                dFQtares = dQtares

                'Chiamo la funzione che sistema le varibili (dFQtarim...) in base al tipo di task imputato
                SistemaPMSalconDaQta_VarF(NTSCDec(dtrCorpo("ec_quant")), NTSCDec(dtrCorpo("ec_valore")))


                ' A False result from CheckCongruenzaDati, checked against the row value, is
                ' passed straight on to the caller.
                If Not CheckCongruenzaDati(lCommeca, lPmtaskid, NTSCDec(dtrCorpo("ec_valore"))) Then Return False

            End If
            dtrCorpo = Nothing


            ' True is also returned when no task was given or the document type skipped
            ' validation; in that case only the defaults are set.
            Return True
        Catch ex As Exception
            ' The same error handling as above applies, so the notify path returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


#End Region

End Class
