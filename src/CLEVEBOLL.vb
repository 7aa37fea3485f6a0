' Adds this document type's own behaviour to the row hooks of the CLEMGDOCU base: updating,
' valuing, checking before deletion, deleting and inserting detail rows. Every hook calls the base
' implementation, and the hooks that return a result stop with False when the base call fails. The
' hooks work on the header row dttET.Rows(0) and the detail table dttEC, which they share with the
' base class. Before a row is deleted, CorpoTestPreCancella asks oCldBoll whether later documents
' already use it; CorpoAfterDelete then removes the row's dependent rows from the in-memory
' tables. In every hook an error goes to GestError: it is rethrown as NTSException when
' GestErrorCallThrow is true, and otherwise raised as a remote event.
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Data-access object that CorpoTestPreCancella uses for its three CheckCancelDocRiga_movcla
    ''' lookups, which return the documents that already use a row.
    ''' </summary>
    Public oCldBoll As CLDVEBOLL
    Public strLastTiporkRegistroDoc As String = "."
    Public dtTimeStampDocU As DateTime

    Public bVecchioPick As Boolean = False
    Public nOrdrig As Integer = 0

    Public nRegiva As Integer = 0
    Public lNumprot As Integer = 0
    Public strAlfpro As String = ""

    Private Const bsVEBOLLmodifCastScad As Integer = 1

    Public bKitDaOrdini As Boolean = False

    Public bCreaFilePick As Boolean = False

    Public lLettoRegistro As Boolean = False

    Public bCollaudiSuDocEmessi As Boolean = False

    Public bProponiEvasioneOrdini As Boolean = False

    Public bConsentiEvasSuperioreTC As Boolean = False

    Public bApplicaFiltroDestInSelOrd As Boolean = False

    Public dttTabucamTesta As New DataTable
    Public bNuovoDocDaPrec As Boolean = True
    Public bRipristinaDocumento As Boolean = False

    Public bCallFromFdin As Boolean = False

    Public bUsaPrezziScontiCtoVisione As Boolean = False

    Public bConsModifNoteAnteChiusuraMag As Boolean = False

    Public bRiportaCodeseInEvasione As Boolean = False
    Public bCarProdInAvlavp As Boolean = False
    Public bSalvaRicalcolaDisimpegno As Boolean = False
    Public bNpienpSaltaControlli As Boolean = False

    Public bCancellaRegCG As Boolean = False

    Public bSoloSerieInTRKTPBF As Boolean = False

    Public bInRiapriDopoSalva As Boolean = False

    Public oClePnfa As CLEVEPNFA = Nothing

    Public bMantieniDatiDiTestata As Boolean = False

    Public bCodicePagamentoRicalcolato As Boolean = False

    Public bInEvasioneDaFattFigurativa As Boolean = False

    Public bControllaRifPartireDocRicevuti As Boolean = False
    Public bGLOBControllaRifPartireDocRicevuti As Boolean = False

    Private Moduli_P As Integer = 36
    Private ModuliExt_P As Integer = 4096
    Private ModuliSup_P As Integer = 0
    Private ModuliSupExt_P As Integer = 0
    Private ModuliPtn_P As Integer = 0
    Private ModuliPtnExt_P As Integer = 0

    Public bDemoHasChanges As Boolean = False
    Public dsDemoShared As DataSet
    Public strDemoPrevCelValue As String = ""
    Public dsCastShared As DataSet
    Public strCastPrevCelValue As String = ""
    Public dsNewDocArt62 As DataSet = Nothing
    Public lDeteriorNumDoc As Integer = 0
    Public dDeteriorResiduoAbbuono As Decimal = 0

    ''' <summary>
    ''' Adds no check of its own and defers entirely to the base class. The result is set to True
    ''' only after the base call succeeds. So if an exception is reported as a remote event instead
    ''' of being thrown, the function returns its default value, False.
    ''' </summary>
    Public Overrides Function CorpoBeforeUpdate(ByVal nRow As Integer) As Boolean
        Dim dtrDett As DataRow
        Dim dtrDettores() As DataRow = Nothing

        Try
            dtrDett = dttEC.Rows(nRow)
            If Not MyBase.CorpoBeforeUpdate(nRow) Then
                CorpoBeforeUpdate = False
                Exit Function
            End If
            CorpoBeforeUpdate = True

        Catch Ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Defers to the base class in the same way as CorpoBeforeUpdate, but also resets the per-row
    ''' change state when it finishes.
    ''' </summary>
    Public Overrides Function CorpoAfterUpdate(ByVal nRow As Integer) As Boolean
        Dim dtrDett As DataRow
        Dim dtrDettores() As DataRow = Nothing
        Dim nRowRif As Integer = 0

        Try
            dtrDett = dttEC.Rows(nRow)
            If Not MyBase.CorpoAfterUpdate(nRow) Then
                CorpoAfterUpdate = False
                Exit Function
            End If
            CorpoAfterUpdate = True

        Catch Ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me)))
        Finally
            ' These lines are in Finally, so they run whether the update succeeded, was rejected
            ' or failed. The change flags and ratios therefore never carry over into the next
            ' row's update.
            bCancellaScarichi = False
            lDiffDatcons = 0
            dRapportoQta = 0
            bCambioFlevas = False
            bCambioQuantita = False
            bCambioCommessa = False
        End Try
    End Function

    ''' <summary>
    ''' Lets the base class set the row values first, then stores in xxo_valrigaic the row's
    ''' discounted value including VAT. This value is filled only when the header says VAT is split
    ''' out of the prices (et_scorpo = "S").
    ''' </summary>
    Public Overrides Sub SettaValoriRiga(ByVal dtrEC As System.Data.DataRow)
        Try

            MyBase.SettaValoriRiga(dtrEC)

            ' Iva scorporata
            If dttET.Rows(0)("et_scorpo").ToString = "S" Then
                ' Starts from ec_preziva × ec_quant × ec_perqta. It multiplies in turn by (100 −
                ' d)/100 for ec_scont1 to ec_scont6 and ec_scontp, subtracts ec_scontv, and rounds
                ' with ArrDbl to TrovaNdec(0) decimals. It then applies the header discounts
                ' et_scont1, et_scont2 and et_scopag the same way and rounds again. Example: 10 ×
                ' 3 × 1 with ec_scont1 = 10 gives 27; a header et_scont1 of 50 then gives 13.5.
                dtrEC("xxo_valrigaic") = ArrDbl(((((((ArrDbl(((((((((((((((((NTSCDec(dtrEC("ec_preziva")) * NTSCDec(dtrEC("ec_quant")) * NTSCDec(dtrEC("ec_perqta"))) * (100 - NTSCDec(dtrEC("ec_scont1")))) / 100) * (100 - NTSCDec(dtrEC("ec_scont2")))) / 100) * (100 - NTSCDec(dtrEC("ec_scont3")))) / 100) * (100 - NTSCDec(dtrEC("ec_scont4")))) / 100) * (100 - NTSCDec(dtrEC("ec_scont5")))) / 100) * (100 - NTSCDec(dtrEC("ec_scont6")))) / 100) * (100 - NTSCDec(dtrEC("ec_scontp")))) / 100) - NTSCDec(dtrEC("ec_scontv"))), oCldDocu.TrovaNdec(0)) * (100 - NTSCDec(dttET.Rows(0)("et_scont1")))) / 100) * (100 - NTSCDec(dttET.Rows(0)("et_scont2")))) / 100) * (100 - NTSCDec(dttET.Rows(0)("et_scopag")))) / 100), oCldDocu.TrovaNdec(0))
            Else
                ' For any other et_scorpo value the field is reset to zero, so no stale figure
                ' from an earlier setting remains.
                dtrEC("xxo_valrigaic") = 0
            End If

        Catch Ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me)))
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only if the base check passes and no blocking condition is found. Each lookup
    ''' that finds dependent documents either blocks the deletion or asks the user, depending on
    ''' bRendiBloccantiAlertCLavoro. If an exception is reported as an event rather than thrown, the
    ''' function returns its default value, False.
    ''' </summary>
    Public Overrides Function CorpoTestPreCancella(ByVal nRow As Integer) As Boolean
        Dim dttWrk As New DataTable
        Dim evntArgs As NTSEventArgs = Nothing
        Dim strRessage As String = ""

        Try

            If Not MyBase.CorpoTestPreCancella(nRow) Then
                Return False
            End If

            ' On a type "W" header, a row that already has a nonzero ec_nprquaeva cannot be
            ' deleted, whatever the later checks would say.
            If dttET.Rows(0).Item("et_tipork").ToString = "W" Then
                If NTSCDec(dttEC.Rows(nRow).Item("ec_nprquaeva")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128678477954531250, "Impossibile eliminare la riga di Nota di prelievo in quanto possiede quantità evasa diversa da 0.")))
                    Return False
                End If
            End If

            ' Only documents not flagged bNew run the cross-document lookups. For a new document
            ' the result depends only on the base check and the "W" rule.
            If Not bNew Then

                ' A False from the lookup call itself aborts the deletion without a message. A
                ' True means dttWrk holds the documents found, if there are any.
                If Not oCldBoll.CheckCancelDocRiga_movcla(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, NTSCInt(dttET.Rows(0).Item("et_numdoc")), NTSCInt(dttEC.Rows(nRow).Item("ec_riga")), dttWrk) Then
                    Return False
                End If

                ' Only the first row found is described in the message, even when several
                ' documents use this row.
                If dttWrk.Rows.Count > 0 Then

                    strRessage = oApp.Tr(Me, 128734886038207839, "Attenzione!" + vbCrLf + vbCrLf + "Questo documento/riga di carico in conto/lavoro ATTIVO è già utilizzato in altri documenti di scarico (primo documento rilevato da MOVCLA: tipo |" _
                               + DescrTipork(NTSCStr(dttWrk.Rows(0).Item("mc_outipo"))) + "|, anno |" + NTSCStr(dttWrk.Rows(0).Item("mc_ouanno")) _
                               + "|, serie '|" + NTSCStr(dttWrk.Rows(0).Item("mc_ouserie")) + "|', numero |" + NTSCStr(dttWrk.Rows(0).Item("mc_ounum")) _
                               + "|, riga |" + NTSCStr(dttWrk.Rows(0).Item("mc_ouriga")) + "|).")

                    If bRendiBloccantiAlertCLavoro Then
                        ThrowRemoteEvent(New NTSEventArgs("", strRessage + vbCrLf + vbCrLf + oApp.Tr(Me, 128734886187569839, "Impossibile procedere alla cancellazione.")))
                        Return False
                    Else
                        evntArgs = New NTSEventArgs("MSG_NOYES", strRessage + vbCrLf + vbCrLf + oApp.Tr(Me, 128734886351907839, "Procedere ugualmente alla cancellazione?"))
                        ThrowRemoteEvent(evntArgs)
                        ' Any answer other than "NO" lets the deletion go on to the next check.
                        If evntArgs.RetValue = "NO" Then
                            Return False
                        End If
                    End If
                End If

                ' Same pattern as the first lookup, but the result is read through the mm_
                ' columns, which name the using document by type, year, series, number and row.
                If Not oCldBoll.CheckCancelDocRiga_movcla2(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, NTSCInt(dttET.Rows(0).Item("et_numdoc")), NTSCInt(dttEC.Rows(nRow).Item("ec_riga")), dttWrk) Then
                    Return False
                End If
                If dttWrk.Rows.Count > 0 Then

                    strRessage = oApp.Tr(Me, 128734886062699839, "Attenzione!" + vbCrLf + vbCrLf + "Questo documento/riga di carico in conto/lavoro è già utilizzato in altri documenti di scarico (primo documento rilevato: tipo |" _
                               + DescrTipork(NTSCStr(dttWrk.Rows(0).Item("mm_tipork"))) + "|, anno |" + NTSCStr(dttWrk.Rows(0).Item("mm_anno")) _
                               + "|, serie '|" + NTSCStr(dttWrk.Rows(0).Item("mm_serie")) + "|', numero |" + NTSCStr(dttWrk.Rows(0).Item("mm_numdoc")) _
                               + "|, riga |" + NTSCStr(dttWrk.Rows(0).Item("mm_riga")) + "|).")

                    If bRendiBloccantiAlertCLavoro Then
                        ThrowRemoteEvent(New NTSEventArgs("", strRessage + vbCrLf + vbCrLf + oApp.Tr(Me, 128734886207381839, "Impossibile procedere alla cancellazione.")))
                        Return False
                    Else
                        evntArgs = New NTSEventArgs("MSG_NOYES", strRessage + vbCrLf + vbCrLf + oApp.Tr(Me, 128734886370627839, "Procedere ugualmente alla cancellazione?"))
                        ThrowRemoteEvent(evntArgs)
                        If evntArgs.RetValue = "NO" Then
                            Return False
                        End If
                    End If
                End If

                ' The third lookup, for production loading rows, runs only for type "T" documents.
                If dttET.Rows(0).Item("et_tipork").ToString = "T" Then
                    If Not oCldBoll.CheckCancelDocRiga_movcla3(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, NTSCInt(dttET.Rows(0).Item("et_numdoc")), NTSCInt(dttEC.Rows(nRow).Item("ec_riga")), dttWrk) Then
                        Return False
                    End If
                    If dttWrk.Rows.Count > 0 Then

                        strRessage = oApp.Tr(Me, 128678566341562500, "Attenzione!" + vbCrLf + vbCrLf + "Questo documento/riga di carico (produzione) in conto/lavoro è già utilizzato in altri documenti di scarico (primo documento rilevato: tipo |" _
                                   + DescrTipork(NTSCStr(dttWrk.Rows(0).Item("mm_tipork"))) + "|, anno |" + NTSCStr(dttWrk.Rows(0).Item("mm_anno")) _
                                   + "|, serie '|" + NTSCStr(dttWrk.Rows(0).Item("mm_serie")) + "|', numero |" + NTSCStr(dttWrk.Rows(0).Item("mm_numdoc")) _
                                   + "|, riga |" + NTSCStr(dttWrk.Rows(0).Item("mm_riga")) + "|).")

                        If bRendiBloccantiAlertCLavoro Then
                            ThrowRemoteEvent(New NTSEventArgs("", strRessage + vbCrLf + vbCrLf + oApp.Tr(Me, 128734886227193839, "Impossibile procedere alla cancellazione.")))
                            Return False
                        Else
                            evntArgs = New NTSEventArgs("MSG_NOYES", strRessage + vbCrLf + vbCrLf + oApp.Tr(Me, 128734886334435839, "Procedere ugualmente alla cancellazione?"))
                            ThrowRemoteEvent(evntArgs)
                            If evntArgs.RetValue = "NO" Then
                                Return False
                            End If
                        End If
                    End If
                End If

            End If

            Return True

        Catch Ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me)))
        Finally
            ' Empties the shared work table on every exit path, including the early returns inside
            ' the Try.
            dttWrk.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Removes the rows that depend on the deleted detail row from the in-memory tables, then calls
    ''' the base hook. It returns False when the base hook fails or when an error is reported as an
    ''' event.
    ''' </summary>
    Public Overrides Function CorpoAfterDelete(ByRef dtrDeleted As DataRow) As Boolean
        Dim dtrDett() As DataRow = Nothing
        Dim dtrMatr() As DataRow = Nothing

        Dim ni, ni2 As Integer

        Try
            'Tratta il problema delle bolle di tipo "T"
            '------------------------------------------
            If dttET.Rows(0)("et_tipork").ToString = "T" Then
                ' For type "T", the child rows are the dttECIMP rows whose ec_prriga equals the
                ' deleted ec_riga. Their 'U' matricola rows are deleted first, because the child's
                ' ec_riga cannot be read once the child row itself is deleted. Example: deleting
                ' row 5 with children 12 and 13 removes the 'U' rows with mma_riga 12 and 13, then
                ' children 12 and 13.
                dtrDett = dttECIMP.Select("ec_prriga = " & NTSCInt(dtrDeleted.Item("ec_riga")).ToString)
                For ni = 0 To dtrDett.Length - 1
                    dtrMatr = dttMOVMATR.Select("mma_tipork = 'U' AND mma_riga = " & NTSCInt(dtrDett(ni).Item("ec_riga")).ToString)
                    For ni2 = 0 To dtrMatr.Length - 1
                        dtrMatr(ni2).Delete()
                    Next
                Next
                dtrDett = dttECIMP.Select("ec_prriga = " & NTSCInt(dtrDeleted.Item("ec_riga")).ToString)
                For ni = 0 To dtrDett.Length - 1
                    dtrDett(ni).Delete()
                Next
                ' Also removes the dttLAVCENT rows keyed by the deleted row's number through
                ' lce_riga.
                dtrDett = dttLAVCENT.Select("lce_riga = " & NTSCInt(dtrDeleted.Item("ec_riga")).ToString)
                For ni = 0 To dtrDett.Length - 1
                    dtrDett(ni).Delete()
                Next
            End If

            'Cancello i movmatr che arrivano direttamente dalla riga di dettaglio
            '--------------------------------------------------------------------
            dtrDett = dttMOVMATR.Select("mma_tipork = '" & NTSCStr(dtrDeleted.Item("ec_tipork")) & "' AND mma_riga = " & NTSCInt(dtrDeleted.Item("ec_riga")).ToString)
            For ni = 0 To dtrDett.Length - 1
                dtrDett(ni).Delete()
            Next

            ' dttMOVCONA rows are matched on the row number alone, with no filter on document
            ' type.
            dtrDett = dttMOVCONA.Select("mma_riga = " & NTSCInt(dtrDeleted.Item("ec_riga")).ToString)
            For ni = 0 To dtrDett.Length - 1
                dtrDett(ni).Delete()
            Next

            ' The base hook runs after this cleanup, so it sees the dependent tables without the
            ' deleted row's entries.
            If Not MyBase.CorpoAfterDelete(dtrDeleted) Then
                Return False
            End If

            If bModPM Then
            End If

            Return True

        Catch Ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' When bSaltaAfterInsert is set, the method returns True at once and skips both the base hook
    ''' and the CONAI rows.
    ''' </summary>
    Public Overrides Function CorpoAfterInsert(ByVal nRow As Integer) As Boolean
        Try
            If bSaltaAfterInsert Then
                Return True
            End If

            If Not MyBase.CorpoAfterInsert(nRow) Then
                Return False
            End If

            '*****************************************************************************
            'GESTIONE CONAI: SCRIVE LE RIGHE PER I DOCUMENTI EMESSI
            If bConai And Not (dttEt_conto.Rows(0)("an_gescon").ToString = "N") And bDocEmesso And Not (dttET.Rows(0).Item("et_tipork").ToString = "W") And (dttET.Rows(0).Item("et_scorpo").ToString = "N") Then
                ' The rows are written only when all five conditions hold. CONAI handling must be
                ' on (bConai), and the account's an_gescon must not be "N". The document must be
                ' issued (bDocEmesso) and must not be type "W". The header must not split VAT out
                ' of prices (et_scorpo = "N").
                ScriviRigheConai(dttEC.Rows(nRow))
            End If
            '*****************************************************************************

            Return True

        Catch Ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Ex, Me))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me)))
        End Try
    End Function

End Class
