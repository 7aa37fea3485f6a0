Imports SytaVan.CLN__STD

''' <summary>
''' Base entity of a stock document: the open document in dsShared, its options and the services
''' that the document entities share.
''' </summary>
Public Class CLEMGDOCU

#Region " Fields "
    Public dttET As DataTable
    Public oApp As CLE__APP
    Public strDittaCorrente As String = ""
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
    ''' <summary>"COLUMN;" of a change to the value the cell already has: the column handlers skip its After step.</summary>
    Public strPrevCelValue As String = ""
    Public bRendiBloccantiAlertCLavoro As Boolean
    Public bTerzista As Boolean
    Public dttMOVCONA As DataTable
    Public strFSalcon As String = ""
    Public nTestCostoCaricoListino1 As Integer
    Public nTestCostoCaricoListino2 As Integer
    Public bDocNonModificabile As Boolean
    Public oCondCommerciali As NTSCondCommerciali
    Public bModPM As Boolean
    Public dsTabmaga As DataSet
    Public lModuliSupDittaDitt As Integer
    Public strNomeCampoArtico As String = ""
    Public bDocDaRetail As Boolean
    Public bEvadendoRiportaSempreDatiTrasp As Boolean
    Public bInImportRigheOrd As Boolean
    Public bProgrCambiato As Boolean
    Public lContoCF As Integer
    Public nControllaConcorrenzaOggetti As Integer
    Public strFDarave As String = ""
    Public strProgChiamante As String = ""
    Public bHasChangesET As Boolean
    Public dFCostorim As Decimal
    Public strTestSottoCostoQuando As String = ""
    Public BORDINI As Boolean
    Public bConsMultiEvasRigheOrdNote As Boolean
    Public bIgnoraMagTestata1Ordine As Boolean
    Public bInUnload As Boolean
    Public bModifCastScad As Boolean
    Public lConclpriv As Integer
    Public nContoNuoviDocQuale As Integer
    Public strFGestcost As String = ""
    Public strFPrevgrup As String = ""
    Public strTestSottoCosto As String = ""
    Public strTestSottoCostoModifica As String = ""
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
    Public strContrFidoInsolinInsDoc As String = ""
    Public strDaravedef As String = ""
    Public strDataInibisciArticoliDiversi As String = ""
    Public strElencoMagazzini As String = ""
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
    Public strNoteNuoviDocumenti As String = ""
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
    Public strAutoNumProt As String = ""
    Public strNetProDB As String = ""
    Public strOut As String = ""
    Public strTestSottoCostoTipo As String = ""
    Public strTestSottoCostoZero As String = ""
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
    Public strCalcPesi As String = ""
    Public strCalcolaSpeseTrasp As String = ""
    Public strDescrLinguaRifAcc As String = ""
    Public strInDuplicadocTiporkOrig As String = ""
    Public strPeacIvaInc2Fine As String = ""
    Public strPeacIvaInc3Fine As String = ""
    Public strPeveIvaInc2Fine As String = ""
    Public strPeveIvaInc3Fine As String = ""
    Public strRipartiSpeaccSuValstat As String = ""
    Public strTestEsist As String = ""
    Public strTestEsistArtTc As String = ""
    Public strTestEsistCome As String = ""
    Public strTestEsistQuando As String = ""
    Public strTestScomin As String = ""
    Public strTestSottoPWD As String = ""
    Public strVisMemList1 As String = ""
    Public strVisNoteConto As String = ""
    Public strVisNoteContoApertura As String = ""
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
    Public strCallPnfa As String = ""
    Public strDispMultiMag As String = ""
    Public strGLOBCalcPesi As String = ""
    Public strGLOBCalcolaSpeseTrasp As String = ""
    Public strGLOBContrFidoInsolinInsDoc As String = ""
    Public strGLOBDataInibisciArticoliDiversi As String = ""
    Public strGLOBNoteNuoviDocumenti As String = ""
    Public strGLOBTestEsist As String = ""
    Public strGLOBTestEsistArtTc As String = ""
    Public strGLOBTestEsistCome As String = ""
    Public strGLOBTestEsistQuando As String = ""
    Public strGLOBTestScomin As String = ""
    Public strGLOBTestSottoCosto As String = ""
    Public strGLOBTestSottoCostoModifica As String = ""
    Public strGLOBTestSottoCostoQuando As String = ""
    Public strGLOBTestSottoCostoTipo As String = ""
    Public strGLOBTestSottoCostoZero As String = ""
    Public strGLOBVisMemList1 As String = ""
    Public strGLOBVisNoteConto As String = ""
    Public strGLOBVisNoteContoApertura As String = ""
    ''' <summary>The data layer that Init creates: "BD__BASE" is CLD__BASE, a derived entity names its own ("BDVEBOLL").</summary>
    Public strNomeDal As String = "BD__BASE"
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
    Public strControlloPIvaCodFis As String = ""
    Public strOmaggiDesel As String = ""
    Public strPeveDatora As String = ""
    Public strProgName As String = ""
    Public strPromoNoStornoResi As String = ""
    Public strQuandoAgContropManca As String = ""
    Public strStampaRigaOmaggi As String = ""
    Public strTipValSemPf As String = ""
    Public strTipiRkNoPromozioni As String = ""
    Public strTipoListinoMat As String = ""
#End Region

    ''' <summary>
    ''' Sets the entity up: keeps the application object, the script engine and the common
    ''' services (oCleLbmenu, a CLELBMENU), creates the data layer named by strNomeDal ("BDxxxxxx"
    ''' is class CLDxxxxxx) into ocldBase and oCldDocu, and reads the company's record (oApp.Ditta),
    ''' the licence and the option on documents open in two places. The data layer runs in this
    ''' process: strTabella, bRemoting, strRemoteServer and strRemotePort are not used.
    ''' </summary>
    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Dim tpDal As Type
        Try
            oApp = App
            strDittaCorrente = oApp.Ditta
            oScript = oScriptEngine
            oCleComm = CType(oCleLbmenu, CLELBMENU)

            tpDal = GetType(CLEMGDOCU).Assembly.GetType(GetType(CLEMGDOCU).Namespace & ".CLD" & strNomeDal.Substring(2))
            If tpDal Is Nothing Then Throw New NTSException(oApp.Tr(Me, 0, "Strato dati |" & strNomeDal & "| inesistente."))
            ocldBase = CType(Activator.CreateInstance(tpDal), CLD__BASE)
            ocldBase.Init(oApp)
            oCldDocu = ocldBase

            ' The warehouses and the contropartite that the rows' checks look up.
            dsTabmaga = New DataSet
            dsTabmaga.Tables.Add(ocldBase.OpenRecordset("SELECT * FROM tabmaga"))
            dsTabmaga.Tables(0).TableName = "TABMAGA"
            dsTabcove = New DataSet
            dsTabcove.Tables.Add(ocldBase.OpenRecordset("SELECT * FROM tabcove"))
            dsTabcove.Tables(0).TableName = "TABCOVE"

            ' Sales (TABPEVE) and purchase (TABPEAC) settings: the VAT codes of the footer charges
            ' by date band, the art. 15 code, the start time of new documents, the default document type.
            With ocldBase.OpenRecordset("SELECT * FROM tabpeve WHERE tb_codpeve = 1").Rows(0)
                nPeveIvaInc = NTSCInt(!tb_ivainc)
                nPeveIvaInc2 = NTSCInt(!tb_ivainc2)
                nPeveIvaInc3 = NTSCInt(!tb_ivainc3)
                strPeveIvaInc2Fine = NTSCDate(!tb_dtfineinc2).ToShortDateString
                strPeveIvaInc3Fine = NTSCDate(!tb_dtfineinc3).ToShortDateString
                nPeveIva15 = NTSCInt(!tb_iva15)
                strPeveDatora = NTSCStr(!tb_datora)
                nGLOBPeveTipobf = NTSCInt(!tb_tipobf)
            End With
            With ocldBase.OpenRecordset("SELECT * FROM tabpeac WHERE tb_codpeac = 1").Rows(0)
                nPeacIvainc = NTSCInt(!tb_ivainc)
                nPeacIvaInc2 = NTSCInt(!tb_ivainc2)
                nPeacIvaInc3 = NTSCInt(!tb_ivainc3)
                strPeacIvaInc2Fine = NTSCDate(!tb_dtfineinc2).ToShortDateString
                strPeacIvaInc3Fine = NTSCDate(!tb_dtfineinc3).ToShortDateString
                nPeacIva15 = NTSCInt(!tb_iva15)
                nPeacScapro = NTSCInt(!tb_scapro)
                nGLOBPeacTipobf = NTSCInt(!tb_tipobf)
            End With
            ' The default document types start from these (LeggiRegistroDoc may set them per type).
            nPeveTipobf = nGLOBPeveTipobf
            nPeacTipobf = nGLOBPeacTipobf

            ' The company's record (TABANAZ, kept in dttAnaz): the last update of the stock
            ' progressives, the generic private customer's account, alphanumeric lots.
            If ocldBase.ValCodiceDb(strDittaCorrente, strDittaCorrente, "TABANAZ", "S", "", dttAnaz) Then
                With dttAnaz.Rows(0)
                    dtUlap = NTSCDate(!tb_dtulap)
                    lConclpriv = NTSCInt(!tb_conclpriv)
                    bLottoNew = (NTSCStr(!tb_lottonew) = "S")
                End With
            End If

            ' Posting to accounting after a save (ChiamaPnfa): "S" issued and received documents,
            ' "A" issued ones only, "P" received ones only, "N" none.
            strCallPnfa = ocldBase.GetSettingBus("OPZIONI", ".", ".", "CallPnfa", "N", " ", "N")
            bCallPnfa = (strCallPnfa <> "N")

            ' Module masks of the licence. Only the bits that the code names are read: 131072
            ' project management, 33554432 RSM models. TCO, retail, GPV and contracts have no bit
            ' here, so bModTCO, bModRET, bModGPV and bModCCC stay off.
            lModuliDittaDitt = ModuliDittaDitt(strDittaCorrente)
            lModuliExtDittaDitt = ModuliExtDittaDitt(strDittaCorrente)
            lModuliSupDittaDitt = ModuliSupDittaDitt(strDittaCorrente)
            bModPM = (lModuliDittaDitt And 131072) <> 0
            bModRSM = (lModuliDittaDitt And 33554432) <> 0

            ' What to do when the document being opened is already open elsewhere (see ApriDoc):
            ' -1 warn, 1 warn and forbid saving, 0 nothing.
            nControllaConcorrenzaOggetti = NTSCInt(ocldBase.GetSettingBus("OPZIONI", ".", ".", "ControllaConcorrenzaOggetti", "-1", " ", "-1"))
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Starts a new document in the tables of dsShared (bound by ApriDocumento): they are emptied
    ''' and TESTA and TESTAC get one row with the company, type, year, series and number given and
    ''' the defaults of their columns. The document date is today, or with bRiproponiDataDoc the
    ''' date of the last document saved (dtDataNewDoc). The column handlers do not run while the
    ''' rows are made.
    ''' </summary>
    Public Overridable Function NuovoDocumento(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Dim bNonValidarePrec As Boolean = bNonValidare
        Dim dtrET As DataRow
        Dim dtrETC As DataRow
        Try
            bNonValidare = True
            strDittaCorrente = strDitta
            dsShared.Clear()

            dtrET = dttET.NewRow
            dtrET("codditt") = strDitta
            dtrET("et_tipork") = strTipoDoc
            dtrET("et_anno") = nAnno
            dtrET("et_serie") = strSerie
            dtrET("et_numdoc") = lNumdoc
            If bRiproponiDataDoc And dtDataNewDoc <> Nothing Then
                dtrET("et_datdoc") = dtDataNewDoc
            Else
                dtrET("et_datdoc") = Date.Today
            End If
            ' The default bill/invoice type of issued or of received documents.
            dtrET("et_tipobf") = If(bDocEmesso, nPeveTipobf, nPeacTipobf)
            dttET.Rows.Add(dtrET)

            ' The contract slots start at 0, as ApriDoc makes the row of a document without one.
            dtrETC = dttETC.NewRow
            dtrETC("codditt") = strDitta
            dtrETC("tm_tipork") = strTipoDoc
            dtrETC("tm_anno") = nAnno
            dtrETC("tm_serie") = strSerie
            dtrETC("tm_numdoc") = lNumdoc
            For x As Integer = 1 To 20
                dtrETC("tm_ccontr_" & x.ToString) = 0
                dtrETC("tm_impcont_" & x.ToString) = 0
                dtrETC("tm_impcontv_" & x.ToString) = 0
            Next
            dttETC.Rows.Add(dtrETC)

            bNew = True
            bDocNonModificabile = False
            bDocumentLockNoSave = False
            bNonModificabileperPicking = False
            bDocRetail = False
            lContoCF = 0
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            bNonValidare = bNonValidarePrec
        End Try
    End Function

    ''' <summary>
    ''' Clears the state that belongs to the open document, before another is opened or made.
    ''' </summary>
    Public Overridable Function ResetVar() As Boolean
        Try
            bNew = False
            bHasChangesET = False
            bDocNonModificabile = False
            bDocumentLockNoSave = False
            bNonModificabileperPicking = False
            bDocRetail = False
            bModifCastScad = False
            bProgrCambiato = False
            bNuovoDaImportExport = False
            lContoCF = 0
            strPrevCelValue = ""
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Drops the changes not saved: an existing document goes back to what was read, a new one
    ''' (never saved) goes away with its rows.
    ''' </summary>
    Public Overridable Function RipristinaDocumento() As Boolean
        Try
            If bNew Then
                dsShared.Clear()
            Else
                dsShared.RejectChanges()
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Checks a row of CORPO before it is confirmed: its article must exist (the row took the
    ''' article's data when ec_codart was set, AfterColUpdate_CORPO_ec_codart).
    ''' </summary>
    Public Overridable Function CorpoBeforeUpdate(ByVal nRow As Integer) As Boolean
        Dim dtrRiga As DataRow
        Try
            dtrRiga = dttEC.Rows(nRow)
            If GetMemDttArti(NTSCStr(dtrRiga("ec_codart"))).Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", Tr("Codice articolo |" & NTSCStr(dtrRiga("ec_codart")) & "| inesistente.")))
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>After a row already in the document is confirmed: the document has changes.</summary>
    Public Overridable Function CorpoAfterUpdate(ByVal nRow As Integer) As Boolean
        bHasChangesET = True
        Return True
    End Function

    ''' <summary>After a new row is confirmed for the first time: the document has changes.</summary>
    Public Overridable Function CorpoAfterInsert(ByVal nRow As Integer) As Boolean
        bHasChangesET = True
        Return True
    End Function

    ''' <summary>After a row is deleted (dtrDeleted holds a copy of its values).</summary>
    Public Overridable Function CorpoAfterDelete(ByRef dtrDeleted As DataRow) As Boolean
        bHasChangesET = True
        Return True
    End Function
    ''' <summary>
    ''' Whether row nRow of CORPO may be deleted: not in a document locked at its opening (by
    ''' password or by a picking file).
    ''' </summary>
    Public Overridable Function CorpoTestPreCancella(ByVal nRow As Integer) As Boolean
        Try
            If bDocNonModificabile Then
                If bNonModificabileperPicking Then
                    ThrowRemoteEvent(New NTSEventArgs("", Tr("Impossibile eliminare la riga in quanto il documento è collegato ad un file di picking.")))
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", Tr("Impossibile eliminare la riga per blocco del documento con password nell'apertura.")))
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' The value of a row: price × quantity (× packs when ec_umprz is "S") / ec_perqta, less the
    ''' row discounts 1-6 and ec_scontp in cascade and ec_scontv, rounded; then less the header
    ''' discounts et_scont1, et_scont2 and et_scopag, rounded again. A document in another
    ''' currency gets the same value in that currency from ec_prezvalc.
    ''' </summary>
    Public Overridable Sub SettaValoriRiga(ByVal dtrEC As System.Data.DataRow)
        Dim nValuta As Integer
        Try
            nValuta = NTSCInt(dttET.Rows(0)("et_valuta"))
            dtrEC("ec_valore") = ValoreRiga(dtrEC, NTSCDec(dtrEC("ec_prezzo")), oCldDocu.TrovaNdec(0))
            If nValuta <> 0 Then
                dtrEC("ec_valorev") = ValoreRiga(dtrEC, NTSCDec(dtrEC("ec_prezvalc")), oCldDocu.TrovaNdec(nValuta))
            Else
                dtrEC("ec_valorev") = 0
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Private Function ValoreRiga(ByVal dtrEC As DataRow, ByVal dPrezzo As Decimal, ByVal nDec As Integer) As Decimal
        Dim dValore As Decimal
        Dim dtrET As DataRow = dttET.Rows(0)
        If NTSCStr(dtrEC("ec_umprz")) = "S" Then
            dValore = dPrezzo * NTSCDec(dtrEC("ec_colli")) / NTSCDec(dtrEC("ec_perqta"))
        Else
            dValore = dPrezzo * NTSCDec(dtrEC("ec_quant")) / NTSCDec(dtrEC("ec_perqta"))
        End If
        For i As Integer = 1 To 6
            dValore = dValore * (100 - NTSCDec(dtrEC("ec_scont" & i.ToString))) / 100
        Next
        dValore = ArrDbl(dValore * (100 - NTSCDec(dtrEC("ec_scontp"))) / 100 - NTSCDec(dtrEC("ec_scontv")), nDec)
        Return ArrDbl(dValore * (100 - NTSCDec(dtrET("et_scont1"))) / 100 _
                              * (100 - NTSCDec(dtrET("et_scont2"))) / 100 _
                              * (100 - NTSCDec(dtrET("et_scopag"))) / 100, nDec)
    End Function
    ''' <summary>
    ''' A document must have a date: an empty one (01/01/1900 or none) is refused and the cell
    ''' keeps its value.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_datdoc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If NTSCDate(e.ProposedValue) = IntSetDate("01/01/1900") Then
                ThrowRemoteEvent(New NTSEventArgs("", Tr("Indicare la data del documento.")))
                e.ProposedValue = e.Row("et_datdoc")
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' A new customer/supplier account: it must exist in ANAGRA, otherwise it is refused and the
    ''' cell keeps its value. Its row goes into dttEt_conto and its data into the header: the
    ''' description shown (xx_conto), the payment code, the price list and the header discounts,
    ''' and into the entity: its discount, commission and language classes.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_conto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim dttConto As DataTable = Nothing
        Try
            If Not oCldDocu.ValCodiceDb(NTSCInt(e.ProposedValue).ToString, strDittaCorrente, "ANAGRA", "N", "", dttConto) Then
                ThrowRemoteEvent(New NTSEventArgs("", Tr("Codice conto |" & NTSCInt(e.ProposedValue).ToString & "| inesistente.")))
                e.ProposedValue = e.Row("et_conto")
                Return False
            End If
            dttEt_conto = dttConto

            With dttEt_conto.Rows(0)
                lContoCF = NTSCInt(e.ProposedValue)
                lAgControp = NTSCInt(.Item("an_agcontrop"))
                nClscan = NTSCInt(.Item("an_clascon"))
                nClpran = NTSCInt(.Item("an_claprov"))
                nTabling = NTSCInt(.Item("an_codling"))

                e.Row("xx_tipo") = NTSCStr(.Item("an_tipo"))
                e.Row("xx_conto") = NTSCStr(.Item("an_descr1")) & " " & NTSCStr(.Item("an_descr2")) & vbCrLf & _
                    NTSCStr(.Item("an_indir")) & vbCrLf & NTSCStr(.Item("an_cap")) & " " & NTSCStr(.Item("an_citta")) & " (" & _
                    NTSCStr(.Item("an_prov")) & ")   (" & NTSCStr(.Item("an_stato")) & ")"
                e.Row("et_listino") = NTSCInt(.Item("an_listino"))
                e.Row("et_scont1") = NTSCDec(.Item("an_sconto1"))
                e.Row("et_scont2") = NTSCDec(.Item("an_sconto2"))
                e.Row("et_codpaga") = NTSCInt(.Item("an_codpag"))
            End With
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' New collection expenses: the totals are computed again. A value refused by the entity's
    ''' handler (which changes e.ProposedValue, too late for the cell) is put in the cell, whose
    ''' handlers then compute them.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_speinc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If NTSCDec(e.ProposedValue) <> NTSCDec(e.Row("et_speinc")) Then e.Row("et_speinc") = e.ProposedValue : Return True
            Return CalcolaTotali()
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' A new exchange rate: each row's price in account currency is converted again from its
    ''' price in the document's currency, its value computed again, and so the totals.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_cambio(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim nValuta As Integer
        Try
            nValuta = NTSCInt(e.Row("et_valuta"))
            If nValuta = 0 Then Return True
            For Each dtrRiga As DataRow In dttEC.Rows
                If dtrRiga.RowState = DataRowState.Deleted Then Continue For
                dtrRiga("ec_prezzo") = oCldDocu.ConvImpValuta(strDittaCorrente, True, NTSCDec(dtrRiga("ec_prezvalc")), nValuta, NTSCDate(e.Row("et_datdoc")), NTSCDec(e.ProposedValue), False)
                SettaValoriRiga(dtrRiga)
            Next
            Return CalcolaTotali()
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>A new paid amount: in a document in another currency its value in that currency follows.</summary>
    Public Overridable Function AfterColUpdate_TESTA_et_pagato(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim nValuta As Integer
        Try
            nValuta = NTSCInt(e.Row("et_valuta"))
            If nValuta <> 0 Then
                e.Row("et_pagatov") = oCldDocu.ConvImpEur(True, NTSCDec(e.ProposedValue), nValuta, NTSCDate(e.Row("et_datdoc")), NTSCDec(e.Row("et_cambio")), False)
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>A new payment code: the due dates are computed again on it.</summary>
    Public Overridable Function AfterColUpdate_TESTA_et_codpaga(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If NTSCInt(e.ProposedValue) = 0 Then Return True
            Return CalcolaScadenzeStandard()
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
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
    ''' <summary>
    ''' Binds the entity to the document loaded in ds under the names ApriDoc gives its tables:
    ''' dsShared, dttET (TESTA), dttETC (TESTAC), dttEC (CORPO), dttECIMP (CORPOIMP), dttLAVCENT,
    ''' dttMOVCLA, dttMOVMATR, dttMOVCONA, and with sizes dttECTC / dttECIMPTC. Adds the unbound
    ''' columns and hooks the column handlers of TESTA, TESTAC and CORPO (taken off the tables
    ''' bound before, so that none is hooked twice).
    ''' </summary>
    Public Overridable Function ApriDocumento(ByRef ds As DataSet) As Boolean
        Try
            If dttET IsNot Nothing Then
                RemoveHandler dttET.ColumnChanging, AddressOf BeforeColUpdate_TESTA
                RemoveHandler dttET.ColumnChanged, AddressOf AfterColUpdate_TESTA
                RemoveHandler dttETC.ColumnChanging, AddressOf BeforeColUpdate_TESTAC
                RemoveHandler dttETC.ColumnChanged, AddressOf AfterColUpdate_TESTAC
                RemoveHandler dttEC.ColumnChanging, AddressOf BeforeColUpdate_CORPO
                RemoveHandler dttEC.ColumnChanged, AddressOf AfterColUpdate_CORPO
            End If

            dsShared = ds
            dttET = ds.Tables("TESTA")
            dttETC = ds.Tables("TESTAC")
            dttEC = ds.Tables("CORPO")
            dttECIMP = ds.Tables("CORPOIMP")
            dttECTC = ds.Tables("CORPOTC")
            dttECIMPTC = ds.Tables("CORPOIMPTC")
            dttLAVCENT = ds.Tables("LAVCENT")
            dttMOVCLA = ds.Tables("MOVCLA")
            dttMOVMATR = ds.Tables("MOVMATR")
            dttMOVCONA = ds.Tables("MOVCONA")

            AggiungiColonneUnbound(ds)

            AddHandler dttET.ColumnChanging, AddressOf BeforeColUpdate_TESTA
            AddHandler dttET.ColumnChanged, AddressOf AfterColUpdate_TESTA
            AddHandler dttETC.ColumnChanging, AddressOf BeforeColUpdate_TESTAC
            AddHandler dttETC.ColumnChanged, AddressOf AfterColUpdate_TESTAC
            AddHandler dttEC.ColumnChanging, AddressOf BeforeColUpdate_CORPO
            AddHandler dttEC.ColumnChanged, AddressOf AfterColUpdate_CORPO
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Adds to the document's tables the columns that are not stored but that the code reads,
    ''' when they are not there yet: the descriptions of the header's codes (TESTA, TESTAC) and,
    ''' on the rows (CORPO, CORPOIMP), the data of their causali and articles. The rows already
    ''' there get them as the column handlers give them to a new row: the header's causale
    ''' description; each row the data of its causali, warehouses and article (SettaDatiRiga).
    ''' MOVCONA gets the description and units of the CONAI article (xx_codart, xx_unmis) that
    ''' ScriviRigaConai writes.
    ''' </summary>
    Public Overridable Sub AggiungiColonneUnbound(ByRef ds As DataSet)
        Dim bNonValidarePrec As Boolean = bNonValidare
        Dim strDescr As String = ""
        Try
            bNonValidare = True
            For Each strCol As String In {"xx_tipo", "xx_conto", "xx_causale", "xx_causcap", "xx_codntra", "xx_codport", "xx_codrsta", "xx_coderog", "xx_codmodi"}
                If Not ds.Tables("TESTA").Columns.Contains(strCol) Then ds.Tables("TESTA").Columns.Add(strCol, GetType(String))
            Next
            For Each strCol As String In {"xx_codtes", "xx_codtes2", "xx_codtes3", "xx_codtes4", "xx_codtes5", "xx_codtes6"}
                If Not ds.Tables("TESTAC").Columns.Contains(strCol) Then ds.Tables("TESTAC").Columns.Add(strCol, GetType(String))
            Next
            For Each dttRighe As DataTable In {ds.Tables("CORPO"), ds.Tables("CORPOIMP")}
                For Each strCol As String In {"xxo_causale", "xxo_causale2", "xxo_testci", "xxo_testci2", "xxo_tipcaum", "xxo_tipcaum2", "xxo_flclavo", "xxo_flclavo2", _
                                              "xxo_gescomm", "xxo_gesfasi", "xxo_geslotti", "xxo_gesubic", "xxo_gestmatr", "xxo_tipoopz", "xxo_lottox", "xxo_tctagliaf", _
                                              "xxo_darave", "xxo_prevgrup", "xxo_gestcost", "xxo_pmtaskid"}
                    If Not dttRighe.Columns.Contains(strCol) Then dttRighe.Columns.Add(strCol, GetType(String))
                Next
                For Each strCol As String In {"xxo_causec", "xxo_esist", "xxo_esist2", "xxo_codcacadd", "xxo_codcacadd2", "xxo_codcacalv", "xxo_codcacalv2", "xxo_codtagl", "xxo_tcindtaglf"}
                    If Not dttRighe.Columns.Contains(strCol) Then dttRighe.Columns.Add(strCol, GetType(Integer))
                Next
                For Each strCol As String In {"xxo_valrigaic", "xxo_pmqtadisda", "xxo_pmvaldisda", "xxo_pmqtares", "xxo_pmvalres", "xxo_pmqtarim", "xxo_pmvalrim"}
                    If Not dttRighe.Columns.Contains(strCol) Then dttRighe.Columns.Add(strCol, GetType(Decimal))
                Next
                For Each strCol As String In {"xxo_orultagg", "xxo_npultagg"}
                    If Not dttRighe.Columns.Contains(strCol) Then dttRighe.Columns.Add(strCol, GetType(Date))
                Next

                For Each dtrRiga As DataRow In dttRighe.Rows
                    If dtrRiga.RowState <> DataRowState.Deleted Then SettaDatiRiga(dtrRiga)
                Next
            Next
            For Each strCol As String In {"xx_codart", "xx_unmis"}
                If Not ds.Tables("MOVCONA").Columns.Contains(strCol) Then ds.Tables("MOVCONA").Columns.Add(strCol, GetType(String))
            Next

            For Each dtrTesta As DataRow In ds.Tables("TESTA").Rows
                If oCldDocu.ValCodiceDb(NTSCStr(dtrTesta("et_causale")), strDittaCorrente, "TABCAUM", "N", strDescr) Then dtrTesta("xx_causale") = strDescr
                If oCldDocu.ValCodiceDb(NTSCStr(dtrTesta("et_causcap")), strDittaCorrente, "TABCAUM", "N", strDescr) Then dtrTesta("xx_causcap") = strDescr
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            bNonValidare = bNonValidarePrec
        End Try
    End Sub
    ''' <summary>
    ''' The unbound data of a row (CORPO, CORPOIMP): of its ec_causale and ec_causale2 (TABCAUM),
    ''' the type of its two warehouses (SettaTipoMagazziniRiga) and its article's flags
    ''' (SettaFlagArticoloRiga).
    ''' </summary>
    Public Overridable Sub SettaDatiRiga(ByVal dtrRiga As DataRow)
        Dim dttCaum As DataTable = Nothing
        Dim strDescr As String = ""
        If oCldDocu.ValCodiceDb(NTSCStr(dtrRiga("ec_causale")), strDittaCorrente, "TABCAUM", "N", strDescr, dttCaum) Then
            dtrRiga("xxo_causale") = strDescr
            dtrRiga("xxo_causec") = dttCaum.Rows(0)("tb_causec")
            dtrRiga("xxo_testci") = dttCaum.Rows(0)("tb_testci")
            dtrRiga("xxo_esist") = dttCaum.Rows(0)("tb_esist")
            dtrRiga("xxo_tipcaum") = dttCaum.Rows(0)("tb_tipcaum")
            dtrRiga("xxo_codcacadd") = dttCaum.Rows(0)("tb_codcacadd")
            dtrRiga("xxo_codcacalv") = dttCaum.Rows(0)("tb_codcacalv")
        End If
        If oCldDocu.ValCodiceDb(NTSCStr(dtrRiga("ec_causale2")), strDittaCorrente, "TABCAUM", "N", strDescr, dttCaum) Then
            dtrRiga("xxo_causale2") = strDescr
            dtrRiga("xxo_testci2") = dttCaum.Rows(0)("tb_testci")
            dtrRiga("xxo_esist2") = dttCaum.Rows(0)("tb_esist")
            dtrRiga("xxo_tipcaum2") = dttCaum.Rows(0)("tb_tipcaum")
            dtrRiga("xxo_codcacadd2") = dttCaum.Rows(0)("tb_codcacadd")
            dtrRiga("xxo_codcacalv2") = dttCaum.Rows(0)("tb_codcacalv")
        End If
        SettaTipoMagazziniRiga(dtrRiga)
        SettaFlagArticoloRiga(dtrRiga, GetMemDttArti(NTSCStr(dtrRiga("ec_codart"))))
    End Sub
    ''' <summary>
    ''' Totals of the document from its rows, each valued again from its price (SettaValoriRiga):
    ''' et_totmerce(v) is the rows' value; the VAT breakdown (et_codiva_n, et_imponib_n,
    ''' et_imponibv_n, et_imposta_n, up to 8 codes in the order the rows use them) takes each
    ''' row's value on its ec_codiva, transport, packing and collection charges on the charges' VAT
    ''' code of the document date and stamps on the art. 15 code (the charges' code when none);
    ''' et_totdoc(v) is taxable plus tax. Amounts are rounded to the decimals of their currency,
    ''' the tax per code on its summed taxable. In a VAT-included document (et_scorpo "S") a code
    ''' sums the rows' VAT-included values (xxo_valrigaic; the charges too with the option
    ''' bSpesePiedeIvateDocScorporo) and the tax is taken out of that sum. The contropartite
    ''' breakdown of TESTAC (tm_ccontr_n, tm_impcont_n, tm_impcontv_n, up to 20) takes each row's
    ''' value on its ec_controp, the charges apart (as ControllaCastelletti compares them). With
    ''' et_flscdb "S" the breakdowns were typed by hand and stay as they are.
    ''' oParamSalvaDocumento: no caller reads it.
    ''' </summary>
    Public Overridable Function CalcolaTotali(Optional ByRef oParamSalvaDocumento As CLELBMENU.OutTestata = Nothing) As Boolean
        Dim n As Integer
        Dim nCodivaSpese As Integer
        Dim nCodivaBolli As Integer
        Dim dAliq As Decimal
        Dim dTotdoc As Decimal = 0
        Dim dTotdocv As Decimal = 0
        Dim aLordo(8) As Decimal
        Dim dttCiva As DataTable = Nothing
        Try
            Dim dtrT As DataRow = dttET.Rows(0)
            Dim bManuale As Boolean = (NTSCStr(dtrT("et_flscdb")) = "S")
            Dim bScorporo As Boolean = (NTSCStr(dtrT("et_scorpo")) = "S")
            Dim nDec As Integer = oCldDocu.TrovaNdec(0)
            Dim nDecV As Integer = oCldDocu.TrovaNdec(NTSCInt(dtrT("et_valuta")))
            Dim dtDatdoc As Date = NTSCDate(dtrT("et_datdoc"))

            Dim dtrC As DataRow = dttETC.Rows(0)

            ' Adds an amount to the slot of its code in a breakdown of dtr (columns aCol(0), aCol(1),
            ' aCol(2) & slot: code, amount, amount in currency; nSlotMax slots; aCol(3) names the
            ' codes), taking the first free slot for a new code. Returns the slot.
            Dim AggiungiCastelletto As Func(Of DataRow, String(), Integer, Integer, Decimal, Decimal, Integer) = _
                Function(dtr As DataRow, aCol As String(), nSlotMax As Integer, nCodice As Integer, dImp As Decimal, dImpv As Decimal) As Integer
                    For nSlot As Integer = 1 To nSlotMax
                        If NTSCInt(dtr(aCol(0) & nSlot)) = 0 Then dtr(aCol(0) & nSlot) = nCodice
                        If NTSCInt(dtr(aCol(0) & nSlot)) = nCodice Then
                            dtr(aCol(1) & nSlot) = NTSCDec(dtr(aCol(1) & nSlot)) + dImp
                            dtr(aCol(2) & nSlot) = NTSCDec(dtr(aCol(2) & nSlot)) + dImpv
                            Return nSlot
                        End If
                    Next
                    Throw New NTSException(oApp.Tr(Me, 0, "Il documento ha più di " & nSlotMax & " codici " & aCol(3) & ": il codice |" & nCodice & "| non trova posto nel castelletto."))
                End Function
            ' Adds an amount to the slot of its VAT code; a VAT-included amount (dLordo) goes apart.
            Dim AggiungiImponibile As Action(Of Integer, Decimal, Decimal, Decimal) = _
                Sub(nCodiva As Integer, dImp As Decimal, dImpv As Decimal, dLordo As Decimal)
                    If bManuale Or nCodiva = 0 Or (dImp = 0 And dImpv = 0 And dLordo = 0) Then Return
                    aLordo(AggiungiCastelletto(dtrT, {"et_codiva_", "et_imponib_", "et_imponibv_", "IVA"}, 8, nCodiva, dImp, dImpv)) += dLordo
                End Sub

            If Not bManuale Then
                For n = 1 To 8
                    dtrT("et_codiva_" & n) = 0 : dtrT("et_imponib_" & n) = 0 : dtrT("et_imponibv_" & n) = 0 : dtrT("et_imposta_" & n) = 0
                Next
                For n = 1 To 20
                    dtrC("tm_ccontr_" & n) = 0 : dtrC("tm_impcont_" & n) = 0 : dtrC("tm_impcontv_" & n) = 0
                Next
            End If
            dtrT("et_totmerce") = 0 : dtrT("et_totmercev") = 0
            For Each dtrRiga As DataRow In dttEC.Rows
                If dtrRiga.RowState = DataRowState.Deleted Then Continue For
                SettaValoriRiga(dtrRiga)
                dtrT("et_totmerce") = NTSCDec(dtrT("et_totmerce")) + NTSCDec(dtrRiga("ec_valore"))
                dtrT("et_totmercev") = NTSCDec(dtrT("et_totmercev")) + NTSCDec(dtrRiga("ec_valorev"))
                If bScorporo Then
                    AggiungiImponibile(NTSCInt(dtrRiga("ec_codiva")), 0, NTSCDec(dtrRiga("ec_valorev")), NTSCDec(dtrRiga("xxo_valrigaic")))
                Else
                    AggiungiImponibile(NTSCInt(dtrRiga("ec_codiva")), NTSCDec(dtrRiga("ec_valore")), NTSCDec(dtrRiga("ec_valorev")), 0)
                End If
                If Not bManuale And NTSCInt(dtrRiga("ec_controp")) <> 0 Then AggiungiCastelletto(dtrC, {"tm_ccontr_", "tm_impcont_", "tm_impcontv_", "contropartita"}, 20, NTSCInt(dtrRiga("ec_controp")), NTSCDec(dtrRiga("ec_valore")), NTSCDec(dtrRiga("ec_valorev")))
            Next
            dtrT("et_totmerce") = ArrDbl(NTSCDec(dtrT("et_totmerce")), nDec)
            dtrT("et_totmercev") = ArrDbl(NTSCDec(dtrT("et_totmercev")), nDecV)

            ' The charges' VAT code by date band, as TestPreSalvaTestmag checks it.
            If bDocEmesso Then
                nCodivaSpese = If(dtDatdoc < NTSCDate(strPeveIvaInc3Fine), nPeveIvaInc3, If(dtDatdoc < NTSCDate(strPeveIvaInc2Fine), nPeveIvaInc2, nPeveIvaInc))
                nCodivaBolli = nPeveIva15
            Else
                nCodivaSpese = If(dtDatdoc < NTSCDate(strPeacIvaInc3Fine), nPeacIvaInc3, If(dtDatdoc < NTSCDate(strPeacIvaInc2Fine), nPeacIvaInc2, nPeacIvainc))
                nCodivaBolli = nPeacIva15
            End If
            If nCodivaBolli = 0 Then nCodivaBolli = nCodivaSpese
            Dim dSpese As Decimal = NTSCDec(dtrT("et_speacc")) + NTSCDec(dtrT("et_speimb")) + NTSCDec(dtrT("et_speinc"))
            Dim bSpeseLorde As Boolean = bScorporo And oApp.oGvar.bSpesePiedeIvateDocScorporo
            AggiungiImponibile(nCodivaSpese, If(bSpeseLorde, 0, dSpese), NTSCDec(dtrT("et_speaccv")) + NTSCDec(dtrT("et_speimbv")) + NTSCDec(dtrT("et_speincv")), If(bSpeseLorde, dSpese, 0))
            AggiungiImponibile(nCodivaBolli, NTSCDec(dtrT("et_bolli")), NTSCDec(dtrT("et_bolliv")), 0)

            For n = 1 To 8
                If NTSCInt(dtrT("et_codiva_" & n)) = 0 Then Exit For
                If Not oCldDocu.ValCodiceDb(NTSCInt(dtrT("et_codiva_" & n)).ToString, strDittaCorrente, "TABCIVA", "N", "", dttCiva) Then
                    Throw New NTSException(oApp.Tr(Me, 0, "Codice IVA |" & NTSCInt(dtrT("et_codiva_" & n)) & "| inesistente."))
                End If
                dAliq = NTSCDec(dttCiva.Rows(0)("tb_aliq"))
                Dim dImpostaLordo As Decimal = ArrDbl(aLordo(n) * dAliq / (100 + dAliq), nDec)
                Dim dNetto As Decimal = ArrDbl(NTSCDec(dtrT("et_imponib_" & n)), nDec)
                dtrT("et_imponib_" & n) = dNetto + aLordo(n) - dImpostaLordo
                dtrT("et_imponibv_" & n) = ArrDbl(NTSCDec(dtrT("et_imponibv_" & n)), nDecV)
                If Not bManuale Then dtrT("et_imposta_" & n) = ArrDbl(dNetto * dAliq / 100, nDec) + dImpostaLordo
                dTotdoc += NTSCDec(dtrT("et_imponib_" & n)) + NTSCDec(dtrT("et_imposta_" & n))
                dTotdocv += NTSCDec(dtrT("et_imponibv_" & n)) + ArrDbl(NTSCDec(dtrT("et_imponibv_" & n)) * dAliq / 100, nDecV)
            Next
            dtrT("et_totdoc") = dTotdoc
            dtrT("et_totdocv") = dTotdocv
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Due dates of the document from its payment code (TABPAGA): tb_numrate instalments (1 to 8)
    ''' of type tb_tippaga, the first tb_ggprimarata days after the start date and the others
    ''' tb_ggtrarate days apart, moved to the end of their month when tb_decpaga is 2. The start is
    ''' et_datpar when set and bCalcolaScadUsaSempreDatdoc is off, else et_datdoc. The amount still
    ''' due (total less paid, discount and gifts, in both currencies) is split evenly and the last
    ''' instalment takes the rounding. bDaApriScadenze (opening them for editing) keeps the
    ''' instalments already there.
    ''' </summary>
    Public Overridable Function CalcolaScadenzeStandard(Optional ByVal bDaApriScadenze As Boolean = False) As Boolean
        Dim dttPaga As DataTable = Nothing
        Try
            Dim dtrT As DataRow = dttET.Rows(0)
            If bDaApriScadenze And Not IsDBNull(dtrT("et_datsca_1")) Then Return True
            For n As Integer = 1 To 8
                dtrT("et_tippaga_" & n) = 0 : dtrT("et_datsca_" & n) = DBNull.Value : dtrT("et_impsca_" & n) = 0 : dtrT("et_impscav_" & n) = 0
            Next
            Dim dImporto As Decimal = NTSCDec(dtrT("et_totdoc")) - NTSCDec(dtrT("et_pagato")) - NTSCDec(dtrT("et_pagato2")) - NTSCDec(dtrT("et_abbuono")) - NTSCDec(dtrT("et_totomag"))
            Dim dImportov As Decimal = NTSCDec(dtrT("et_totdocv")) - NTSCDec(dtrT("et_pagatov")) - NTSCDec(dtrT("et_abbuonov")) - NTSCDec(dtrT("et_totomagv"))
            If dImporto = 0 And dImportov = 0 Then Return True
            If Not oCldDocu.ValCodiceDb(NTSCInt(dtrT("et_codpaga")).ToString, strDittaCorrente, "TABPAGA", "N", "", dttPaga) Then Return True

            Dim nRate As Integer = Math.Min(Math.Max(NTSCInt(dttPaga.Rows(0)("tb_numrate")), 1), 8)
            Dim nDec As Integer = oCldDocu.TrovaNdec(0)
            Dim nDecV As Integer = oCldDocu.TrovaNdec(NTSCInt(dtrT("et_valuta")))
            Dim dtInizio As Date = NTSCDate(dtrT("et_datdoc"))
            If Not bCalcolaScadUsaSempreDatdoc And NTSCDate(dtrT("et_datpar")) > IntSetDate("01/01/1900") Then dtInizio = NTSCDate(dtrT("et_datpar"))
            Dim dRata As Decimal
            Dim dRatav As Decimal
            For n As Integer = 1 To nRate
                Dim dtScad As Date = dtInizio.AddDays(NTSCInt(dttPaga.Rows(0)("tb_ggprimarata")) + (n - 1) * NTSCInt(dttPaga.Rows(0)("tb_ggtrarate")))
                If NTSCInt(dttPaga.Rows(0)("tb_decpaga")) = 2 Then dtScad = New Date(dtScad.Year, dtScad.Month, Date.DaysInMonth(dtScad.Year, dtScad.Month))
                dRata = If(n < nRate, ArrDbl(dImporto / nRate, nDec), dImporto - (nRate - 1) * ArrDbl(dImporto / nRate, nDec))
                dRatav = If(n < nRate, ArrDbl(dImportov / nRate, nDecV), dImportov - (nRate - 1) * ArrDbl(dImportov / nRate, nDecV))
                dtrT("et_tippaga_" & n) = NTSCInt(dttPaga.Rows(0)("tb_tippaga"))
                dtrT("et_datsca_" & n) = dtScad
                dtrT("et_impsca_" & n) = dRata
                dtrT("et_impscav_" & n) = dRatav
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Art. 62: an issued document for a customer with a perishable-goods payment code
    ''' (an_codpagadet) takes that code in place of the customer's normal one (an_codpag) when it
    ''' is the perishable part of a split (bDocArtDeterior) or all its articles are perishable
    ''' (ar_deterior "S"), and goes back to the normal code otherwise. A code chosen by hand, other
    ''' than those two, is kept.
    ''' </summary>
    Public Overridable Sub CambiaFormaDiPagamento(ByVal bDocArtDeterior As Boolean)
        Dim dttAn As DataTable = Nothing
        Dim dttArt As DataTable = Nothing
        Try
            If Not bDocEmesso Then Return
            If Not oCldDocu.ValCodiceDb(NTSCStr(dttET.Rows(0)("et_conto")), strDittaCorrente, "ANAGRA", "N", "", dttAn) Then Return
            If NTSCInt(dttAn.Rows(0)("an_codpagadet")) = 0 Then Return

            Dim bDeterior As Boolean = bDocArtDeterior
            If Not bDeterior Then
                For Each dtrRiga As DataRow In dttEC.Rows
                    If dtrRiga.RowState = DataRowState.Deleted Then Continue For
                    If Not oCldDocu.ValCodiceDb(NTSCStr(dtrRiga("ec_codart")), strDittaCorrente, "ARTICO", "S", "", dttArt) Then Continue For
                    bDeterior = (NTSCStr(dttArt.Rows(0)("ar_deterior")) = "S")
                    If Not bDeterior Then Exit For
                Next
            End If

            With dttET.Rows(0)
                If bDeterior And NTSCInt(.Item("et_codpaga")) = NTSCInt(dttAn.Rows(0)("an_codpag")) Then
                    .Item("et_codpaga") = NTSCInt(dttAn.Rows(0)("an_codpagadet"))
                ElseIf Not bDeterior And NTSCInt(.Item("et_codpaga")) = NTSCInt(dttAn.Rows(0)("an_codpagadet")) Then
                    .Item("et_codpaga") = NTSCInt(dttAn.Rows(0)("an_codpag"))
                End If
            End With
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' The date the payment terms of a document run from (et_datapag), taken as
    ''' CalcolaScadenzeStandard takes it: the departure date strDatpar when there is one and
    ''' bCalcolaScadUsaSempreDatdoc is off, otherwise the document date strDatdoc. Every document
    ''' type (strTipork) takes it the same way.
    ''' </summary>
    Public Overridable Function CalcolaDataScadenza(ByVal strTipork As String, ByVal strDatpar As String, ByVal strDatdoc As String) As String
        Try
            If Not bCalcolaScadUsaSempreDatdoc And NTSCDate(strDatpar) > IntSetDate("01/01/1900") Then Return NTSCDate(strDatpar).ToShortDateString
            Return NTSCDate(strDatdoc).ToShortDateString
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>True when the payment code is a cash one (TABPAGA tb_tippaga 5).</summary>
    Public Overridable Function VerificaCodicePagamentoContanti(ByVal nCodpaga As Integer) As Boolean
        Dim dttPaga As DataTable = Nothing
        If Not oCldDocu.ValCodiceDb(nCodpaga.ToString, strDittaCorrente, "TABPAGA", "N", "", dttPaga) Then Return False
        Return NTSCInt(dttPaga.Rows(0)("tb_tippaga")) = 5
    End Function
    ''' <summary>
    ''' The next number of the numbering of strTipork (the type that numbers the document: "A"
    ''' for D, E, N, ...), series strSerie and year nAnno of the current company, as the data layer
    ''' reads it; the numbering is not moved on (the save does that).
    ''' </summary>
    Public Overridable Function LegNuma(ByVal strTipork As String, ByVal strSerie As String, ByVal nAnno As Integer) As Integer
        Try
            Return CType(oCldDocu, CLDVEBOLL).LegNuma(strDittaCorrente, strTipork, strSerie, nAnno, False)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' A series cut to its length of at most 3 characters (with a message when it is cut). A
    ''' series that refers to another document (bLotto) is " " when empty, as documents store it.
    ''' </summary>
    Public Overridable Function TestSerieMaxLen(ByVal strSerie As String, ByVal bLotto As Boolean) As String
        Const nMaxLen As Integer = 3
        Try
            If strSerie.Length > nMaxLen Then
                ThrowRemoteEvent(New NTSEventArgs("", Tr("La serie '|" & strSerie & "|' supera la lunghezza massima di |" & nMaxLen.ToString & "| caratteri: viene troncata.")))
                strSerie = strSerie.Substring(0, nMaxLen)
            End If
            If bLotto And strSerie = "" Then strSerie = " "
            Return strSerie
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' The company offset account to use for the document's customer: the one that the
    ''' customer's group (lAgControp, an_agcontrop) maps nControp to in TABAGCO. Without a group
    ''' it is nControp; when the group does not map it, nControp again, or 0 (no offset) if the
    ''' option QuandoAgcontropManca is not "0".
    ''' </summary>
    Public Overridable Function CoveAggControp(ByVal nControp As Integer) As Integer
        If lAgControp = 0 Or nControp = 0 Then Return nControp
        Dim dttAgco As DataTable = oCldDocu.OpenRecordset("SELECT tb_covagg FROM tabagco WHERE tb_codagco = @p0 AND tb_codcove = @p1", lAgControp, nControp)
        If dttAgco.Rows.Count > 0 Then Return NTSCInt(dttAgco.Rows(0)("tb_covagg"))
        Return If(NTSCStr(strQuandoAgContropManca) = "0", nControp, 0)
    End Function
    ''' <summary>
    ''' Check digit of a PVR (Swiss payment slip) number: modulo 10, recursive. Characters other
    ''' than digits are skipped.
    ''' </summary>
    Public Overridable Function CalcolaPVRCheck(ByVal strNumero As String) As String
        Dim aTabella() As Integer = {0, 9, 4, 6, 8, 2, 7, 1, 3, 5}
        Dim nRiporto As Integer = 0
        For Each cCifra As Char In strNumero
            If Char.IsDigit(cCifra) Then nRiporto = aTabella((nRiporto + AscW(cCifra) - AscW("0"c)) Mod 10)
        Next
        Return ((10 - nRiporto) Mod 10).ToString
    End Function
    ''' <summary>Marks a new document with the time and operator that created it.</summary>
    Public Overridable Sub SettaDatiCreazione()
        dttET.Rows(0)("et_datcrea") = dttET.Rows(0)("et_ultagg")
        dttET.Rows(0)("et_opcrea") = oApp.User.Nome
    End Sub
    ''' <summary>
    ''' With the option ConfermacompilazioneSchedaTrasp, an issued document whose transport sheet
    ''' (SCHETRASP) is still empty asks whether to fill it in: "YES" returns True (the host opens
    ''' it), "NO" False, "CANCEL" False with bChiamatoCA set (the save stops). bSalvataggio: every
    ''' caller passes True.
    ''' </summary>
    Public Overridable Function CheckAperturaSchetrasp(ByVal bSalvataggio As Boolean, ByRef bChiamatoCA As Boolean) As Boolean
        bChiamatoCA = False
        If Not bConfermacompilazioneSchedaTrasp Or Not bDocEmesso Then Return False
        If dsShared.Tables.Contains("SCHETRASP") AndAlso dsShared.Tables("SCHETRASP").Rows.Count > 0 Then Return False
        Dim oEvento As New NTSEventArgs("MSG_YESNOCANC", oApp.Tr(Me, 0, "La scheda di trasporto del documento non è compilata. Compilarla ora?"))
        ThrowRemoteEvent(oEvento)
        bChiamatoCA = (oEvento.RetValue = "CANCEL")
        Return oEvento.RetValue = "YES"
    End Function
    ''' <summary>
    ''' Credit check of customer lConto: its due dates still open (SCADEN) plus this document's
    ''' total must stay within its credit (an_fido, 0 = none), and no open due date may be unpaid
    ''' (sc_insolu "S"). When they fail, the customer is blocked in its record (an_blocco "S"),
    ''' the reason is shown and bControlFido is set. Once a save has been refused (bBloccato) the
    ''' customer stays refused until it is unblocked in its record.
    ''' </summary>
    Public Overridable Sub CheckFidoInsol(ByVal bBloccato As Boolean, ByVal lConto As Integer, ByRef dttTesta As DataTable, ByRef bControlFido As Boolean)
        Dim dttAn As DataTable = Nothing
        Try
            bControlFido = False
            If Not oCldDocu.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dttAn) Then Return
            If bBloccato Then
                bControlFido = (NTSCStr(dttAn.Rows(0)("an_blocco")) <> "N")
                Return
            End If
            Dim dttScad As DataTable = oCldDocu.OpenRecordset("SELECT TOTAL(sc_importo) AS esposto, TOTAL(sc_insolu = 'S') AS insoluti FROM scaden" & _
                                                             " WHERE codditt = @p0 AND sc_conto = @p1 AND sc_flsaldato <> 'S'", strDittaCorrente, lConto)
            Dim dEsposto As Decimal = NTSCDec(dttScad.Rows(0)("esposto")) + NTSCDec(dttTesta.Rows(0)("et_totdoc"))
            Dim dFido As Decimal = NTSCDec(dttAn.Rows(0)("an_fido"))
            Dim nInsoluti As Integer = NTSCInt(dttScad.Rows(0)("insoluti"))
            If nInsoluti = 0 And (dFido = 0 Or dEsposto <= dFido) Then Return

            bControlFido = True
            oCldDocu.Esegui("UPDATE anagra SET an_blocco = 'S' WHERE codditt = @p0 AND an_conto = @p1", strDittaCorrente, lConto)
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Cliente |" & lConto & "|: fido |" & dFido.ToString(oApp.FormatImporti) & _
                                                             "|, esposizione con questo documento |" & dEsposto.ToString(oApp.FormatImporti) & "|, rate insolute |" & nInsoluti & "|.")))
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' The last check on opening a document: its link to the CRM, a module that the licence
    ''' keeps off, so there is nothing that could stop the opening.
    ''' </summary>
    Public Overridable Function CheckCrm(ByVal bRipristina As Boolean) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Loads the customer's contracts valid at the promotion date. Contracts belong to the
    ''' contracts module (bModCCC), which no licence turns on: without it there is nothing to load.
    ''' </summary>
    Public Overridable Sub CaricaContrattiCliente()
        Try
            If Not bModCCC Then Return
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' The contract code that the header may keep in strCampoCodice, its description going into
    ''' strCampoDescr. Contracts belong to the commercial-contracts module (bModCCC), which the
    ''' licence keeps off: no code is a valid contract, so a code other than 0 is refused and 0 is
    ''' returned.
    ''' </summary>
    Public Overridable Function ValidaContratto(ByVal dtrTesta As DataRow, ByVal lCodtes As Integer, ByVal strCampoCodice As String, ByVal strCampoDescr As String) As Integer
        Try
            If lCodtes <> 0 Then ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Codice contratto |" & lCodtes.ToString & "| non valido.")))
            dtrTesta(strCampoDescr) = ""
            Return 0
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Checks before saving that every document type shares: rows at quantity zero (unless the
    ''' option DisabilitaMsgQuantZero) and, with the option MsgPrezzoZeroFinale and not
    ''' DisabilitaMsgPrezzoZero, rows at price zero (types T and U have their own check) are
    ''' listed and the user is asked whether to save them; "NO" refuses. Description rows ("D")
    ''' and kit rows "A" and "T" are left out.
    ''' </summary>
    Public Overridable Function TestPreSalvaSTD() As Boolean
        Dim strTipork As String = NTSCStr(dttET.Rows(0)("et_tipork"))
        Dim aControlli As New List(Of String())
        Try
            If Not bDisabilitaMsgQuantZero Then aControlli.Add({"ec_quant = 0", "quantità"})
            If bMsgPrezzoZeroFinale And Not bDisabilitaMsgPrezzoZero And strTipork <> "T" And strTipork <> "U" Then aControlli.Add({"ec_prezzo = 0", "prezzo"})
            For Each aControllo As String() In aControlli
                Dim aRighe() As DataRow = dttEC.Select(aControllo(0) & " AND ec_codart <> 'D' AND ec_flkit NOT IN ('A', 'T')")
                If aRighe.Length = 0 Then Continue For
                Dim strMsg As String = oApp.Tr(Me, 0, "Attenzione!" & vbCrLf & "Le seguenti righe del documento hanno |" & aControllo(1) & "| a zero:")
                For Each dtrRiga As DataRow In aRighe
                    strMsg &= vbCrLf & oApp.Tr(Me, 0, " . Riga |" & NTSCInt(dtrRiga("ec_riga")) & "|, articolo |" & NTSCStr(dtrRiga("ec_codart")) & "|")
                Next
                Dim oEvento As New NTSEventArgs("MSG_NOYES", strMsg & vbCrLf & oApp.Tr(Me, 0, "Confermare ugualmente?"))
                ThrowRemoteEvent(oEvento)
                If oEvento.RetValue = "NO" Then Return False
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stock check at the save (option Test_esistenza not "N", Test_esistenza_quando not blank,
    ''' which is the check row by row): the quantity that the rows unload (causale tb_esist
    ''' negative) per article, phase and warehouse must not exceed the stock on hand, or with
    ''' TestEsistCome "D" the stock less what open picking notes hold. Test_esistenza "B"
    ''' refuses; any other value asks whether to go on.
    ''' </summary>
    Public Overridable Function TestPreSalvaSTD_CheckEsistFinale() As Boolean
        Dim dttScarichi As New DataTable
        Dim dImpegnato As Decimal
        Try
            If NTSCStr(strTestEsist) = "N" Or NTSCStr(strTestEsistQuando).Trim = "" Then Return True
            Dim oGroup As New CLEGROUPBY
            If Not oGroup.NTSGroupBy(dttEC, dttScarichi, "ec_codart, ec_fase, ec_magaz, Sum(ec_quant) AS xx_quant, Min(ec_riga) AS xx_riga", _
                                     "xxo_esist < 0 AND ec_codart <> 'D'", "ec_codart, ec_fase, ec_magaz") Then Return False
            For Each dtrScar As DataRow In dttScarichi.Rows
                Dim dEsist As Decimal = oCleComm.TrovaEsistDaXpro(strDittaCorrente, NTSCStr(dtrScar("ec_codart")), NTSCInt(dtrScar("ec_magaz")), 0, 0, NTSCInt(dtrScar("ec_fase")), "", 0, 0, dImpegnato)
                If NTSCStr(strTestEsistCome) = "D" Then dEsist -= dImpegnato
                If ArrDbl(NTSCDec(dtrScar("xx_quant")), 3) <= ArrDbl(dEsist, 3) Then Continue For

                Dim strMsg As String = oApp.Tr(Me, 0, "La |" & If(NTSCStr(strTestEsistCome) = "D", "disponibilità netta", "quantità esistente") & "| dell'articolo |" & NTSCStr(dtrScar("ec_codart")) & _
                                               "| (fase |" & NTSCInt(dtrScar("ec_fase")) & "|) nel magazzino |" & NTSCInt(dtrScar("ec_magaz")) & "| (|" & dEsist.ToString(oApp.FormatQta) & _
                                               "|) è inferiore alla quantità che sta per essere scaricata (|" & NTSCDec(dtrScar("xx_quant")).ToString(oApp.FormatQta) & "|) dalla riga |" & NTSCInt(dtrScar("xx_riga")) & "|.")
                If NTSCStr(strTestEsist) = "B" Then
                    ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                    Return False
                End If
                Dim oEvento As New NTSEventArgs("MSG_NOYES", strMsg & vbCrLf & oApp.Tr(Me, 0, "Proseguire ugualmente?"))
                ThrowRemoteEvent(oEvento)
                If oEvento.RetValue = "NO" Then Return False
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' On opening, the project-management data of the document's rows. ApriDoc calls it only with
    ''' the project-management module (bModPM), which the licence keeps off: there is none to load.
    ''' </summary>
    Public Overridable Sub FileApriCaricaPM()
    End Sub
#End Region

#Region " Column handlers "
    ''' <summary>
    ''' ColumnChanging of TESTA: calls BeforeColUpdate_TESTA_&lt;column&gt; when the entity has
    ''' one. The handler may change e.ProposedValue: putting back the cell's value is how it
    ''' refuses a change. A value equal to the cell's, or one the column cannot hold, calls no
    ''' handler (the second is reported).
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_TESTA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ColUpdateChiamaGestore("BeforeColUpdate_TESTA_", sender, e)
    End Sub
    ''' <summary>ColumnChanged of TESTA: the header has changes; calls AfterColUpdate_TESTA_&lt;column&gt; when there is one.</summary>
    Public Overridable Sub AfterColUpdate_TESTA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ColUpdateChiamaGestore("AfterColUpdate_TESTA_", sender, e)
    End Sub
    ''' <summary>ColumnChanging of TESTAC, as BeforeColUpdate_TESTA.</summary>
    Public Overridable Sub BeforeColUpdate_TESTAC(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ColUpdateChiamaGestore("BeforeColUpdate_TESTAC_", sender, e)
    End Sub
    ''' <summary>ColumnChanged of TESTAC, as AfterColUpdate_TESTA.</summary>
    Public Overridable Sub AfterColUpdate_TESTAC(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ColUpdateChiamaGestore("AfterColUpdate_TESTAC_", sender, e)
    End Sub
    ''' <summary>ColumnChanging of CORPO, as BeforeColUpdate_TESTA.</summary>
    Public Overridable Sub BeforeColUpdate_CORPO(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ColUpdateChiamaGestore("BeforeColUpdate_CORPO_", sender, e)
    End Sub
    ''' <summary>ColumnChanged of CORPO, as AfterColUpdate_TESTA.</summary>
    Public Overridable Sub AfterColUpdate_CORPO(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ColUpdateChiamaGestore("AfterColUpdate_CORPO_", sender, e)
    End Sub
    ''' <summary>
    ''' A row added to CORPO gets its company last (codditt "." and then the company, as the
    ''' import paths write it): it then takes the header's defaults (SettaDefaultTestataRiga).
    ''' RecordSalva gives it the document key and its row number.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_codditt(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        If NTSCStr(e.Row("codditt")) <> "." Then SettaDefaultTestataRiga(e.Row)
        Return True
    End Function
    ''' <summary>A row takes the header's warehouses, causale and contropartita where it has none.</summary>
    Public Overridable Sub SettaDefaultTestataRiga(ByVal dtrRiga As DataRow)
        If NTSCInt(dtrRiga("ec_magaz")) = 0 Then dtrRiga("ec_magaz") = dttET.Rows(0)("et_magaz")
        If NTSCInt(dtrRiga("ec_magaz2")) = 0 Then dtrRiga("ec_magaz2") = dttET.Rows(0)("et_magaz2")
        If NTSCInt(dtrRiga("ec_causale")) = 0 Then dtrRiga("ec_causale") = dttET.Rows(0)("et_causale")
        If NTSCInt(dtrRiga("ec_controp")) = 0 Then dtrRiga("ec_controp") = dttET.Rows(0)("et_controp")
    End Sub
    ''' <summary>
    ''' A row given its article takes the article's description, units, VAT code and
    ''' price-per quantity and its management flags (SettaFlagArticoloRiga), then its price and
    ''' discounts from the commercial conditions at the row's quantity (those changed by hand
    ''' stay). A code that is no article (a description row "D") changes nothing. An article
    ''' inserted from a zoom (bInInsertArticoDaZoom) gets the same: what the zoom brings
    ''' (description, quantity, the original prices) its caller writes afterwards.
    ''' </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_codart(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Dim dttArt As DataTable
        Try
            dttArt = GetMemDttArti(NTSCStr(e.Row("ec_codart")))
            If dttArt.Rows.Count = 0 Then Return True
            e.Row("ec_descr") = dttArt.Rows(0)("ar_descr")
            e.Row("ec_unmis") = dttArt.Rows(0)("ar_unmis")
            e.Row("ec_ump") = dttArt.Rows(0)("ar_unmis")
            e.Row("ec_codiva") = dttArt.Rows(0)("ar_codiva")
            e.Row("ec_perqta") = dttArt.Rows(0)("ar_perqta")
            SettaFlagArticoloRiga(e.Row, dttArt)
            SettaCondCommerciali(True, True, True, e.Row, NTSCInt(dttArt.Rows(0)("ar_clascon")), nClscan, False)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>A row's warehouse sets its type (SettaTipoMagazziniRiga).</summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_magaz(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        SettaTipoMagazziniRiga(e.Row)
        Return True
    End Function
    ''' <summary>A row's second warehouse sets its type (SettaTipoMagazziniRiga).</summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_magaz2(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        SettaTipoMagazziniRiga(e.Row)
        Return True
    End Function
    ''' <summary>
    ''' The type of a row's warehouses, TABMAGA tb_flclavo of ec_magaz into xxo_flclavo and of
    ''' ec_magaz2 into xxo_flclavo2: " " own goods, "C" others' goods held here, "F" / "X" a
    ''' subcontractor's. A warehouse that is not in TABMAGA (or none) is own goods.
    ''' </summary>
    Public Overridable Sub SettaTipoMagazziniRiga(ByVal dtrRiga As DataRow)
        Dim dtrMaga() As DataRow
        For Each strSuff As String In {"", "2"}
            dtrMaga = dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(dtrRiga("ec_magaz" & strSuff)).ToString)
            dtrRiga("xxo_flclavo" & strSuff) = If(dtrMaga.Length > 0, NTSCStr(dtrMaga(0)("tb_flclavo")), " ")
        Next
    End Sub
    ''' <summary>
    ''' The management flags of a row's article (dttArt, its ARTICO row; none leaves them as they
    ''' are): job order (xxo_gescomm), phases (xxo_gesfasi) and size table (xxo_codtagl).
    ''' </summary>
    Public Overridable Sub SettaFlagArticoloRiga(ByVal dtrRiga As DataRow, ByVal dttArt As DataTable)
        If dttArt.Rows.Count = 0 Then Return
        dtrRiga("xxo_gescomm") = dttArt.Rows(0)("ar_gescomm")
        dtrRiga("xxo_gesfasi") = dttArt.Rows(0)("ar_gesfasi")
        dtrRiga("xxo_codtagl") = dttArt.Rows(0)("ar_codtagl")
    End Sub

    ''' <summary>
    ''' The column dispatchers, as those of MOVCLA: nothing runs while loading (bInUnload,
    ''' bNonValidare). Before: an unchanged value leaves the "COLUMN;" mark in strPrevCelValue
    ''' that makes the After step skip it; a value the column cannot hold is reported. After: the
    ''' mark is taken away, or the document has changes. Then the handler strPrefisso &amp; column
    ''' (public, name in lower case) is called by reflection.
    ''' </summary>
    Private Sub ColUpdateChiamaGestore(ByVal strPrefisso As String, ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strError As String = ""
        Dim strMarca As String
        Dim oMethod As System.Reflection.MethodInfo
        If bInUnload Then Exit Sub
        If bNonValidare Then Exit Sub
        Try
            strMarca = e.Column.ColumnName.ToUpper & ";"
            If strPrefisso.StartsWith("Before") Then
                If ValoriUguali(NTSCStr(e.ProposedValue), NTSCStr(e.Row(e.Column.ColumnName))) Then
                    strPrevCelValue = strMarca
                    Exit Sub
                End If
                If Not CheckCellaShort(e, strError) Then Throw New NTSException(strError)
            Else
                If strPrevCelValue.IndexOf(strMarca) > -1 Then
                    strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(strMarca), strMarca.Length)
                    Exit Sub
                End If
                bHasChangesET = True
            End If

            oMethod = Me.GetType.GetMethod(strPrefisso & e.Column.ColumnName.ToLower)
            If Not oMethod Is Nothing Then oMethod.Invoke(Me, New Object() {sender, e})
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' The column handlers of the DEMO grid (the entity's local-variables dataset, attached by
    ''' DemoApri), as those of the CONTROP grid: Before, an unchanged value leaves the "COLUMN;"
    ''' mark in strDemoPrevCelValue that makes After skip it, and a value the column cannot hold
    ''' is reported; After takes the mark away, or sets bDemoHasChanges and raises GRIAGG
    ''' ("table§column"). Then the public handler DemoBeforeColUpdate_/DemoAfterColUpdate_ &amp;
    ''' column (lower case) is called by reflection. The demo fields are the entity's
    ''' (CLEVEBOLL.vb), reached late-bound.
    ''' </summary>
    Public Overridable Sub DemoBeforeColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strError As String = ""
        Dim oEntita As Object = Me
        Dim oMethod As System.Reflection.MethodInfo
        Try
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                oEntita.strDemoPrevCelValue = e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If
            If Not CheckCellaShort(e, strError) Then Throw New NTSException(strError)

            oMethod = Me.GetType.GetMethod("DemoBeforeColUpdate_" & e.Column.ColumnName.ToLower)
            If Not oMethod Is Nothing Then oMethod.Invoke(Me, New Object() {sender, e})
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    Public Overridable Sub DemoAfterColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim oEntita As Object = Me
        Dim strMarca As String = e.Column.ColumnName.ToUpper & ";"
        Dim strPrev As String
        Dim oMethod As System.Reflection.MethodInfo
        Try
            strPrev = oEntita.strDemoPrevCelValue
            If strPrev.IndexOf(strMarca) > -1 Then
                oEntita.strDemoPrevCelValue = strPrev.Remove(strPrev.IndexOf(strMarca), strMarca.Length)
                Exit Sub
            End If

            oEntita.bDemoHasChanges = True
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))
            e.Row.EndEdit()

            oMethod = Me.GetType.GetMethod("DemoAfterColUpdate_" & e.Column.ColumnName.ToLower)
            If Not oMethod Is Nothing Then oMethod.Invoke(Me, New Object() {sender, e})
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' Checks the code proposed for a column (e) in code table strTabella ("CAUM" is TABCAUM,
    ''' ...; strTipoCodice "N" numeric, "S" text): its description goes into column strCampo of
    ''' the row and its row into dttOut. No code (0, or blank) is accepted and clears strCampo. A
    ''' code that does not exist is refused: strMessaggio is shown and the cell keeps its value.
    ''' </summary>
    Public Overridable Function ValCodice(ByVal e As DataColumnChangeEventArgs, ByVal strTabella As String, ByVal strCampo As String, ByVal strMessaggio As String, ByVal strTipoCodice As String, ByRef dttOut As DataTable) As Boolean
        Dim strDescr As String = ""
        Try
            If (strTipoCodice = "N" And NTSCInt(e.ProposedValue) = 0) Or (strTipoCodice <> "N" And NTSCStr(e.ProposedValue).Trim = "") Then
                e.Row(strCampo) = ""
                Return True
            End If
            If oCldDocu.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, strTabella, strTipoCodice, strDescr, dttOut) Then
                e.Row(strCampo) = strDescr
                Return True
            End If
            ThrowRemoteEvent(New NTSEventArgs("", strMessaggio))
            e.ProposedValue = e.Row(e.Column.ColumnName)
            Return False
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Whether the user may put code nCodice of kind strTipo ("CA" causale, "CS" production
    ''' unload causale) on the document: not when dttAccconf (the user's blocks that
    ''' AccconfGetBlocchi read) holds that kind and code, which is reported.
    ''' </summary>
    Public Overridable Function Accconf_CheckBeforecolupdate(ByVal strTipo As String, ByVal nCodice As Integer) As Boolean
        Try
            If dttAccconf.Select("ac_tipo = '" & strTipo & "' AND ac_codice = " & nCodice).Length = 0 Then Return True
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, If(strTipo = "CS", "Causale di scarico a produzione |", "Causale di magazzino |") & nCodice & _
                                                          "| non consentita all'utente |" & oApp.User.Nome & "| dalla configurazione degli accessi.")))
            Return False
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Whether the user may delete the document (strOperazione "CANC", the only operation the
    ''' entity checks): not when dttAccconf holds a block of that kind, which is reported.
    ''' </summary>
    Public Overridable Function Accconf_CheckSalvaCancella(ByVal strOperazione As String) As Boolean
        Try
            If dttAccconf.Select("ac_tipo = '" & strOperazione & "'").Length = 0 Then Return True
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Cancellazione del documento non consentita all'utente |" & oApp.User.Nome & "| dalla configurazione degli accessi.")))
            Return False
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Whether the user may see the document just opened: not when dttAccconf holds a "VIS"
    ''' block, which is reported.
    ''' </summary>
    Public Overridable Function Accconf_CheckVis() As Boolean
        Try
            If dttAccconf.Select("ac_tipo = 'VIS'").Length = 0 Then Return True
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Apertura del documento non consentita all'utente |" & oApp.User.Nome & "| dalla configurazione degli accessi.")))
            Return False
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
#End Region

#Region " Rows "
    ''' <summary>
    ''' Confirms a row of CORPO, given by its index or by the DataRow itself. A new row gets the
    ''' document's key, the next row number and the header's defaults (SettaDefaultTestataRiga,
    ''' also for a row whose company was never written), then CorpoBeforeUpdate, SettaValoriRiga and
    ''' CorpoAfterInsert (CorpoAfterUpdate for a row already confirmed) run in this order.
    ''' With bDelete the row is deleted when CorpoTestPreCancella allows it: dtrDeleted gets a
    ''' detached copy of its values, which CorpoAfterDelete reads.
    ''' </summary>
    Public Overridable Function RecordSalva(ByVal oRiga As Object, ByVal bDelete As Boolean, Optional ByRef dtrDeleted As DataRow = Nothing) As Boolean
        Dim nRow As Integer
        Dim dtrRiga As DataRow
        Dim bNuova As Boolean
        Try
            If TypeOf oRiga Is DataRow Then
                nRow = dttEC.Rows.IndexOf(CType(oRiga, DataRow))
            Else
                nRow = NTSCInt(oRiga)
            End If
            dtrRiga = dttEC.Rows(nRow)

            If bDelete Then
                If Not CorpoTestPreCancella(nRow) Then Return False
                dtrDeleted = dttEC.NewRow
                dtrDeleted.ItemArray = dtrRiga.ItemArray
                lstRigheConfermate.Remove(dtrRiga)
                dtrRiga.Delete()
                Return CorpoAfterDelete(dtrDeleted)
            End If

            bNuova = dtrRiga.RowState = DataRowState.Added And Not lstRigheConfermate.Contains(dtrRiga)
            If bNuova Then
                ImpostaChiaveRiga(dtrRiga, dttET.Rows(0)("et_tipork"), dttEC)
                SettaDefaultTestataRiga(dtrRiga)
            End If

            If Not CorpoBeforeUpdate(nRow) Then Return False
            SettaValoriRiga(dtrRiga)

            If bNuova Then
                lstRigheConfermate.Add(dtrRiga)
                Return CorpoAfterInsert(nRow)
            End If
            Return CorpoAfterUpdate(nRow)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>The new rows of CORPO that RecordSalva has already confirmed once.</summary>
    Private lstRigheConfermate As New List(Of DataRow)

    ''' <summary>The row number after the highest one of dttRighe, stepped by nIncremContatoreRiga (1 when unset).</summary>
    Private Function ProssimaRiga(ByVal dttRighe As DataTable) As Integer
        Dim nMax As Integer = 0
        For Each dtrRiga As DataRow In dttRighe.Rows
            If dtrRiga.RowState <> DataRowState.Deleted AndAlso NTSCInt(dtrRiga("ec_riga")) > nMax Then nMax = NTSCInt(dtrRiga("ec_riga"))
        Next
        Return nMax + If(nIncremContatoreRiga > 0, nIncremContatoreRiga, 1)
    End Function

    ''' <summary>A new row of dttRighe takes the document's key with type oTipork, and the next row number when it has none.</summary>
    Private Sub ImpostaChiaveRiga(ByVal dtrRiga As DataRow, ByVal oTipork As Object, ByVal dttRighe As DataTable)
        dtrRiga("codditt") = strDittaCorrente
        dtrRiga("ec_tipork") = oTipork
        dtrRiga("ec_anno") = dttET.Rows(0)("et_anno")
        dtrRiga("ec_serie") = dttET.Rows(0)("et_serie")
        dtrRiga("ec_numdoc") = dttET.Rows(0)("et_numdoc")
        If NTSCInt(dtrRiga("ec_riga")) = 0 Then dtrRiga("ec_riga") = ProssimaRiga(dttRighe)
    End Sub
    ''' <summary>
    ''' Confirms a row of CORPOIMP, the components that a production load ("T") unloads in its
    ''' "U" document: a new row gets the "U" key and the next row number, the row the data of its
    ''' causali, warehouses and article (SettaDatiRiga), its article is checked and its value
    ''' computed. With bDelete the row and its serial numbers are deleted.
    ''' </summary>
    Public Overridable Function CorpoImpRecordSalva(ByVal nRow As Integer, ByVal bDelete As Boolean, ByRef dtrDeleted As DataRow) As Boolean
        Dim dtrRiga As DataRow
        Try
            dtrRiga = dttECIMP.Rows(nRow)

            If bDelete Then
                dtrDeleted = dttECIMP.NewRow
                dtrDeleted.ItemArray = dtrRiga.ItemArray
                For Each dtrMatr As DataRow In dttMOVMATR.Select("mma_tipork = 'U' AND mma_riga = " & NTSCInt(dtrRiga("ec_riga")).ToString)
                    dtrMatr.Delete()
                Next
                dtrRiga.Delete()
                Return True
            End If

            If dtrRiga.RowState = DataRowState.Added Then ImpostaChiaveRiga(dtrRiga, "U", dttECIMP)
            SettaDatiRiga(dtrRiga)

            If GetMemDttArti(NTSCStr(dtrRiga("ec_codart"))).Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Codice articolo |" & NTSCStr(dtrRiga("ec_codart")) & "| inesistente.")))
                Return False
            End If
            SettaValoriRiga(dtrRiga)
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Checks a row before it is confirmed: an article code other than "D" (description) must
    ''' exist in ARTICO, and a row with a value needs an existing VAT code. The first fault is
    ''' shown and gives False. nTipoCheck: every caller passes 3 (the whole row).
    ''' </summary>
    Public Overridable Function CorpoCheckRiga(ByVal nTipoCheck As Integer, ByVal dtrRiga As DataRow) As Boolean
        Try
            If NTSCStr(dtrRiga("ec_codart")) <> "D" AndAlso Not oCldDocu.ValCodiceDb(NTSCStr(dtrRiga("ec_codart")), strDittaCorrente, "ARTICO", "S") Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Riga |" & NTSCInt(dtrRiga("ec_riga")) & "|: l'articolo |" & NTSCStr(dtrRiga("ec_codart")) & "| non esiste.")))
                Return False
            End If
            If (NTSCDec(dtrRiga("ec_valore")) <> 0 Or NTSCDec(dtrRiga("ec_valorev")) <> 0) AndAlso _
               Not oCldDocu.ValCodiceDb(NTSCInt(dtrRiga("ec_codiva")).ToString, strDittaCorrente, "TABCIVA", "N") Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Riga |" & NTSCInt(dtrRiga("ec_riga")) & "|: il codice IVA |" & NTSCInt(dtrRiga("ec_codiva")) & "| non esiste.")))
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends to CORPO a row of strCodart with the document's key, the next row number, the
    ''' header's defaults (SettaDefaultTestataRiga) and the article's data
    ''' (AfterColUpdate_CORPO_ec_codart). With bApplicaCondComm the price and discounts come from
    ''' the commercial conditions; otherwise dPrezzo is the price, with no discount. The caller
    ''' confirms the row with RecordSalva.
    ''' </summary>
    Public Overridable Sub AggiungiRigaCorpo(ByVal bApplicaCondComm As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal dColli As Decimal, ByVal dPrezzo As Decimal)
        Dim dtrRiga As DataRow
        Try
            dtrRiga = dttEC.NewRow
            dttEC.Rows.Add(dtrRiga)
            dtrRiga("codditt") = "."
            ImpostaChiaveRiga(dtrRiga, dttET.Rows(0)("et_tipork"), dttEC)

            dtrRiga("ec_fase") = nFase
            dtrRiga("ec_colli") = dColli
            dtrRiga("ec_quant") = dQuant
            dtrRiga("ec_codart") = strCodart
            If Not bApplicaCondComm Then
                dtrRiga("ec_prezzo") = dPrezzo
                For i As Integer = 1 To 6
                    dtrRiga("ec_scont" & i.ToString) = 0
                Next
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' After dtrRiga has taken its share of a task (lTaskid, 0 = the row's own), the other rows
    ''' of dttCorpo on the same task start from what remains; dQtadisp / dValdisp get it too.
    ''' </summary>
    Public Overridable Sub AggResAltriRkCorpo(ByVal lTaskid As Integer, ByVal nRiga As Integer, ByRef dttCorpo As DataTable, ByVal dtrRiga As DataRow, ByRef dQtadisp As Decimal, ByRef dValdisp As Decimal)
        Try
            If lTaskid = 0 Then lTaskid = NTSCInt(dtrRiga("ec_pmtaskid"))
            If nRiga = 0 Then nRiga = NTSCInt(dtrRiga("ec_riga"))
            dQtadisp = NTSCDec(dtrRiga("xxo_pmqtarim"))
            dValdisp = NTSCDec(dtrRiga("xxo_pmvalrim"))
            For Each dtrAltra As DataRow In dttCorpo.Select("ec_pmtaskid = " & lTaskid.ToString & " AND ec_riga <> " & nRiga.ToString)
                dtrAltra("xxo_pmqtares") = dQtadisp
                dtrAltra("xxo_pmvalres") = dValdisp
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' The colours of the cells of a row in the screen's grid. The entity runs without a screen:
    ''' there is no cell to colour.
    ''' </summary>
    Public Overridable Sub ColoraCelle(ByVal dtrRiga As DataRow)
    End Sub
    ''' <summary>
    ''' The price of a production load row ("T"): the value of the components it unloads (the
    ''' CORPOIMP rows with ec_prriga = its row) per unit of its quantity (per ec_perqta units).
    ''' </summary>
    Public Overridable Sub ValorizzaProduzione(ByVal dtrRiga As DataRow)
        Dim dValore As Decimal = 0
        Try
            If NTSCDec(dtrRiga("ec_quant")) = 0 Then Return
            For Each dtrImp As DataRow In dttECIMP.Select("ec_prriga = " & NTSCInt(dtrRiga("ec_riga")).ToString)
                dValore += NTSCDec(dtrImp("ec_valore"))
            Next
            dtrRiga("ec_prezzo") = ArrDbl(dValore / NTSCDec(dtrRiga("ec_quant")) * NTSCDec(dtrRiga("ec_perqta")), oCldDocu.TrovaNdecSuPrzUn(0))
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' A row closed against its order (ec_salcon "S") closes too the production unloads
    ''' (CORPOIMP, by ec_prriga) and the processing rows (LAVCENT, by lce_riga) that belong to it
    ''' and evade an order.
    ''' </summary>
    Public Overridable Sub SettaSaldoRigaScarichiELavorazioni(ByVal dtrRiga As DataRow)
        If dttECIMP IsNot Nothing Then
            For Each dtrImp As DataRow In dttECIMP.Select("ec_prriga = " & NTSCInt(dtrRiga("ec_riga")) & " AND ec_ornum > 0")
                dtrImp("ec_salcon") = "S"
            Next
        End If
        If dttLAVCENT IsNot Nothing Then
            For Each dtrLav As DataRow In dttLAVCENT.Select("lce_riga = " & NTSCInt(dtrRiga("ec_riga")) & " AND lce_ornum > 0")
                dtrLav("lce_flevas") = "S"
            Next
        End If
    End Sub
    ''' <summary>
    ''' What a row of dQuant / dValore takes from the task's residual (dFQtares, dFCostores): at
    ''' most that residual (dFQtadis, dFValdis, asked dFQtadisda, dFValdisda), what remains
    ''' (dFQtarim, dFCostorim) and whether it closes the task (strFSalcon "S") or not ("C").
    ''' </summary>
    Public Overridable Sub SistemaPMSalconDaQta_VarF(ByVal dQuant As Decimal, ByVal dValore As Decimal)
        Try
            dFQtadisda = dQuant
            dFValdisda = dValore
            dFQtadis = Math.Min(dQuant, dFQtares)
            dFValdis = Math.Min(dValore, dFCostores)
            dFQtarim = dFQtares - dFQtadis
            dFCostorim = dFCostores - dFValdis
            strFSalcon = If(dFQtarim = 0 And dFCostorim = 0, "S", "C")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' The ARTICO row of strCodart (no row when the article does not exist), kept in dttArti so
    ''' that the same article is read once while it stays the current one.
    ''' </summary>
    Public Overridable Function GetMemDttArti(ByVal strCodart As String) As DataTable
        If dttArti IsNot Nothing AndAlso dttArti.Rows.Count > 0 AndAlso NTSCStr(dttArti.Rows(0)("ar_codart")) = strCodart Then Return dttArti
        dttArti = Nothing
        oCldDocu.ValCodiceDb(strCodart, strDittaCorrente, "ARTICO", "S", "", dttArti)
        Return dttArti
    End Function
    ''' <summary>The lot of a saved document row (0 when the row has none or does not exist).</summary>
    Public Overridable Function LeggiLottoRiga(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer) As Integer
        Dim dttLotto As DataTable
        Try
            dttLotto = oCldDocu.OpenRecordset("SELECT mm_lotto FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 AND mm_riga = @p5", _
                                              strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, nRiga)
            If dttLotto.Rows.Count = 0 Then Return 0
            Return NTSCInt(dttLotto.Rows(0)("mm_lotto"))
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' The open balances of the subcontracting loads of the header's account: each row loaded
    ''' into warehouse nMagaz (by a causale that adds to the stock) of strCodart/nFase, less what
    ''' the rows that refer to it (mm_cl*) have already taken, oldest first. lCommeca &lt;&gt; 0 keeps
    ''' only that job order's loads; bChiediNumIT with lNumIT &lt;&gt; 0 only the load document lNumIT.
    ''' dttSaldi: mm_cltipo, mm_clanno, mm_clserie, mm_clnum, mm_clriga, Datdoc, Saldo.
    ''' </summary>
    Public Overridable Function ApriSaldiClav(ByVal dtrTesta As DataRow, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, ByRef dttSaldi As DataTable, ByVal lCommeca As Integer, ByVal bChiediNumIT As Boolean, ByVal lNumIT As Integer) As Boolean
        Try
            dttSaldi = SaldiClav(strCodart, nFase, nMagaz, NTSCInt(dtrTesta("et_conto")), lCommeca, If(bChiediNumIT, lNumIT, 0), False)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' As ApriSaldiClav for production: the production loads ("T") of every account, of every job
    ''' order, less what the rows that refer to them (mm_cc*) have already taken.
    ''' </summary>
    Public Overridable Function ApriSaldiClavProd(ByVal dtrTesta As DataRow, ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, ByRef dttSaldi As DataTable) As Boolean
        Try
            dttSaldi = SaldiClav(strCodart, nFase, nMagaz, 0, 0, 0, True)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>The balances of ApriSaldiClav, or with bProduzione of ApriSaldiClavProd.</summary>
    Private Function SaldiClav(ByVal strCodart As String, ByVal nFase As Integer, ByVal nMagaz As Integer, ByVal lConto As Integer, ByVal lCommeca As Integer, ByVal lNumdoc As Integer, ByVal bProduzione As Boolean) As DataTable
        Dim dttSaldi As DataTable
        Dim strRif As String = If(bProduzione, "cc", "cl")
        dttSaldi = oCldDocu.OpenRecordset( _
            "SELECT m.mm_tipork AS mm_cltipo, m.mm_anno AS mm_clanno, m.mm_serie AS mm_clserie, m.mm_numdoc AS mm_clnum, m.mm_riga AS mm_clriga, t.tm_datdoc AS Datdoc," & _
            " CAST(m.mm_quant - IFNULL((SELECT SUM(s.mm_quant) FROM movmag s WHERE s.codditt = m.codditt AND s.mm_" & strRif & "tipo = m.mm_tipork AND s.mm_" & strRif & "anno = m.mm_anno" & _
            " AND s.mm_" & strRif & "serie = m.mm_serie AND s.mm_" & strRif & "num = m.mm_numdoc AND s.mm_" & strRif & "riga = m.mm_riga), 0) AS REAL) AS Saldo" & _
            " FROM movmag m INNER JOIN testmag t ON t.codditt = m.codditt AND t.tm_tipork = m.mm_tipork AND t.tm_anno = m.mm_anno AND t.tm_serie = m.mm_serie AND t.tm_numdoc = m.mm_numdoc" & _
            " INNER JOIN tabcaum c ON c.tb_codcaum = m.mm_causale" & _
            " WHERE m.codditt = @p0 AND m.mm_codart = @p1 AND m.mm_fase = @p2 AND m.mm_magaz = @p3 AND c.tb_esist = 1" & _
            " AND (@p4 = 0 OR t.tm_conto = @p4) AND (@p5 = 0 OR m.mm_commeca = @p5) AND (@p6 = 0 OR m.mm_numdoc = @p6)" & If(bProduzione, " AND m.mm_tipork = 'T'", "") & _
            " ORDER BY t.tm_datdoc, m.mm_anno, m.mm_numdoc, m.mm_riga", _
            strDittaCorrente, strCodart, nFase, nMagaz, lConto, lCommeca, lNumdoc)
        For Each dtrSaldo As DataRow In dttSaldi.Select("Saldo <= 0")
            dttSaldi.Rows.Remove(dtrSaldo)
        Next
        dttSaldi.AcceptChanges()
        Return dttSaldi
    End Function

    ''' <summary>
    ''' Whether an issued document sends material to a subcontractor for processing: it returns
    ''' the subcontractor's warehouse (the second warehouse of the header, when IsTerzista), else 0.
    ''' bRepartoEvadibile tells whether the rows are worked by phases.
    ''' </summary>
    Public Overridable Function CheckScaricoLavorazione(ByRef bRepartoEvadibile As Boolean) As Integer
        Dim nMagaz2 As Integer
        Try
            bRepartoEvadibile = False
            If Not bDocEmesso Then Return 0
            nMagaz2 = NTSCInt(dttET.Rows(0)("et_magaz2"))
            If nMagaz2 = 0 Then Return 0
            If Not oCleComm.IsTerzista(strDittaCorrente, nMagaz2) Then Return 0
            bRepartoEvadibile = dttEC.Select("ec_fase <> 0").Length > 0
            Return nMagaz2
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' The display format of the stock quantity shown beside the rows in the screen's grid. The
    ''' entity runs without a screen: nothing shows it.
    ''' </summary>
    Public Overridable Sub ImpostaFormatQtaEsistCorpo(ByVal strFormat As String)
    End Sub
#End Region

#Region " Commercial conditions and promotions "
    ''' <summary>Creates oCondCommerciali, the commercial conditions the rows are priced with.</summary>
    Public Overridable Sub SettaCondCommerciali_IstanziaNTSCondCommerciali()
        oCondCommerciali = New NTSCondCommerciali
    End Sub
    ''' <summary>
    ''' A row's price (bCalcolaPrezzo) and discounts (bCalcolaSconti) from the commercial
    ''' conditions: the price of the header's price list for the article at the document date and
    ''' quantity, the discounts of the customer (class nClscanConto) for the article (class
    ''' nClascon). A price or discount changed by hand on the row (ec_flprzmod, ec_flsc1mod ...
    ''' "S") is kept unless bForza. Commissions (bCalcolaProvv) have no conditions to read.
    ''' </summary>
    Public Overridable Sub SettaCondCommerciali(ByVal bCalcolaPrezzo As Boolean, ByVal bCalcolaSconti As Boolean, ByVal bCalcolaProvv As Boolean, ByRef dtrRiga As DataRow, ByVal nClascon As Integer, ByVal nClscanConto As Integer, ByVal bForza As Boolean)
        Dim dtrET As DataRow
        Try
            dtrET = dttET.Rows(0)
            SettaCondCommerciali_IstanziaNTSCondCommerciali()
            oCondCommerciali.bCalcolaPrezzo = bCalcolaPrezzo
            With oCondCommerciali.Input
                .strDitta = strDittaCorrente
                .strCodart = NTSCStr(dtrRiga("ec_codart"))
                .strUnmis = NTSCStr(dtrRiga("ec_unmis"))
                .strUmp = NTSCStr(dtrRiga("ec_ump"))
                .nFase = NTSCInt(dtrRiga("ec_fase"))
                .nListino = NTSCInt(dtrET("et_listino"))
                .strTipoval = "P"
                .bConspromo = True
                .dtDatdoc = NTSCDate(dtrET("et_datdoc"))
                .dColli = NTSCDec(dtrRiga("ec_colli"))
                .dQuant = NTSCDec(dtrRiga("ec_quant"))
                .lConto = NTSCInt(dtrET("et_conto"))
                .nClscan = nClscanConto
                .nClascon = nClascon
            End With
            If Not oCleComm.CercaCondCommerciali(oCondCommerciali) Then Return

            If bCalcolaPrezzo And (bForza Or NTSCStr(dtrRiga("ec_flprzmod")) <> "S") Then
                dtrRiga("ec_prezzo") = oCondCommerciali.OutputPrezzo.dPrezzo
                dtrRiga("ec_prelist") = oCondCommerciali.OutputPrezzo.dPrezzo
                If NTSCInt(dtrET("et_valuta")) <> 0 Then
                    dtrRiga("ec_prezvalc") = oCldDocu.ConvImpEur(True, oCondCommerciali.OutputPrezzo.dPrezzo, NTSCInt(dtrET("et_valuta")), NTSCDate(dtrET("et_datdoc")), NTSCDec(dtrET("et_cambio")), False)
                End If
            End If
            If bCalcolaSconti Then
                For i As Integer = 1 To 6
                    If bForza Or NTSCStr(dtrRiga("ec_flsc" & i.ToString & "mod")) <> "S" Then
                        dtrRiga("ec_scont" & i.ToString) = oCondCommerciali.OutputSconti.dSconti(i - 1)
                    End If
                Next
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>
    ''' At Init: whether a customisation (the script engine oScript, CustomClass) takes the place
    ''' of SettaCondCommerciali. No script is installed (INT__SCRIPT holds none) and Init sets no
    ''' CustomClass, so the standard one stays in use.
    ''' </summary>
    Public Overridable Sub VerificaUsoSettaCondCommerciali()
    End Sub
    ''' <summary>
    ''' The promotions that apply to the rows of the document opened. ApriDoc calls it only with
    ''' the commercial-contracts module (bModCCC), which the licence keeps off: there is none.
    ''' </summary>
    Public Overridable Sub CaricaPromozioni()
    End Sub
    ''' <summary>
    ''' The colours of the grid rows that have a promotion: the screen's, and only with the
    ''' contracts module (bModCCC), off. There is nothing to colour.
    ''' </summary>
    Public Overridable Sub ColoraGrigliaPromozioni()
    End Sub
    ''' <summary>
    ''' After an issued document is saved, sends one alert (event 1 of BSVEBOLL) listing its rows
    ''' sold below cost, tested as TestSottoCostoSTD does with the document's options. Kit rows
    ''' "A" and "T" are left out, as in the check before saving.
    ''' </summary>
    Public Overridable Sub AlertSottoCosto()
        Dim strRighe As String = ""
        Try
            If Not bDocEmesso Then Return
            With dttET.Rows(0)
                For Each dtrRiga As DataRow In dttEC.Select("ec_flkit <> 'A' AND ec_flkit <> 'T'")
                    If Not TestSottoCostoSTD(NTSCStr(dtrRiga("ec_codart")), NTSCInt(dtrRiga("ec_fase")), NTSCDec(dtrRiga("ec_quant")), NTSCDec(dtrRiga("ec_prezzo")), NTSCDate(.Item("et_datdoc")), NTSCInt(.Item("et_valuta")), _
                                             NTSCDec(dtrRiga("ec_scont1")), NTSCDec(dtrRiga("ec_scont2")), NTSCDec(dtrRiga("ec_scont3")), NTSCDec(dtrRiga("ec_scont4")), NTSCDec(dtrRiga("ec_scont5")), NTSCDec(dtrRiga("ec_scont6")), _
                                             NTSCDec(.Item("et_scont1")), NTSCDec(.Item("et_scont2")), NTSCDec(.Item("et_scopag")), NTSCStr(dtrRiga("ec_flkit")), "", "", strTestSottoCostoTipo, _
                                             strTestSottoCostoZero, strTestSottoCostoQuando, True, dTestSottoCostoRicaricoMinimo, bTestSottoCostoOscuraCosto, NTSCInt(dtrRiga("ec_riga")), _
                                             NTSCInt(dtrRiga("ec_codtpro")), NTSCStr(dtrRiga("ec_flprznet"))) Then
                        strRighe &= vbCrLf & oApp.Tr(Me, 0, " . Riga |" & NTSCInt(dtrRiga("ec_riga")) & "|, articolo |" & NTSCStr(dtrRiga("ec_codart")) & "|")
                    End If
                Next
                If strRighe = "" Then Return

                Dim dttAlert As DataTable = oCleComm.CreaDynasetAlert
                dttAlert.Rows.Add(strDittaCorrente, oApp.Tr(Me, 0, "Documento tipo '|" & NTSCStr(.Item("et_tipork")) & "|' anno |" & NTSCInt(.Item("et_anno")) & "| serie '|" & NTSCStr(.Item("et_serie")) & _
                                                              "|' numero |" & NTSCInt(.Item("et_numdoc")) & "| con righe vendute sotto costo:") & strRighe)
                oCleComm.Verifica_Genera_Alert(2, strDittaCorrente, "BSVEBOLL", 1, 0, dttAlert)
            End With
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    Public Overridable Function TestSottoCostoSTD(ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal, ByVal dtDatdoc As Date, ByVal nValuta As Integer, ByVal dScont1 As Decimal, ByVal dScont2 As Decimal, ByVal dScont3 As Decimal, ByVal dScont4 As Decimal, ByVal dScont5 As Decimal, ByVal dScont6 As Decimal, ByVal dScontT1 As Decimal, ByVal dScontT2 As Decimal, ByVal dScopag As Decimal, ByVal strFlkit As String, ByVal strPassword As String, ByVal strControllo As String, ByVal strTipoControllo As String, ByVal strControlloZero As String, ByVal strQuando As String, ByVal bFinale As Boolean, ByVal dRicaricoMinimo As Decimal, ByVal bOscuraCosto As Boolean, ByVal nRiga As Integer, ByVal nCodtpro As Integer, ByVal strFlprznet As String) As Boolean
        ' Below-cost check of a row. Its net price (the row discounts and, unless it is a net price
        ' (strFlprznet "S"), the header and payment discounts) must reach the article's cost at the
        ' document date raised by dRicaricoMinimo percent. The cost comes from the loads (movements
        ' whose causale has tb_ultcos "S"): the last one's unit value (strTipoControllo "U") or
        ' their average. A zero price is tested only with strControlloZero "S"; an article without
        ' loads passes. Below cost, strControllo "B" refuses, "A" asks whether to go on, "P" asks
        ' for the password strPassword in RetValue; any other value refuses without a message.
        ' bOscuraCosto leaves the cost out of the message. The quantity, currency, kit flag, timing,
        ' bFinale and nCodtpro do not change the test.
        Try
            If dPrezzo = 0 And strControlloZero <> "S" Then Return True
            Dim dNetto As Decimal = dPrezzo
            For Each dSconto As Decimal In If(strFlprznet = "S", {dScont1, dScont2, dScont3, dScont4, dScont5, dScont6}, _
                                              {dScont1, dScont2, dScont3, dScont4, dScont5, dScont6, dScontT1, dScontT2, dScopag})
                dNetto = dNetto * (100 - dSconto) / 100
            Next
            Dim dttCosto As DataTable = oCldDocu.OpenRecordset( _
                "SELECT " & If(strTipoControllo = "U", "mm_valore * 1.0 / mm_quant", "TOTAL(mm_valore) / TOTAL(mm_quant)") & " AS costo" & _
                " FROM movmag JOIN tabcaum ON tb_codcaum = mm_causale JOIN testmag ON testmag.codditt = movmag.codditt AND tm_tipork = mm_tipork" & _
                " AND tm_anno = mm_anno AND tm_serie = mm_serie AND tm_numdoc = mm_numdoc" & _
                " WHERE movmag.codditt = @p0 AND mm_codart = @p1 AND mm_fase = @p2 AND tb_ultcos = 'S' AND mm_quant <> 0 AND date(tm_datdoc) <= date(@p3)" & _
                If(strTipoControllo = "U", " ORDER BY tm_datdoc DESC, mm_ultagg DESC LIMIT 1", ""), strDittaCorrente, strCodart, nFase, dtDatdoc)
            If dttCosto.Rows.Count = 0 Then Return True
            Dim nDec As Integer = oCldDocu.TrovaNdecSuPrzUn(0)
            Dim dCosto As Decimal = ArrDbl(NTSCDec(dttCosto.Rows(0)("costo")) * (100 + dRicaricoMinimo) / 100, nDec)
            If ArrDbl(dNetto, nDec) >= dCosto Then Return True

            Dim strMsg As String = oApp.Tr(Me, 0, "Riga |" & nRiga & "|: l'articolo |" & strCodart & "| ha il prezzo netto (|" & ArrDbl(dNetto, nDec).ToString(oApp.FormatPrzUn) & "|) sotto il costo" & _
                                           If(bOscuraCosto, "", " (|" & dCosto.ToString(oApp.FormatPrzUn) & "|)") & ".")
            Select Case strControllo
                Case "B"
                    ThrowRemoteEvent(New NTSEventArgs("", strMsg & vbCrLf & oApp.Tr(Me, 0, "Impossibile salvare.")))
                    Return False
                Case "A", "P"
                    Dim oEvento As New NTSEventArgs(If(strControllo = "A", "MSG_NOYES", "INPUTPWD"), strMsg & vbCrLf & _
                                                    If(strControllo = "A", oApp.Tr(Me, 0, "Proseguire ugualmente?"), oApp.Tr(Me, 0, "Indicare la password per proseguire.")))
                    ThrowRemoteEvent(oEvento)
                    If strControllo = "A" Then Return oEvento.RetValue <> "NO"
                    Return UCase(oEvento.RetValue) = UCase(strPassword)
            End Select
            Return False
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function
#End Region

#Region " Descriptions and dates "
    ''' <summary>The description of a document type, as the messages name it; "" for a type without one.</summary>
    Public Overridable Function DescrTipork(ByVal strTipork As String) As String
        Select Case strTipork
            Case "A" : Return oApp.Tr(Me, 0, "Fattura immediata emessa")
            Case "B" : Return oApp.Tr(Me, 0, "D.D.T. emesso")
            Case "C" : Return oApp.Tr(Me, 0, "Corrispettivo emesso")
            Case "D" : Return oApp.Tr(Me, 0, "Fattura differita emessa")
            Case "E" : Return oApp.Tr(Me, 0, "Nota di addebito emessa")
            Case "F" : Return oApp.Tr(Me, 0, "Ricevuta fiscale emessa")
            Case "I" : Return oApp.Tr(Me, 0, "Riemissione ricevuta fiscale")
            Case "J" : Return oApp.Tr(Me, 0, "Nota di accredito ricevuta")
            Case "K" : Return oApp.Tr(Me, 0, "Fattura differita ricevuta")
            Case "L" : Return oApp.Tr(Me, 0, "Fattura immediata ricevuta")
            Case "M" : Return oApp.Tr(Me, 0, "D.D.T. ricevuto")
            Case "N" : Return oApp.Tr(Me, 0, "Nota di accredito emessa")
            Case "P" : Return oApp.Tr(Me, 0, "Fattura/ricevuta fiscale differita")
            Case "S" : Return oApp.Tr(Me, 0, "Fattura/ricevuta fiscale emessa")
            Case "T" : Return oApp.Tr(Me, 0, "Carico da produzione")
            Case "U" : Return oApp.Tr(Me, 0, "Scarico a produzione")
            Case "W" : Return oApp.Tr(Me, 0, "Nota di prelievo")
            Case "Z" : Return oApp.Tr(Me, 0, "Bolla di movimentazione interna")
        End Select
        Return ""
    End Function
    ''' <summary>The description of an order type, as the messages name it; "" for a type without one.</summary>
    Public Overridable Function DescrTiporkOr(ByVal strTipork As String) As String
        Select Case strTipork
            Case "Q" : Return oApp.Tr(Me, 0, "Preventivo")
            Case "R" : Return oApp.Tr(Me, 0, "Impegno cliente")
            Case "#" : Return oApp.Tr(Me, 0, "Impegno di commessa")
            Case "O" : Return oApp.Tr(Me, 0, "Documento fornitore")
            Case "H" : Return oApp.Tr(Me, 0, "Documento di produzione")
        End Select
        Return ""
    End Function
    ''' <summary>The description of a block code of a customer or an order ("N" none).</summary>
    Public Overridable Function DescrBlocco(ByVal strBlocco As String) As String
        Select Case strBlocco
            Case "N" : Return Tr("Nessuno")
            Case "S" : Return Tr("Bloccato")
            Case Else : Return strBlocco
        End Select
    End Function
    ''' <summary>The last day of the month of strData, as a short date ("14/02/2024" gives "29/02/2024").</summary>
    Public Overridable Function FineMese(ByVal strData As String) As String
        Dim dtData As Date = NTSCDate(strData)
        Return New Date(dtData.Year, dtData.Month, Date.DaysInMonth(dtData.Year, dtData.Month)).ToShortDateString
    End Function
#End Region

#Region " Locks, log, licence, services "
    ''' <summary>This entity in the lock table (DOCLOCK.dl_sessione): one per entity object.</summary>
    Private ReadOnly strIdLock As String = Guid.NewGuid.ToString("N")

    ''' <summary>
    ''' Records in DOCLOCK that this entity holds a document of the current company, with its
    ''' user and time. bDocCorrente: the document it has open, which replaces the one it had open
    ''' before (no type: a new document, not stored, so only the old lock goes); otherwise another
    ''' document it works on (an order or picking note it evades), held until DocumentLockRemove.
    ''' </summary>
    Public Overridable Sub DocumentLockAdd(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal bDocCorrente As Boolean)
        Try
            If bDocCorrente Then ocldBase.Esegui("DELETE FROM doclock WHERE dl_sessione = @p0 AND dl_doccorr = 'S'", strIdLock)
            If strTipork = "" Then Return
            ocldBase.Esegui("INSERT OR IGNORE INTO doclock (codditt, dl_tipork, dl_anno, dl_serie, dl_numdoc, dl_riga, dl_sessione, dl_doccorr, dl_opnome, dl_datora)" & _
                            " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", _
                            strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, nRiga, strIdLock, If(bDocCorrente, "S", "N"), oApp.User.Nome, Now)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' strMessaggio gets who else (another entity) holds the document and since when, or "" when
    ''' no one does.
    ''' </summary>
    Public Overridable Sub DocumentLockCheck(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef strMessaggio As String)
        Dim dttLock As DataTable
        Try
            strMessaggio = ""
            dttLock = ocldBase.OpenRecordset("SELECT dl_opnome, dl_datora FROM doclock WHERE codditt = @p0 AND dl_tipork = @p1 AND dl_anno = @p2 AND dl_serie = @p3" & _
                                             " AND dl_numdoc = @p4 AND dl_riga = @p5 AND dl_sessione <> @p6 ORDER BY dl_datora", _
                                             strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, nRiga, strIdLock)
            If dttLock.Rows.Count > 0 Then
                strMessaggio = oApp.Tr(Me, 0, "Il documento è già aperto dall'operatore |" & NTSCStr(dttLock.Rows(0)("dl_opnome")).Trim & "| dal |" & _
                                       NTSCDate(dttLock.Rows(0)("dl_datora")).ToString & "|.")
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>Lets go every document this entity holds (after a save, a restore, or before it moves to another).</summary>
    Public Overridable Sub DocumentLockRemove()
        Try
            ocldBase.Esegui("DELETE FROM doclock WHERE dl_sessione = @p0", strIdLock)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub
    ''' <summary>The log of an operation in progress (LogStart .. LogStop).</summary>
    Private swLog As System.IO.StreamWriter = Nothing

    ''' <summary>
    ''' Starts the log of operation strNomeLog: the file "entity_user.log" (CLEVEBOLL_name.log) in
    ''' the server directory of oApp, emptied, with the operation's name on its first line;
    ''' nCountLog counts its errors from 0. False when the file cannot be written.
    ''' </summary>
    Public Overridable Function LogStart(ByVal strNomeLog As String) As Boolean
        Try
            LogStop()
            swLog = New System.IO.StreamWriter(System.IO.Path.Combine(oApp.ServerDir, Me.GetType.Name & "_" & oApp.User.Nome & ".log"), False)
            swLog.WriteLine(strNomeLog)
            swLog.Flush()
            nCountLog = 0
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function
    ''' <summary>Writes strTesto in the log started by LogStart; bErrore counts it in nCountLog.</summary>
    Public Overridable Sub LogWrite(ByVal strTesto As String, ByVal bErrore As Boolean)
        swLog.WriteLine(strTesto)
        swLog.Flush()
        If bErrore Then nCountLog += 1
    End Sub
    ''' <summary>Closes the log, if one is open.</summary>
    Public Overridable Sub LogStop()
        If swLog Is Nothing Then Return
        swLog.Dispose()
        swLog = Nothing
    End Sub
    ''' <summary>The module mask of company strDitta in the licence (oApp).</summary>
    Public Overridable Function ModuliDittaDitt(ByVal strDitta As String) As Integer
        Return oApp.ModuliDittaDitt(strDitta)
    End Function
    ''' <summary>The extended module mask of company strDitta in the licence (oApp).</summary>
    Public Overridable Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Return oApp.ModuliExtDittaDitt(strDitta)
    End Function
    ''' <summary>The supplementary module mask of company strDitta in the licence (oApp).</summary>
    Public Overridable Function ModuliSupDittaDitt(ByVal strDitta As String) As Integer
        Return oApp.ModuliSupDittaDitt(strDitta)
    End Function
    ''' <summary>
    ''' Creates the entity that a dll name stands for: "BEVEPNFA" gives a new CLEVEPNFA (the
    ''' class named "CL" and the name without its "B"). strErrore gets the reason when there is no
    ''' such class. The directories, the caller and the remoting arguments name where the original
    ''' loaded it from: the classes are all in this library.
    ''' </summary>
    Public Overridable Function NTSIstanziaDll(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strChiamante As String, ByVal strDll As String, ByRef objOut As Object, ByRef strErrore As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        Dim tpClasse As Type = GetType(CLEMGDOCU).Assembly.GetType("SytaVan.CL" & strDll.Substring(1), False, True)
        If tpClasse Is Nothing Then
            strErrore = oApp.Tr(Me, 0, "Classe |CL" & strDll.Substring(1) & "| non trovata.")
            Return False
        End If
        objOut = Activator.CreateInstance(tpClasse)
        Return True
    End Function
    ''' <summary>
    ''' Lets a customisation replace a method: when oCustomClass has a public method with the name
    ''' of oMetodo that takes the caller followed by oMetodo's arguments, it runs with arrParams,
    ''' its ByRef arguments come back in arrParams, its result in objRet, and True tells the caller
    ''' to skip its own code. Without one (or without oCustomClass) it returns False.
    ''' </summary>
    Public Overridable Function CheckInvokeCustomFunction(ByVal oCustomClass As Object, ByVal oChiamante As Object, ByVal oMetodo As System.Reflection.MethodBase, ByRef arrParams As System.Collections.ArrayList, ByRef objRet As Object) As Boolean
        If oCustomClass Is Nothing Then Return False
        For Each miCustom As System.Reflection.MethodInfo In oCustomClass.GetType.GetMethods()
            If miCustom.Name <> oMetodo.Name OrElse miCustom.GetParameters.Length <> arrParams.Count + 1 Then Continue For
            Dim aArgs As New List(Of Object)
            aArgs.Add(oChiamante)
            aArgs.AddRange(arrParams.ToArray)
            Dim aValori() As Object = aArgs.ToArray
            objRet = miCustom.Invoke(oCustomClass, aValori)
            For n As Integer = 0 To arrParams.Count - 1
                arrParams(n) = aValori(n + 1)
            Next
            Return True
        Next
        Return False
    End Function
#End Region

End Class
