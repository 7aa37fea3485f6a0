''' <summary>
''' Base entity of a stock document: the open document in dsShared, its options and the services
''' that the document entities share.
''' </summary>
Public Class CLEMGDOCU

#Region " Fields "
    Public dttET As DataTable
    Public oApp As CLE__APP
    Public strDittaCorrente As String
    Public dttEC As DataTable
    Public bNew As Boolean
    Public dttECTC As DataTable
    Public dttETC As DataTable
    Public dttECIMP As DataTable
    Public dttLAVCENT As DataTable
    Public oCleComm As CLELBMENU
    Public dsShared As DataSet
    Public dttEt_conto As DataTable
    Public bDocEmesso As Boolean
    Public dttMOVCLA As DataTable
    Public dttMOVMATR As DataTable
    Public bModTCO As Boolean
    Public strPrevCelValue As String
    Public bRendiBloccantiAlertCLavoro As Boolean
    Public bTerzista As Boolean
    Public dttMOVCONA As DataTable
    Public strFSalcon As String
    Public nTestCostoCaricoListino1 As Integer
    Public nTestCostoCaricoListino2 As Integer
    Public bDocNonModificabile As Boolean
    Public oCondCommerciali As NTSCondCommerciali
    Public bModPM As Boolean
    Public dsTabmaga As DataSet
    Public lModuliSupDittaDitt As Integer
    Public strNomeCampoArtico As String
    Public bDocDaRetail As Boolean
    Public bEvadendoRiportaSempreDatiTrasp As Boolean
    Public bInImportRigheOrd As Boolean
    Public bProgrCambiato As Boolean
    Public lContoCF As Integer
    Public nControllaConcorrenzaOggetti As Integer
    Public strFDarave As String
    Public strProgChiamante As String
    Public bHasChangesET As Boolean
    Public dFCostorim As Decimal
    Public strTestSottoCostoQuando As String
    Public BORDINI As Boolean
    Public bConsMultiEvasRigheOrdNote As Boolean
    Public bIgnoraMagTestata1Ordine As Boolean
    Public bInUnload As Boolean
    Public bModifCastScad As Boolean
    Public lConclpriv As Integer
    Public nContoNuoviDocQuale As Integer
    Public strFGestcost As String
    Public strFPrevgrup As String
    Public strTestSottoCosto As String
    Public strTestSottoCostoModifica As String
    Public CustomClass As Object
    Public bInNuovoDocSilent As Boolean
    Public bNoCambioDataContratto As Boolean
    Public bNonValidare As Boolean
    Public dFCostores As Decimal
    Public dFQtarim As Decimal
    Public lIIttproesebappo As Integer
    Public lModuliDittaDitt As Integer
    Public lTmNumIT As Integer
    Public nInibisciTipiArticoliDiversi As Integer
    Public ocldBase As CLD__BASE
    Public oCldDocu As CLD__BASE
    Public strContrFidoInsolinInsDoc As String
    Public strDaravedef As String
    Public strDataInibisciArticoliDiversi As String
    Public strElencoMagazzini As String
    Public bDocumentLockNoSave As Boolean
    Public bInCreaDocDaGnor As Boolean
    Public bInDuplicadoc As Boolean
    Public bIncassoTotalePagContanti As Boolean
    Public bMantieniMagRigheOrdine As Boolean
    Public bModifColliSuQuant As Boolean
    Public bNonModificabileperPicking As Boolean
    Public bNuovoDaImportExport As Boolean
    Public bSpezzaDocArt62Deterior As Boolean
    Public bTMclav As Boolean
    Public dFQtares As Decimal
    Public dsTabcove As DataSet
    Public dtUlap As Date
    Public lContoNewDoc As Integer
    Public nDatiniCompMese As Integer
    Public nListinoCalcoloRicaricoMargine As Integer
    Public strNoteNuoviDocumenti As String
    Public bArticoliDiversiChiediConferma As Boolean
    Public bAttribRifCLavAttSuScarProdArtFasi As Boolean
    Public bCollega_MG_DI As Boolean
    Public bConai As Boolean
    Public bContoNuoviDoc As Boolean
    Public bDisabilitaCheckDateAnteriori As Boolean
    Public bDisabilitaCheckLotti As Boolean
    Public bDisabilitaMsgPrezzoZero As Boolean
    Public bEliminaMessaggioCambioDatiTest As Boolean
    Public bFlagRielabFattDiffSuVariazioneDDT As Boolean
    Public bInImportConai As Boolean
    Public bInImportKit As Boolean
    Public bInImportRigheNota As Boolean
    Public bInIncollaRiga As Boolean
    Public bMantieniCausaliRigheNota As Boolean
    Public bModCCC As Boolean
    Public bMsgPrezzoZeroFinale As Boolean
    Public bProteggiDocContab As Boolean
    Public bRiportaCostiLavOPT As Boolean
    Public bRiproponiDataDoc As Boolean
    Public bUsaVettore1perCalcoloSpeseTrasp As Boolean
    Public dFValdisda As Decimal
    Public dTestSottoCostoRicaricoMinimo As Decimal
    Public dtrHT As DataRow
    Public dttAnaz As DataTable
    Public dttECIMPTC As DataTable
    Public dttPecx As DataTable
    Public lEseddaes As Integer
    Public nRicalcPrezziNota As Integer
    Public nRicalcPrezziOrd As Integer
    Public nRicalcProvvNota As Integer
    Public nRicalcProvvOrd As Integer
    Public nRicalcScontiNota As Integer
    Public nRicalcScontiOrd As Integer
    Public strAutoNumProt As String
    Public strNetProDB As String
    Public strOut As String
    Public strTestSottoCostoTipo As String
    Public strTestSottoCostoZero As String
    Public bApriAnalottiDopoNew As Boolean
    Public bBloccaAgente1 As Boolean
    Public bCalcolaSpeseTraspSoloNuovi As Boolean
    Public bChiediContoOrdini As Boolean
    Public bChiediDestInTestata As Boolean
    Public bConaiDisableCheckCodart As Boolean
    Public bConfermacompilazioneSchedaTrasp As Boolean
    Public bConsentiCreazDocumCliFornBloccoFisso As Boolean
    Public bDisabilitaMsgQuantZero As Boolean
    Public bDocRetail As Boolean
    Public bDopoStpChiamaStpRegCassa As Boolean
    Public bFiltroMagazRigheOrdini As Boolean
    Public bModRSM As Boolean
    Public bMovimQtaLotti As Boolean
    Public bNoAttribRifCLav As Boolean
    Public bNoMsgCommessaDiversa As Boolean
    Public bNonEreditareDateCompDaOrd As Boolean
    Public bNonRiportareAbiCabBancaInEvasione As Boolean
    Public bNonRiportareLottiDaCLav As Boolean
    Public bPMControllaBaseCostMG As Boolean
    Public bProteggiDocFatt As Boolean
    Public bRiapriDocSuSalva As Boolean
    Public bRifClavManuale As Boolean
    Public bRilevaDisponibPerCommessa As Boolean
    Public bRiportaAbbuono1Nota As Boolean
    Public bRiportaAbbuono1Ord As Boolean
    Public bRiportaIncassato1Nota As Boolean
    Public bRiportaIncassato1Ord As Boolean
    Public bRiportaNote1CF As Boolean
    Public bRiportaNote2CF As Boolean
    Public bRiportaPesoColliNota As Boolean
    Public bSalvaCondizioniFinali As Boolean
    Public bSegnalaCreazDocumCliFornBloccati As Boolean
    Public bTestCostoCaricoInferiore As Boolean
    Public bTestEsistPerComm As Boolean
    Public bTmp501 As Boolean
    Public bUsaKeyMag As Boolean
    Public bUsaMagStockArticolo As Boolean
    Public dBasecost As Decimal
    Public dFQtadis As Decimal
    Public dFQtadisda As Decimal
    Public dFValdis As Decimal
    Public dTestCostoCaricoPercDiff As Decimal
    Public lIItttasks As Integer
    Public nFiltroMagazRigheOrdiniEscludiTipobf As Integer
    Public nIgnoraTipobfTestata1Ordine As Integer
    Public nMagAccettazione As Integer
    Public nPeacIvainc As Integer
    Public nPeveIvaInc As Integer
    Public nSalvaCondizioniFinaliClientiDove As Integer
    Public nSalvaCondizioniFinaliFornitoriDove As Integer
    Public nSpeseDaRipartire As Integer
    Public nVisMemNumList As Integer
    Public strCalcPesi As String
    Public strCalcolaSpeseTrasp As String
    Public strDescrLinguaRifAcc As String
    Public strInDuplicadocTiporkOrig As String
    Public strPeacIvaInc2Fine As String
    Public strPeacIvaInc3Fine As String
    Public strPeveIvaInc2Fine As String
    Public strPeveIvaInc3Fine As String
    Public strRipartiSpeaccSuValstat As String
    Public strTestEsist As String
    Public strTestEsistArtTc As String
    Public strTestEsistCome As String
    Public strTestEsistQuando As String
    Public strTestScomin As String
    Public strTestSottoPWD As String
    Public strVisMemList1 As String
    Public strVisNoteConto As String
    Public strVisNoteContoApertura As String
    Public bAddScontiPerPeso As Boolean
    Public bAggMovClaFasiFiltroCliente As Boolean
    Public bAggMovClaFasiPerCommessa As Boolean
    Public bAttivaRecentTCO As Boolean
    Public bCalcolaColli As Boolean
    Public bCalcolaPesoLordo As Boolean
    Public bCalcolaPesoNetto As Boolean
    Public bCallPnfa As Boolean
    Public bCaricamentoDocumentoOrdine As Boolean
    Public bCarichiProdDaAvmg As Boolean
    Public bCheckLottiInScarico As Boolean
    Public bDatIvaComeDatdoc As Boolean
    Public bDisabilitaCheckCommesse As Boolean
    Public bDisabilitaCheckMatricole As Boolean
    Public bDisabilitaCheckUbicaz As Boolean
    Public bDisabilitaObblContoLavoro As Boolean
    Public bEraBloccato As Boolean
    Public bEsplodiD As Boolean
    Public bForzaLetturaPrezziQta As Boolean
    Public bForzaLetturaScontiQta As Boolean
    Public bGLOBApriAnalottiDopoNew As Boolean
    Public bGLOBArticoliDiversiChiediConferma As Boolean
    Public bGLOBCalcolaSpeseTraspSoloNuovi As Boolean
    Public bGLOBChiediContoOrdini As Boolean
    Public bGLOBChiediDestInTestata As Boolean
    Public bGLOBConfermacompilazioneSchedaTrasp As Boolean
    Public bGLOBConsentiCreazDocumCliFornBloccoFisso As Boolean
    Public bGLOBContoNuoviDoc As Boolean
    Public bGLOBDisabilitaCheckDateAnteriori As Boolean
    Public bGLOBDisabilitaMsgPrezzoZero As Boolean
    Public bGLOBDisabilitaMsgQuantZero As Boolean
    Public bGLOBDopoStpChiamaStpRegCassa As Boolean
    Public bGLOBEliminaMessaggioCambioDatiTest As Boolean
    Public bGLOBEvadendoRiportaSempreDatiTrasp As Boolean
    Public bGLOBFiltroMagazRigheOrdini As Boolean
    Public bGLOBIgnoraMagTestata1Ordine As Boolean
    Public bGLOBIncassoTotalePagContanti As Boolean
    Public bGLOBMantieniMagRigheOrdine As Boolean
    Public bGLOBModifColliSuQuant As Boolean
    Public bGLOBMovimQtaLotti As Boolean
    Public bGLOBMsgPrezzoZeroFinale As Boolean
    Public bGLOBRiapriDocSuSalva As Boolean
    Public bGLOBRilevaDisponibPerCommessa As Boolean
    Public bGLOBRiportaNote1CF As Boolean
    Public bGLOBRiportaNote2CF As Boolean
    Public bGLOBRiproponiDataDoc As Boolean
    Public bGLOBSalvaCondizioniFinali As Boolean
    Public bGLOBSpezzaDocArt62Deterior As Boolean
    Public bGLOBTestEsistPerComm As Boolean
    Public bGLOBUsaKeyMag As Boolean
    Public bGLOBUsaMagStockArticolo As Boolean
    Public bGestAlert As Boolean
    Public bGestPVR As Boolean
    Public bGnbfCheckFidoInsolu_NoBlocco As Boolean
    Public bGnnpCheckFidoInsolu_NoBlocco As Boolean
    Public bIgnoraDisponibilita As Boolean
    Public bInApriDocSilent As Boolean
    Public bInImportDaPicking As Boolean
    Public bInInsertArticoDaZoom As Boolean
    Public bInValidazQuant As Boolean
    Public bLeggiOpzioniDoc As Boolean
    Public bMantieniCausaliTestata1Nota As Boolean
    Public bNetProOrdLock As Boolean
    Public bNoMsgCongruenzaMagimp As Boolean
    Public bPMSoloTaskRilasciatiMG As Boolean
    Public bRiportaCambio1Nota As Boolean
    Public bRiportaCambio1Ord As Boolean
    Public bSegnalaDiffMagaz As Boolean
    Public bSegnalaEvasioneOrdBloccati As Boolean
    Public bSegueFatt As Boolean
    Public bSpeseIncSoloSuPrimaFatt As Boolean
    Public bStornaProvvAcconti As Boolean
    Public bTestCostoCaricoAncheSL As Boolean
    Public bTestCostoCaricoFinale As Boolean
    Public bTestSottoCostoBolMovInt As Boolean
    Public bTestSottoCostoOscuraCosto As Boolean
    Public dGLOBTestSottoCostoRicaricoMinimo As Decimal
    Public dPercControlloImportoDich As Decimal
    Public dtDataNewDoc As Date
    Public dttAccconf As DataTable
    Public lNoModifQuantSuColli As Integer
    Public nArrotonda5Cent As Integer
    Public nCheckUbicazInScarico As Integer
    Public nClscan As Integer
    Public nConaiListinoContributo As Integer
    Public nGLOBContoNuoviDocQuale As Integer
    Public nGLOBFiltroMagazRigheOrdiniEscludiTipobf As Integer
    Public nGLOBInibisciTipiArticoliDiversi As Integer
    Public nGLOBRicalcPrezziNota As Integer
    Public nGLOBRicalcPrezziOrd As Integer
    Public nGLOBRicalcProvvNota As Integer
    Public nGLOBRicalcProvvOrd As Integer
    Public nGLOBRicalcScontiNota As Integer
    Public nGLOBRicalcScontiOrd As Integer
    Public nGLOBSalvaCondizioniFinaliClientiDove As Integer
    Public nGLOBSalvaCondizioniFinaliFornitoriDove As Integer
    Public nGLOBVisMemNumList As Integer
    Public nGestioneMatricSuNoteDiPrel As Integer
    Public nInibisciTipiArticoliDiversiTrannePagContanti As Integer
    Public nPeacIvaInc2 As Integer
    Public nPeacIvaInc3 As Integer
    Public nPeacTipobf As Integer
    Public nPeveIvaInc2 As Integer
    Public nPeveIvaInc3 As Integer
    Public nPeveTipobf As Integer
    Public nTabling As Integer
    Public strCallPnfa As String
    Public strDispMultiMag As String
    Public strGLOBCalcPesi As String
    Public strGLOBCalcolaSpeseTrasp As String
    Public strGLOBContrFidoInsolinInsDoc As String
    Public strGLOBDataInibisciArticoliDiversi As String
    Public strGLOBNoteNuoviDocumenti As String
    Public strGLOBTestEsist As String
    Public strGLOBTestEsistArtTc As String
    Public strGLOBTestEsistCome As String
    Public strGLOBTestEsistQuando As String
    Public strGLOBTestScomin As String
    Public strGLOBTestSottoCosto As String
    Public strGLOBTestSottoCostoModifica As String
    Public strGLOBTestSottoCostoQuando As String
    Public strGLOBTestSottoCostoTipo As String
    Public strGLOBTestSottoCostoZero As String
    Public strGLOBVisMemList1 As String
    Public strGLOBVisNoteConto As String
    Public strGLOBVisNoteContoApertura As String
    Public strNomeDal As String
    Public bAbilOrdiniBarcode As Boolean
    Public bAbilitaPromozioni As Boolean
    Public bAccontiVerificati As Boolean
    Public bAggScarichiMateriali As Boolean
    Public bApriAnagraficaPrivata As Boolean
    Public bBarcodeConQta As Boolean
    Public bBarcodeDerogaQta As Boolean
    Public bCalcolaColliPesiSuDocAperti As Boolean
    Public bCalcolaScadUsaSempreDatdoc As Boolean
    Public bCambioCommessa As Boolean
    Public bCambioFlevas As Boolean
    Public bCambioQuantita As Boolean
    Public bCancellaScarichi As Boolean
    Public bChiamaCollSilent As Boolean
    Public bCodartDaBarcode As Boolean
    Public bConfermaRigaBarcode As Boolean
    Public bConsentiScontiSuOmaggi As Boolean
    Public bDescrAggKitSuNote As Boolean
    Public bDeterminaBolliSuOperazEsenti As Boolean
    Public bDisabilitaCheckFasi As Boolean
    Public bDisabilitaControlliSubcomm As Boolean
    Public bDisabilitaDecodificaBarcode As Boolean
    Public bDisabilitaObblContoCASuScarichiSL As Boolean
    Public bDisableCheckRegCassa As Boolean
    Public bDuplicaAllole As Boolean
    Public bGLOBUsaVettore1perCalcoloSpeseTrasp As Boolean
    Public bGestioneAbbinamentiTaglie As Boolean
    Public bIgnoraMagDistintaBase As Boolean
    Public bInBNNPIENP As Boolean
    Public bLetturaBCinArtRilevaDati As Boolean
    Public bLottoNew As Boolean
    Public bMargineValoreUnitario As Boolean
    Public bModGPV As Boolean
    Public bModRET As Boolean
    Public bModifTempiLavSuQtaScart As Boolean
    Public bNoAddebitoSpeincSuNoteCredito As Boolean
    Public bNoColliSuFigliKit As Boolean
    Public bNoDatValDistinta As Boolean
    Public bNoEvasioneOrdSospesi As Boolean
    Public bNoModifQuantSuColli As Boolean
    Public bNoMsgCongruenzaConto As Boolean
    Public bNoPesiSuRigheKitFittizie As Boolean
    Public bNoTempiSuTerzisti As Boolean
    Public bNonCalcolaColli As Boolean
    Public bNonMostrareImpegniPrenotASaldo As Boolean
    Public bNonProporreEvasioneIPSuNotePrel As Boolean
    Public bPassaCommessaTestataHLMO As Boolean
    Public bPrelistIvato As Boolean
    Public bPrioritaCodeseArticolo As Boolean
    Public bProponiFornSuZ As Boolean
    Public bReprintDoc As Boolean
    Public bRideterminaProvvsuRigheOrd As Boolean
    Public bRilevaBloccoDaAnagra As Boolean
    Public bRilevaCodPagaCambioContoDocModif As Boolean
    Public bSaltaAfterInsert As Boolean
    Public bSalvaAncheSeNonModificato As Boolean
    Public bSalvaNuovoDocApplicaPromo As Boolean
    Public bSelDichAutomaticamente As Boolean
    Public bTableBarcodeEmpty As Boolean
    Public bTableCodarfoEmpty As Boolean
    Public bTestCostoCaricoRiga As Boolean
    Public bUsaCondPagContoFatt As Boolean
    Public dQtadispass As Decimal
    Public dRapportoQta As Decimal
    Public dValdispass As Decimal
    Public dtInizEser As Date
    Public dttArti As DataTable
    Public gbRiportaFasiFantasmi As Boolean
    Public gbUsaFiltroCommessa As Boolean
    Public gbUsaFiltroPadre As Boolean
    Public gstrTipoArtConf As String
    Public lAgControp As Integer
    Public lCausaleScontiPiede As Integer
    Public lCodivaOmaggi As Integer
    Public lDiffDatcons As Integer
    Public lModuliExtDittaDitt As Integer
    Public lRilevaDisponibCodCommessa As Integer
    Public lRiportaMisura1DaArtico As Integer
    Public lRiportaMisura2DaArtico As Integer
    Public lRiportaMisura3DaArtico As Integer
    Public nAnnoTCO As Integer
    Public nCO2_ArrQuant As Integer
    Public nClpran As Integer
    Public nCodstagTCO As Integer
    Public nCountLog As Integer
    Public nGLOBPeacTipobf As Integer
    Public nGLOBPeveTipobf As Integer
    Public nIncremContatoreRiga As Integer
    Public nPeacIva15 As Integer
    Public nPeacScapro As Integer
    Public nPeveIva15 As Integer
    Public nProponiArtSostitutivo As Integer
    Public nPrperqta As Integer
    Public nRiportaDescrNoteDaCaricoCLAV As Integer
    Public nScperqta As Integer
    Public nTrattaSoloCliFornDellAgente As Integer
    Public oScript As INT__SCRIPT
    Public strControlloPIvaCodFis As String
    Public strOmaggiDesel As String
    Public strPeveDatora As String
    Public strProgName As String
    Public strPromoNoStornoResi As String
    Public strQuandoAgContropManca As String
    Public strStampaRigaOmaggi As String
    Public strTipValSemPf As String
    Public strTipiRkNoPromozioni As String
    Public strTipoListinoMat As String
#End Region

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function NuovoDocumento(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function ResetVar() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function RipristinaDocumento() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CorpoBeforeUpdate(ByVal nRow As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CorpoAfterUpdate(ByVal nRow As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CorpoAfterInsert(ByVal nRow As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CorpoAfterDelete(ByRef dtrDeleted As DataRow) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CorpoTestPreCancella(ByVal nRow As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub SettaValoriRiga(ByVal dtrEC As System.Data.DataRow)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function BeforeColUpdate_TESTA_et_datdoc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function BeforeColUpdate_TESTA_et_conto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function AfterColUpdate_TESTA_et_speinc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function AfterColUpdate_TESTA_et_cambio(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function AfterColUpdate_TESTA_et_pagato(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function AfterColUpdate_TESTA_et_codpaga(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException()
    End Function

#Region " Events and messages "
    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    ''' <summary>
    ''' Hands a message or a question to the host; the host may answer it by setting e.RetValue.
    ''' </summary>
    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

    ''' <summary>
    ''' Translates a message text, as oApp.Tr does for a text without its own id.
    ''' </summary>
    Public Overridable Function Tr(ByVal strText As String) As String
        Return oApp.Tr(Me, 0, strText)
    End Function
#End Region

#Region " Document "
    Public Overridable Function ApriDocumento(ByRef ds As DataSet) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub AggiungiColonneUnbound(ByRef ds As DataSet)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function CalcolaTotali(Optional ByRef oParamSalvaDocumento As CLELBMENU.OutTestata = Nothing) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CalcolaScadenzeStandard(Optional ByVal bDaApriScadenze As Boolean = False) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub CambiaFormaDiPagamento(ByVal bDocArtDeterior As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function CalcolaDataScadenza(ByVal strTipork As String, ByVal strDatpar As String, ByVal strDatdoc As String) As String
        Throw New NotImplementedException()
    End Function
    Public Overridable Function VerificaCodicePagamentoContanti(ByVal nCodpaga As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function LegNuma(ByVal strTipork As String, ByVal strSerie As String, ByVal nAnno As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overridable Function TestSerieMaxLen(ByVal strSerie As String, ByVal bLotto As Boolean) As String
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CoveAggControp(ByVal nControp As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CalcolaPVRCheck(ByVal strNumero As String) As String
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub SettaDatiCreazione()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function CheckAperturaSchetrasp(ByVal bSalvataggio As Boolean, ByRef bChiamatoCA As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub CheckFidoInsol(ByVal bBloccato As Boolean, ByVal lConto As Integer, ByRef dttTesta As DataTable, ByRef bControlFido As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function CheckCrm(ByVal bRipristina As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub CaricaContrattiCliente()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function ValidaContratto(ByVal dtrTesta As DataRow, ByVal lCodtes As Integer, ByVal strCampoCodice As String, ByVal strCampoDescr As String) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overridable Function TestPreSalvaSTD() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function TestPreSalvaSTD_CheckEsistFinale() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub FileApriCaricaPM()
        Throw New NotImplementedException()
    End Sub
#End Region

#Region " Column handlers "
    Public Overridable Sub BeforeColUpdate_TESTA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub AfterColUpdate_TESTA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub BeforeColUpdate_TESTAC(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub AfterColUpdate_TESTAC(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub DemoBeforeColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub DemoAfterColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function ValCodice(ByVal e As DataColumnChangeEventArgs, ByVal strTabella As String, ByVal strCampo As String, ByVal strMessaggio As String, ByVal strTipoCodice As String, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function Accconf_CheckBeforecolupdate(ByVal strTipo As String, ByVal nCodice As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function Accconf_CheckSalvaCancella(ByVal strOperazione As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function Accconf_CheckVis() As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Rows "
    Public Overridable Function RecordSalva(ByVal oRiga As Object, ByVal bDelete As Boolean, Optional ByRef dtrDeleted As DataRow = Nothing) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CorpoImpRecordSalva(ByVal nRow As Integer, ByVal bDelete As Boolean, ByRef dtrDeleted As DataRow) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CorpoCheckRiga(ByVal nTipoCheck As Integer, ByVal dtrRiga As DataRow) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub AggiungiRigaCorpo(ByVal bApplicaCondComm As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal dColli As Decimal, ByVal dPrezzo As Decimal)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub AggResAltriRkCorpo(ByVal lTaskid As Integer, ByVal nRiga As Integer, ByRef dttCorpo As DataTable, ByVal dtrRiga As DataRow, ByRef dQtadisp As Decimal, ByRef dValdisp As Decimal)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub ColoraCelle(ByVal dtrRiga As DataRow)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub ValorizzaProduzione(ByVal dtrRiga As DataRow)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub SettaSaldoRigaScarichiELavorazioni(ByVal dtrRiga As DataRow)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub SistemaPMSalconDaQta_VarF(ByVal dQuant As Decimal, ByVal dValore As Decimal)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function GetMemDttArti(ByVal strCodart As String) As DataTable
        Throw New NotImplementedException()
    End Function
    Public Overridable Function LeggiLottoRiga(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overridable Function ApriSaldiClav(ByVal dtrTesta As DataRow, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, ByRef dttSaldi As DataTable, ByVal lCommeca As Integer, ByVal bChiediNumIT As Boolean, ByVal lNumIT As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function ApriSaldiClavProd(ByVal dtrTesta As DataRow, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, ByRef dttSaldi As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CheckScaricoLavorazione(ByRef bRepartoEvadibile As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub ImpostaFormatQtaEsistCorpo(ByVal strFormat As String)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region " Commercial conditions and promotions "
    Public Overridable Sub SettaCondCommerciali_IstanziaNTSCondCommerciali()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub SettaCondCommerciali(ByVal bCalcolaPrezzo As Boolean, ByVal bCalcolaSconti As Boolean, ByVal bCalcolaProvv As Boolean, ByRef dtrRiga As DataRow, ByVal nClascon As Integer, ByVal nClscanConto As Integer, ByVal bForza As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub VerificaUsoSettaCondCommerciali()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub CaricaPromozioni()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub ColoraGrigliaPromozioni()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub AlertSottoCosto()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function TestSottoCostoSTD(ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal, ByVal dtDatdoc As Date, ByVal nValuta As Integer, ByVal dScont1 As Decimal, ByVal dScont2 As Decimal, ByVal dScont3 As Decimal, ByVal dScont4 As Decimal, ByVal dScont5 As Decimal, ByVal dScont6 As Decimal, ByVal dScontT1 As Decimal, ByVal dScontT2 As Decimal, ByVal dScopag As Decimal, ByVal strFlkit As String, ByVal strPassword As String, ByVal strControllo As String, ByVal strTipoControllo As String, ByVal strControlloZero As String, ByVal strQuando As String, ByVal bFinale As Boolean, ByVal dRicaricoMinimo As Decimal, ByVal bOscuraCosto As Boolean, ByVal nRiga As Integer, ByVal nCodtpro As Integer, ByVal strFlprznet As String) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Descriptions and dates "
    Public Overridable Function DescrTipork(ByVal strTipork As String) As String
        Throw New NotImplementedException()
    End Function
    Public Overridable Function DescrTiporkOr(ByVal strTipork As String) As String
        Throw New NotImplementedException()
    End Function
    Public Overridable Function DescrBlocco(ByVal strBlocco As String) As String
        Throw New NotImplementedException()
    End Function
    Public Overridable Function FineMese(ByVal strData As String) As String
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Locks, log, licence, services "
    Public Overridable Sub DocumentLockAdd(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal bDocCorrente As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub DocumentLockCheck(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef strMessaggio As String)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub DocumentLockRemove()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function LogStart(ByVal strNomeLog As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub LogWrite(ByVal strTesto As String, ByVal bErrore As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub LogStop()
        Throw New NotImplementedException()
    End Sub
    Public Overridable Function ModuliDittaDitt(ByVal strDitta As String) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overridable Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overridable Function ModuliSupDittaDitt(ByVal strDitta As String) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overridable Function NTSIstanziaDll(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strChiamante As String, ByVal strDll As String, ByRef objOut As Object, ByRef strErrore As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overridable Function CheckInvokeCustomFunction(ByVal oCustomClass As Object, ByVal oChiamante As Object, ByVal oMetodo As System.Reflection.MethodBase, ByRef arrParams As System.Collections.ArrayList, ByRef objRet As Object) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

End Class
