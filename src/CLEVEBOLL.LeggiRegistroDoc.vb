' Loads the document-type options that drive document handling in this class, and clears
' per-document fields before the base class does its own reset. LeggiRegistroDoc reads the general
' registry once per instance and fetches the block configuration on every call. It then loads
' dozens of options for one document type into class fields, each read with the type and its
' matching GLOB-prefixed value, and skips the whole load when the type equals the one loaded last.
' ResetVar zeroes a few numbering and state fields, then defers to the base ResetVar. Both methods
' route exceptions through GestError, either rethrowing or raising a remote event.
#Region "Imports"

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN_STR
Imports SytaVan.CLN_DATE
Imports System.Data.SqlClient
Imports SytaVan.CLN_DB
#End Region

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Returns True when the options are loaded or nothing needs loading. On an error that is
    ''' raised as a remote event instead of thrown, it falls through and returns the Boolean
    ''' default, False.
    ''' </summary>
    Public Overridable Function LeggiRegistroDoc(ByVal strTipodoc As String) As Boolean
        Dim nTmp As Int32
        Try
            ' The general registry is read only the first time this flag is found False, so the
            ' options below can rely on LeggiRegistro having run.
            If Not lLettoRegistro Then
                LeggiRegistro()
                lLettoRegistro = True
            End If

            ' This call comes before both early returns, so it runs for every call, even for the
            ' same document type or when per-type options are switched off.
            oCleComm.AccconfGetBlocchi(strDittaCorrente, strTipodoc, dttAccconf)

            ' With per-type options disabled, the fields keep whatever values they already hold
            ' and the call still counts as a success.
            If Not bLeggiOpzioniDoc Then Return True
            ' The type acts as a cache key: calling again with the same type keeps the current
            ' fields and skips every settings read below.
            If strTipodoc = strLastTiporkRegistroDoc Then Return True

            strLastTiporkRegistroDoc = strTipodoc
            ' Each read passes the company, the program and section keys, the option name, a
            ' default text and the document type. The last argument is the GLOB-prefixed field of
            ' the same option, in text form.
            strCalcPesi = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "Calc_pesi_in_doc", "N", strTipodoc, strGLOBCalcPesi)
            strTestScomin = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "Test_scorta_min", "N", strTipodoc, strGLOBTestScomin)
            strTestEsist = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "Test_esistenza", "N", strTipodoc, strGLOBTestEsist)
            strTestEsistArtTc = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestEsistArticoliTC", "C", strTipodoc, strGLOBTestEsistArtTc)
            strContrFidoInsolinInsDoc = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "Contr_fido_insol_doc", "N", strTipodoc, strGLOBContrFidoInsolinInsDoc)
            ' This flag is only ever turned off here. Nothing in this method sets it back to True,
            ' so a later type without the option does not restore it.
            If strContrFidoInsolinInsDoc = "S" Then bSegnalaCreazDocumCliFornBloccati = False
            strVisMemList1 = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "Vis_mem_list1_doc", "N", strTipodoc, strGLOBVisMemList1)
            strVisNoteConto = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "Vis_note_conto_in_doc", "N", strTipodoc, strGLOBVisNoteConto)
            strVisNoteContoApertura = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "Vis_note_conto_in_apertura", "N", strTipodoc, strGLOBVisNoteContoApertura)
            ' Booleans travel as text: the global goes out as "-1" or "0", and Val(...) <> 0 turns
            ' the reply back. For example, "-1" gives Val = -1, so True; "0" gives False; text
            ' that does not start with a number gives Val = 0, so False.
            bUsaKeyMag = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "UsaKeymag", "0", strTipodoc, IIf(bGLOBUsaKeyMag, "-1", "0").ToString())) <> 0)
            bMantieniMagRigheOrdine = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "MantieniMagazRigheOrdine", "0", strTipodoc, IIf(bGLOBMantieniMagRigheOrdine, "-1", "0").ToString())) <> 0)
            bEliminaMessaggioCambioDatiTest = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "EliminaMessaggioCambioDatiTest", "0", strTipodoc, IIf(bGLOBEliminaMessaggioCambioDatiTest, "-1", "0").ToString())) <> 0)
            ' The TestSottoCosto settings go through UCase, so a stored "s" ends up as "S" in the
            ' field.
            strTestSottoCosto = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestSottoCosto", "N", strTipodoc, strGLOBTestSottoCosto))
            strTestSottoCostoModifica = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestSottoCostoModifica", "N", strTipodoc, strGLOBTestSottoCostoModifica))
            strTestSottoCostoQuando = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestSottoCostoQuando", "A", strTipodoc, strGLOBTestSottoCostoQuando))
            strTestSottoCostoTipo = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestSottoCostoTipo", "U", strTipodoc, strGLOBTestSottoCostoTipo))
            strTestSottoCostoZero = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestSottoCostoZero", "S", strTipodoc, strGLOBTestSottoCostoZero))
            ' The minimum markup goes out as the decimal global in text form, and the reply is
            ' converted back through NTSCDec.
            dTestSottoCostoRicaricoMinimo = NTSCDec(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestSottoCostoRicaricoMinimo", "0", strTipodoc, dGLOBTestSottoCostoRicaricoMinimo.ToString()))
            strCalcolaSpeseTrasp = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "CalcolaSpeseTrasp", "N", strTipodoc, strGLOBCalcolaSpeseTrasp)

            ' This reply is assigned without Val, so it depends on the implicit conversion of the
            ' text to the field's type.
            bCalcolaSpeseTraspSoloNuovi = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "CalcolaSpeseTraspSoloNuovi", "0", strTipodoc, IIf(bGLOBCalcolaSpeseTraspSoloNuovi, "-1", "0").ToString())
            ' Unlike its neighbours, the value sent with the type comes from this field's own
            ' current value, encoded as "S"/"N". The field becomes True only when the reply equals
            ' "S".
            bUsaVettore1perCalcoloSpeseTrasp = IIf(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "UsaVettore1perCalcoloSpeseTrasp", "N", strTipodoc, IIf(bUsaVettore1perCalcoloSpeseTrasp, "S", "N").ToString()) = "S", True, False)

            ' The default for this option is a single space, not an empty string.
            strTestEsistQuando = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "Test_esistenza_quando", " ", strTipodoc, strGLOBTestEsistQuando))
            strNoteNuoviDocumenti = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "NoteNuoviDocumenti", "", strTipodoc, strGLOBNoteNuoviDocumenti)
            bRiportaNote1CF = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RiportaNote1CF", "0", strTipodoc, IIf(bGLOBRiportaNote1CF, "-1", "0").ToString())) <> 0)
            bRiportaNote2CF = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RiportaNote2CF", "0", strTipodoc, IIf(bGLOBRiportaNote2CF, "-1", "0").ToString())) <> 0)
            bIgnoraMagTestata1Ordine = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "IgnoraMagTestata1Ordine", "0", strTipodoc, IIf(bGLOBIgnoraMagTestata1Ordine, "-1", "0").ToString())) <> 0)
            bRiproponiDataDoc = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RiproponiDataDoc", "0", strTipodoc, IIf(bGLOBRiproponiDataDoc, "-1", "0").ToString())) <> 0)
            ' The price, discount and commission recalculation options are whole numbers, read
            ' through Val and then NTSCInt, so a reply such as "2" yields 2.
            nRicalcPrezziOrd = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RicalcolaPrezziOrdini", "0", strTipodoc, nGLOBRicalcPrezziOrd.ToString())))
            nRicalcPrezziNota = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RicalcolaPrezziNote", "0", strTipodoc, nGLOBRicalcPrezziNota.ToString())))
            nRicalcScontiOrd = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RicalcolaScontiOrdini", "0", strTipodoc, nGLOBRicalcScontiOrd.ToString())))
            nRicalcScontiNota = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RicalcolaScontiNote", "0", strTipodoc, nGLOBRicalcScontiNota.ToString())))
            nRicalcProvvOrd = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RicalcolaProvvigioniOrdini", "0", strTipodoc, nGLOBRicalcProvvOrd.ToString())))
            nRicalcProvvNota = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RicalcolaProvvigioniNote", "0", strTipodoc, nGLOBRicalcProvvNota.ToString())))
            bChiediContoOrdini = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "ChiediContoOrdini", "0", strTipodoc, IIf(bGLOBChiediContoOrdini, "-1", "0").ToString())) <> 0)
            ' The default here is "1", where most neighbouring numeric options default to "0".
            nVisMemNumList = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "VisMemNumList", "1", strTipodoc, nGLOBVisMemNumList.ToString())))
            bDisabilitaMsgPrezzoZero = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "DisabilitaMsgPrezzoZero", "0", strTipodoc, IIf(bGLOBDisabilitaMsgPrezzoZero, "-1", "0").ToString())) <> 0)
            bDisabilitaMsgQuantZero = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "DisabilitaMsgQuantZero", "0", strTipodoc, IIf(bGLOBDisabilitaMsgQuantZero, "-1", "0").ToString())) <> 0)
            bContoNuoviDoc = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "ContoNuoviDoc", "0", strTipodoc, IIf(bGLOBContoNuoviDoc, "-1", "0").ToString())) <> 0)
            nContoNuoviDocQuale = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "ContoNuoviDocQuale", "0", strTipodoc, nGLOBContoNuoviDocQuale.ToString())))
            bChiediDestInTestata = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "ChiediDestInTestata", "0", strTipodoc, IIf(bGLOBChiediDestInTestata, "-1", "0").ToString())) <> 0)
            bRilevaDisponibPerCommessa = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RilevaDisponibPerCommessa", "0", strTipodoc, IIf(bGLOBRilevaDisponibPerCommessa, "-1", "0").ToString())) <> 0)
            strTestEsistCome = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestEsistCome", "E", strTipodoc, strGLOBTestEsistCome)
            bTestEsistPerComm = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TestEsistPerComm", "0", strTipodoc, IIf(bGLOBTestEsistPerComm, "-1", "0").ToString())) <> 0)
            bUsaMagStockArticolo = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "UsaMagStockArticolo", "0", strTipodoc, IIf(bGLOBUsaMagStockArticolo, "-1", "0").ToString())) <> 0)
            bIncassoTotalePagContanti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "IncassoTotalePagContanti", "0", strTipodoc, IIf(bGLOBIncassoTotalePagContanti, "-1", "0").ToString())) <> 0)
            bFiltroMagazRigheOrdini = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "FiltroMagazRigheOrdini", "0", strTipodoc, IIf(bGLOBFiltroMagazRigheOrdini, "-1", "0").ToString())) <> 0)
            nFiltroMagazRigheOrdiniEscludiTipobf = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "FiltroMagazRigheOrdiniEscludiTipobf", "0", strTipodoc, nGLOBFiltroMagazRigheOrdiniEscludiTipobf.ToString())))
            bRiapriDocSuSalva = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "RiapriDocSuSalva", "0", strTipodoc, bGLOBRiapriDocSuSalva.ToString())))
            bDopoStpChiamaStpRegCassa = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "DopoStpChiamaStpRegCassa", "0", strTipodoc, IIf(bGLOBDopoStpChiamaStpRegCassa, "-1", "0").ToString())) <> 0)
            bSalvaCondizioniFinali = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "SalvaCondizioniFinali", "0", strTipodoc, IIf(bGLOBSalvaCondizioniFinali, "-1", "0").ToString())) <> 0)
            ' The two settings for where final conditions are saved, for customers and for
            ' suppliers, both default to "2".
            nSalvaCondizioniFinaliClientiDove = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "SalvaCondFinaliCliDove", "2", strTipodoc, nGLOBSalvaCondizioniFinaliClientiDove.ToString())))
            nSalvaCondizioniFinaliFornitoriDove = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "SalvaCondFinaliForDove", "2", strTipodoc, nGLOBSalvaCondizioniFinaliFornitoriDove.ToString())))
            bEvadendoRiportaSempreDatiTrasp = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "EvadendoRiportaSempreDatiTrasp", "0", strTipodoc, IIf(Not (bGLOBEvadendoRiportaSempreDatiTrasp = 0), "-1", "0").ToString())))

            ' The two transport-document type codes start from their globals, so a missing or
            ' rejected per-type value leaves the global codes in place.
            nPeveTipobf = nGLOBPeveTipobf
            nPeacTipobf = nGLOBPeacTipobf
            ' The literal "-1" is sent instead of a global, so -1 marks the case where no per-type
            ' default was found.
            nTmp = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "DefaultTipoBf", "0", strTipodoc, "-1")))
            ' Example: a reply of "5" gives nTmp = 5. If ValCodiceDb accepts 5 against TABTPBF,
            ' both codes become 5; if the check fails, both keep their globals. An empty reply
            ' gives Val = 0, so 0 is the value checked.
            If (nTmp <> -1) Then
                If oCldBoll.ValCodiceDb(nTmp.ToString(), strDittaCorrente, "TABTPBF", "N") Then
                    nPeveTipobf = nTmp
                    nPeacTipobf = nTmp
                End If
            End If

            bMovimQtaLotti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "MovimQtaLotti", "0", strTipodoc, IIf(bGLOBMovimQtaLotti, "-1", "0").ToString())) <> 0)
            bModifColliSuQuant = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "ModifColliSuQuant", "0", strTipodoc, IIf(bGLOBModifColliSuQuant, "-1", "0").ToString())) <> 0)
            bDisabilitaCheckDateAnteriori = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "DisabilitaCheckDateAnteriori", "0", strTipodoc, IIf(bGLOBDisabilitaCheckDateAnteriori, "-1", "0").ToString())) <> 0)
            ' This option sends a fixed "0" instead of a GLOB-prefixed value.
            nTrattaSoloCliFornDellAgente = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "TrattaSoloCliFornDellAgente", "0", strTipodoc, "0")))
            bConsentiCreazDocumCliFornBloccoFisso = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "ConsentiCreazDocumCliFornBloccoFisso", "0", strTipodoc, IIf(bGLOBConsentiCreazDocumCliFornBloccoFisso, "-1", "0").ToString())) <> 0)
            bConfermacompilazioneSchedaTrasp = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "ConfermacompilazioneSchedaTrasp", "0", strTipodoc, IIf(bGLOBConfermacompilazioneSchedaTrasp, "-1", "0").ToString())) <> 0)
            bApriAnalottiDopoNew = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OpzioniDoc", ".", "ApriAnalottiDopoNew", "0", strTipodoc, IIf(bGLOBApriAnalottiDopoNew, "-1", "0").ToString())


            ' This whole number goes through NTSCInt without Val, so the returned text reaches
            ' NTSCInt as it is.
            nInibisciTipiArticoliDiversi = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "InibisciTipiArticoliDiversi", "0", strTipodoc, nGLOBInibisciTipiArticoliDiversi.ToString()))
            ' The date for the different-article-type check stays as text, with an empty string as
            ' its default.
            strDataInibisciArticoliDiversi = NTSCStr(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "DataInibisciArticoliDiversi", "", strTipodoc, strGLOBDataInibisciArticoliDiversi))
            bArticoliDiversiChiediConferma = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "ArticoliDiversiChiediConferma", "0", strTipodoc, IIf(bGLOBArticoliDiversiChiediConferma, "-1", "0").ToString())

            bMsgPrezzoZeroFinale = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "OpzioniDoc", ".", "MsgPrezzoZeroFinale", "0", strTipodoc, IIf(bGLOBMsgPrezzoZeroFinale, "-1", "0").ToString())) <> 0)
            bSpezzaDocArt62Deterior = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDoc", ".", "SpezzaDocArt62Deterior", "0", strTipodoc, IIf(bGLOBSpezzaDocArt62Deterior, "-1", "0").ToString())
            bControllaRifPartireDocRicevuti = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONIDOC", ".", "ControllaRifPartireDocRicevuti", "0", strTipodoc, IIf(bGLOBControllaRifPartireDocRicevuti, "-1", "0").ToString())

            ' Reached only when every read above completes. Any exception jumps to the handler and
            ' skips this assignment.
            LeggiRegistroDoc = True
        Catch ex As Exception
            ' GestErrorCallThrow decides the route: rethrow as an NTSException wrapping the
            ' GestError result, or report through a remote event and return normally.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Clears the fields this class adds, then returns the base class's own reset result.
    ''' </summary>
    Public Overrides Function ResetVar() As Boolean
        Try
            ' The VAT register, protocol number and protocol suffix are set to 0, 0 and an empty
            ' string before each new document.
            nRegiva = 0
            lNumprot = 0
            strAlfpro = ""
            ' The two process flags and the number held for the split document are cleared, so
            ' state from a previous document does not carry into the next.
            bCarProdInAvlavp = False
            bInEvasioneDaFattFigurativa = False
            lDeteriorNumDoc = 0
            ' The base reset runs after these fields are cleared. Its result becomes this method's
            ' result, so a False from the base is passed on unchanged.
            ResetVar = MyBase.ResetVar()
        Catch ex As Exception
            ' Errors are handled the same way as in LeggiRegistroDoc. When the error is reported
            ' as a remote event, ResetVar returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
End Class
