' Loads the document-entry options for the current company into fields of the class, reading each
' one through oCldBoll (once through oCldDocu) with a fixed section path, a key name and a
' default. Most numeric flags become Booleans by testing Val of the stored text against zero, and
' a few values are split, range-checked or overridden by other options. After the reads, a subset
' of the working fields is copied into matching GLOB fields, so those copies hold the values as
' they were at load time. Any exception stops the remaining reads and is either rethrown as
' NTSException or raised as a remote event, depending on GestErrorCallThrow.
Imports SytaVan.CLN__STD
Imports SytaVan.CLNFRAME

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "Funzioni apertura e salvataggio dati"
    ''' <summary>
    ''' Reads every option in one pass and keeps no local state beyond two split arrays. Fields
    ''' assigned before an exception keep their new values and fields after it keep whatever they
    ''' held before. A derived class can override the sub and call it through MyBase to read extra
    ''' keys on top of these.
    ''' </summary>
    Public Overridable Sub LeggiRegistro()
        Try
            ' Most keys below follow one pattern: company code, section path, key name, default,
            ' an omitted argument, then the same default again. Val turns the text into a number
            ' and the result is True for any non-zero value, so "1" and "-1" both give True. "0",
            ' an empty string and non-numeric text all give False, since Val returns 0 for text
            ' that does not start with a number.
            bApplicaFiltroDestInSelOrd = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ApplicaFiltroDestInSelOrd", "0", , "0")) <> 0)

            strCalcPesi = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Calc_pesi_in_doc", "N", , "N")
            strTestScomin = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Test_scorta_min", "N", , "N")
            strTestEsist = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Test_esistenza", "N", , "N")
            strTestEsistArtTc = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestEsistArticoliTC", "C", , "C")
            strContrFidoInsolinInsDoc = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Contr_fido_insol_doc", "N", , "N")
            strVisMemList1 = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Vis_mem_list1_doc", "N", , "N")
            strAutoNumProt = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Prot_su_doc_ric", "N", , "N")
            strRipartiSpeaccSuValstat = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Rip_spesa_acc", "N", , "N")
            strVisNoteConto = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Vis_note_conto_in_doc", "N", , "N")
            strVisNoteContoApertura = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Vis_note_conto_in_apertura", "N", , "N")
            ' The default here is a single space, not an empty string, and the next line uses the
            ' same default.
            strTipValSemPf = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Tipo_valorizz_sem_pf", " ", , " ")
            strTipoListinoMat = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Tipo_list_costi_mat_carichi", " ", , " ")
            ' A stored value of "2" or "-1" makes this True just as "1" does, because only
            ' non-zero is tested.
            bUsaKeyMag = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "UsaKeymag", "0", , "0")) <> 0)
            bReprintDoc = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ConfermaRistampa", "0", , "0")) <> 0)
            bMantieniMagRigheOrdine = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "MantieniMagazRigheOrdine", "0", , "0")) <> 0)
            ' Read through GetSettingBus without strDittaCorrente, unlike the company-scoped reads
            ' around it, and with the section written in upper case.
            bSegnalaDiffMagaz = (Val(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "SegnalaDiffMagaz", "0", , "0")) <> 0)
            bEliminaMessaggioCambioDatiTest = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "EliminaMessaggioCambioDatiTest", "0", , "0")) <> 0)
            ' Defaults to 1 rather than 0. Val keeps only the leading numeric part, so a stored
            ' "5x" gives 5.
            nIncremContatoreRiga = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "IncremContatoreRiga", "1", , "1")))
            strTestSottoCosto = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestSottoCosto", "N", , "N"))
            strTestSottoCostoModifica = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestSottoCostoModifica", "N", , "N"))
            ' The one sub-cost option read without the company code.
            bTestSottoCostoBolMovInt = (Val(oCldBoll.GetSettingBus("Bsveboll", "Opzioni", ".", "TestSottoCostoBolMovInt", "0", , "0")) <> 0)
            strTestSottoCostoQuando = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestSottoCostoQuando", "A", , "A"))
            strTestSottoCostoTipo = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestSottoCostoTipo", "U", , "U"))
            strTestSottoCostoZero = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestSottoCostoZero", "S", , "S"))
            ' Read straight into a decimal without Val, unlike the integer options.
            dTestSottoCostoRicaricoMinimo = NTSCDec(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestSottoCostoRicaricoMinimo", "0", , "0"))
            bTestSottoCostoOscuraCosto = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestSottoCostoOscuraCosto", "0", , "0")) <> 0)
            bApriAnagraficaPrivata = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ApriAnagraficaPrivata", "0", , "0")) <> 0)
            ' The default is "-1", so with no stored value this flag is True. Only an explicit "0"
            ' turns it off.
            bAggScarichiMateriali = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "AggScarichiMateriali", "-1", , "-1")) <> 0)

            bSalvaCondizioniFinali = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "SalvaCondizioniFinali", "0", , "0")) <> 0)
            ' The client and supplier variants on this line and the next both default to 2, not 0.
            nSalvaCondizioniFinaliClientiDove = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "SalvaCondFinaliCliDove", "2", , "2")))
            nSalvaCondizioniFinaliFornitoriDove = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "SalvaCondFinaliForDove", "2", , "2")))
            bCalcolaScadUsaSempreDatdoc = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "CalcolaScadUsaSempreDatdoc", "0", , "0")) <> 0)
            bTestCostoCaricoRiga = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestCostoCaricoRiga", "0", , "0")) <> 0)
            bTestCostoCaricoFinale = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestCostoCaricoFinale", "0", , "0")) <> 0)
            ' Holds one or two list numbers separated by a semicolon, with "1" as the default.
            Dim strTestCostoCaricoListino = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestCostoCaricoList", "1", , "1")
            ' Split always returns at least one element, even for an empty string, so index 0
            ' below is always valid.
            Dim vCostoCaricoListino As String() = strTestCostoCaricoListino.Split(";"c)
            ' "3;5" gives 3 and 5. "3;5;7" also gives 3 and 5, because elements past the second
            ' are ignored.
            If vCostoCaricoListino.Length > 1 Then
                nTestCostoCaricoListino1 = NTSCInt(vCostoCaricoListino(0))
                nTestCostoCaricoListino2 = NTSCInt(vCostoCaricoListino(1))
            Else
                ' A single value such as "4" sets the first number to 4 and forces the second to
                ' 0, so a previous second value is never kept.
                nTestCostoCaricoListino1 = NTSCInt(vCostoCaricoListino(0))
                nTestCostoCaricoListino2 = 0
            End If
            dTestCostoCaricoPercDiff = NTSCDec(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestCostoCaricoPercDiff", "0", , "0"))

            bTestCostoCaricoAncheSL = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestCostoCaricoAncheSL", "0", , "0")) <> 0)
            bTestCostoCaricoInferiore = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestCostoCaricoInferiore", "0", , "0")) <> 0)
            nArrotonda5Cent = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Arrotonda5Cent", "0", , "0"))

            strCalcolaSpeseTrasp = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "CalcolaSpeseTrasp", "N", , "N")
            ' The stored text is assigned to the Boolean without Val, so it relies on the language
            ' converting "0" or "-1" to a Boolean.
            bCalcolaSpeseTraspSoloNuovi = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "CalcolaSpeseTraspSoloNuovi", "0", , "0")
            ' True only when the stored value equals "S". The default "N" and any other text give
            ' False.
            bUsaVettore1perCalcoloSpeseTrasp = IIf(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "UsaVettore1perCalcoloSpeseTrasp", "N", , "N") = "S", True, False)


            ' The default is a single space, and the value is upper-cased like the sub-cost
            ' options.
            strTestEsistQuando = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Test_esistenza_quando", " ", , " "))
            ' The default is an empty string, so with no stored value no text is set up for new
            ' documents here.
            strNoteNuoviDocumenti = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoteNuoviDocumenti", "", , "")
            bRiportaNote1CF = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiportaNote1CF", "0", , "0")) <> 0)
            bRiportaNote2CF = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiportaNote2CF", "0", , "0")) <> 0)
            ' Read from the "Bscpcopr" section rather than the document section, and upper-cased.
            gstrTipoArtConf = UCase(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bscpcopr", "Opzioni", ".", "TipoArtConf", "0", , "0"))
            bIgnoraMagTestata1Ordine = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "IgnoraMagTestata1Ordine", "0", , "0")) <> 0)
            nSpeseDaRipartire = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "SpeseDaRipartire", "0", , "0")))
            bDisabilitaObblContoLavoro = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaObblContoLavoro", "0", , "0")) <> 0)
            bIgnoraMagDistintaBase = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "IgnoraMagDistintaBase", "0", , "0")) <> 0)
            nMagAccettazione = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "MagAccettazione", "0", , "0"))
            bRiproponiDataDoc = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiproponiDataDoc", "0", , "0")) <> 0)
            bRiportaCostiLavOPT = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiportaCostiLavOPT", "0", , "0")) <> 0)
            ' Read and kept like any other flag, but never copied into a GLOB field below.
            bTmp501 = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "Tmp501", "0", , "0")) <> 0)
            nRicalcPrezziOrd = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RicalcolaPrezziOrdini", "0", , "0")))
            nRicalcPrezziNota = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RicalcolaPrezziNote", "0", , "0")))
            nRicalcScontiOrd = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RicalcolaScontiOrdini", "0", , "0")))
            nRicalcScontiNota = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RicalcolaScontiNote", "0", , "0")))
            nRicalcProvvOrd = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RicalcolaProvvigioniOrdini", "0", , "0")))
            nRicalcProvvNota = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RicalcolaProvvigioniNote", "0", , "0")))
            bChiediContoOrdini = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ChiediContoOrdini", "0", , "0")) <> 0)
            bCalcolaColliPesiSuDocAperti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "CalcolaColliPesiSuDocAperti", "0", , "0")) <> 0)
            bDisabilitaCheckLotti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaCheckLotti", "0", , "0")) <> 0)
            bDisabilitaCheckUbicaz = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaCheckUbicaz", "0", , "0")) <> 0)
            bDisabilitaCheckCommesse = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaCheckCommesse", "0", , "0")) <> 0)
            bDisabilitaCheckFasi = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaCheckFasi", "0", , "0")) <> 0)
            bDisabilitaCheckMatricole = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaCheckMatricole", "0", , "0")) <> 0)
            ' Defaults to 1, not 0.
            nVisMemNumList = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "VisMemNumList", "1", , "1")))
            bLeggiOpzioniDoc = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "LeggiOpzioniDoc", "0", , "0")) <> 0)

            ' bCallPnfa only changes the default. When it is set and nothing is stored, the value
            ' is "-1" and the flag is True. Otherwise the default is "0" and the flag is False. A
            ' stored value wins in both branches.
            If bCallPnfa Then
                bProteggiDocContab = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ProteggiDocContab", "-1", , "-1")) <> 0)
            Else
                bProteggiDocContab = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ProteggiDocContab", "0", , "0")) <> 0)
            End If
            ' Same default switch as above, applied to ProteggiDocFatt.
            If bCallPnfa Then
                bProteggiDocFatt = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ProteggiDocFatt", "-1", , "-1")) <> 0)
            Else
                bProteggiDocFatt = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ProteggiDocFatt", "0", , "0")) <> 0)
            End If
            bForzaLetturaScontiQta = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ForzaLetturaScontiQta", "0", , "0")) <> 0)
            bForzaLetturaPrezziQta = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ForzaLetturaPrezziQta", "0", , "0")) <> 0)
            bDisabilitaMsgPrezzoZero = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaMsgPrezzoZero", "0", , "0")) <> 0)
            bDisabilitaMsgQuantZero = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaMsgQuantZero", "0", , "0")) <> 0)
            ' The text is assigned to the flag without Val. With the default "-1" this gives True
            ' through the language's string-to-Boolean conversion. The next line does the same.
            gbUsaFiltroCommessa = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "UsaFiltroCommessa", "-1", , "-1")
            gbUsaFiltroPadre = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "UsaFiltroPadre", "-1", , "-1")
            ' Defaults to 3 rather than 0.
            nCO2_ArrQuant = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "CO2_ArrQuant", "3", , "3")))
            bTMclav = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ChiediNumITPerClav", "0", , "0")) <> 0)
            bDisableCheckRegCassa = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisableCheckRegCassa", "0", , "0")) <> 0)
            bNoDatValDistinta = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoDatValDistinta", "0", , "0")) <> 0)
            bRiportaCambio1Ord = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiportaCambio1Ord", "0", , "0")) <> 0)
            bRiportaCambio1Nota = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiportaCambio1Nota", "0", , "0")) <> 0)
            bNoMsgCommessaDiversa = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoMsgCommessaDiversa", "0", , "0")) <> 0)
            bChiamaCollSilent = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ChiamaCollSilent", "0", , "0")) <> 0)
            bPrelistIvato = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "PrelistIvato", "0", , "0")) <> 0)
            bDisabilitaDecodificaBarcode = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DisabilitaDecodificaBarcode", "0", , "0")) <> 0)
            ' The default is the application's current quantity format, not a constant. The result
            ' goes to ImpostaFormatQtaEsistCorpo instead of a field.
            ImpostaFormatQtaEsistCorpo(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "FormatQtaEsistCorpo", oApp.FormatQta, , oApp.FormatQta))
            bCheckLottiInScarico = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "CheckLottiInScarico", "0", , "0")) <> 0)
            ' Kept as an integer, so a mode number above 1 is preserved rather than collapsed to
            ' True.
            nCheckUbicazInScarico = NTSCInt((Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "CheckUbicazInScarico", "0", , "0"))))
            bAddScontiPerPeso = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "AddScontiPerPeso", "0", , "0")) <> 0)
            gbRiportaFasiFantasmi = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiportaFasiFantasmi", "0", , "0")) <> 0)
            bContoNuoviDoc = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ContoNuoviDoc", "0", , "0")) <> 0)
            ' The numeric companion of the flag on the line above, read separately and both later
            ' copied to GLOB fields.
            nContoNuoviDocQuale = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ContoNuoviDocQuale", "0", , "0")))
            bModifTempiLavSuQtaScart = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ModifTempiLavSuQtaScart", "0", , "0")) <> 0)
            bChiediDestInTestata = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ChiediDestInTestata", "0", , "0")) <> 0)
            ' Defaults to 1.
            nConaiListinoContributo = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ConaiListinoContributo", "1", , "1")))
            bConaiDisableCheckCodart = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ConaiDisableCheckCodart", "0", , "0")) <> 0)
            bNoMsgCongruenzaConto = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoMsgCongruenzaConto", "0", , "0")) <> 0)
            bEvadendoRiportaSempreDatiTrasp = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "EvadendoRiportaSempreDatiTrasp", "0", , "0")))
            bRilevaDisponibPerCommessa = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RilevaDisponibPerCommessa", "0", , "0")) <> 0)
            ' Defaults to 9999, so with no stored value this code is 9999 rather than 0.
            lRilevaDisponibCodCommessa = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RilevaDisponibCodCommessa", "9999", , "9999")))
            strTestEsistCome = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestEsistCome", "E", , "E")
            bTestEsistPerComm = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "TestEsistPerComm", "0", , "0")) <> 0)
            nProponiArtSostitutivo = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ProponiArtSostitutivo", "0", , "0")))

            ' Expected as semicolon-separated entries, with "N" as the default.
            strDispMultiMag = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DispMultiMag", "N", , "N")
            bLetturaBCinArtRilevaDati = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "LetturaBCinArtRilevaDati", "0", , "0")) <> 0)
            ' Builds a comma list of the numeric entries only. "1;X;3" gives "1, 3". The default
            ' "N" gives an empty list.
            Dim vMag As String() = strDispMultiMag.Split(";"c)
            ' Cleared first so the list never carries entries left over from an earlier load.
            strElencoMagazzini = ""
            For nIndex As Integer = 0 To vMag.Length - 1
                If IsNumeric(vMag(nIndex)) Then
                    strElencoMagazzini &= vMag(nIndex) & ", "
                End If
            Next
            ' Removes the trailing ", " left by the loop. The check skips the trim when no entry
            ' was numeric, because Len minus 2 would be negative on an empty string.
            If strElencoMagazzini <> "" Then
                strElencoMagazzini = Mid(strElencoMagazzini, 1, Len(strElencoMagazzini) - 2)
            End If

            ' Read from the general "OPZIONI" section rather than the document section, and
            ' assigned without Val.
            bGestPVR = oCldBoll.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "GestPVR", "0", , "0")
            ' Not a registry setting. The company link flag comes from CollegaMGDI on the same
            ' object.
            bCollega_MG_DI = oCldBoll.CollegaMGDI(strDittaCorrente)
            ' Defaults to "-1", so this flag is True unless explicitly set to 0.
            bAbilOrdiniBarcode = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "AbilOrdiniBarcode", "-1", , "-1")) <> 0)
            bNoMsgCongruenzaMagimp = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoMsgCongruenzaMagimp", "0", , "0")) <> 0)
            nGestioneMatricSuNoteDiPrel = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "GestioneMatricSuNoteDiPrel", "0", , "0")))
            ' The value is kept both as a number here and as a Boolean on the next line. CBool
            ' makes any non-zero number True.
            lNoModifQuantSuColli = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoModifQuantSuColli", "0", , "0"))
            bNoModifQuantSuColli = CBool(lNoModifQuantSuColli)
            bBarcodeConQta = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "BarcodeConQta", "0", , "0")) <> 0)
            bBarcodeDerogaQta = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "BarcodeDerogaQta", "0", , "0")) <> 0)
            bConsMultiEvasRigheOrdNote = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ConsMultiEvasRigheOrdNote", "0", , "0")) <> 0)
            bBloccaAgente1 = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "BloccaAgente1", "0", , "0")) <> 0)
            bUsaMagStockArticolo = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "UsaMagStockArticolo", "0", , "0")) <> 0)
            bIncassoTotalePagContanti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "IncassoTotalePagContanti", "0", , "0")) <> 0)
            bFiltroMagazRigheOrdini = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "FiltroMagazRigheOrdini", "0", , "0")) <> 0)
            nFiltroMagazRigheOrdiniEscludiTipobf = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "FiltroMagazRigheOrdiniEscludiTipobf", "0", , "0")))
            bStornaProvvAcconti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "StornaProvvAcconti", "0", , "0")) <> 0)
            bNoEvasioneOrdSospesi = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoEvasioneOrdSospesi", "0", , "0")) <> 0)
            bDescrAggKitSuNote = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DescrAggKitSuNote", "0", , "0")) <> 0)
            bConfermaRigaBarcode = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ConfermaRigaBarcode", "0", , "0")) <> 0)
            bCodartDaBarcode = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "CodartDaBarcode", "0", , "0")) <> 0)
            bRiapriDocSuSalva = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiapriDocSuSalva", "0", , "0")))
            bDopoStpChiamaStpRegCassa = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DopoStpChiamaStpRegCassa", "0", , "0")) <> 0)
            bNonRiportareLottiDaCLav = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NonRiportareLottiDaCLav", "0", , "0")) <> 0)
            bMovimQtaLotti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "MovimQtaLotti", "0", , "0")) <> 0)
            bMantieniCausaliRigheNota = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "MantieniCausaliRigheNota", "0", , "0")) <> 0)
            bMantieniCausaliTestata1Nota = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "MantieniCausaliTestata1Nota", "0", , "0")) <> 0)
            bCarichiProdDaAvmg = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "CarichiProdDaAvmg", "0", , "0")) <> 0)
            bRifClavManuale = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RifClavManuale", "0", , "0")) <> 0)
            bNonCalcolaColli = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NonCalcolaColli", "0", , "0")) <> 0)
            ' Read only when bModTCO is set. Otherwise bAttivaRecentTCO is left untouched and
            ' keeps whatever value it already held.
            If bModTCO Then
                bAttivaRecentTCO = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "AttivaRecentTCO", "0", , "0")) <> 0)
            End If
            bModifColliSuQuant = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ModifColliSuQuant", "0", , "0")) <> 0)
            bNoTempiSuTerzisti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoTempiSuTerzisti", "0", , "0")) <> 0)
            bNoColliSuFigliKit = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NoColliSuFigliKit", "0", , "0")) <> 0)
            bRideterminaProvvsuRigheOrd = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RideterminaProvvsuRigheOrd", "0", , "0")) <> 0)
            bAggMovClaFasiPerCommessa = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "AggMovClaFasiPerCommessa", "0", , "0")) <> 0)
            bAggMovClaFasiFiltroCliente = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "AggMovClaFasiFiltroCliente", "0", , "0")) <> 0)
            bRendiBloccantiAlertCLavoro = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RendiBloccantiAlertCLavoro", "0", , "0")) <> 0)
            ' Kept as raw text from the general options section, with no Val or upper-casing.
            strQuandoAgContropManca = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Opzioni", ".", ".", "QuandoAgcontropManca", "0", , "0")
            ' Also read from the general options section, not the document section.
            bAbilitaPromozioni = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "Abilita_Promozioni", "0", , "0")) <> 0)
            bGestAlert = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "Abilita_Alert", "0", , "0")) <> 0)
            bSpeseIncSoloSuPrimaFatt = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "SpeseIncSoloSuPrimaFatt", "0", , "0")) <> 0)
            bNoAddebitoSpeincSuNoteCredito = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "NoAddebitoSpeincSuNoteCredito", "0", , "0")) <> 0)
            bDisabilitaObblContoCASuScarichiSL = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "DisabilitaObblContoCASuScarichiSL", "0", , "0")) <> 0)
            bDisabilitaCheckDateAnteriori = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "DisabilitaCheckDateAnteriori", "0", , "0")) <> 0)
            bNonProporreEvasioneIPSuNotePrel = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "NonProporreEvasioneIPSuNotePrel", "0", , "0")) <> 0)
            bNonMostrareImpegniPrenotASaldo = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "NonMostrareImpegniPrenotASaldo", "0", , "0")) <> 0)
            ' Defaults to "-1", so this flag is True unless explicitly disabled.
            bUsaCondPagContoFatt = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "Opzioni", ".", "UsaCondPagContoFatt", "-1", , "-1")) <> 0)
            bNonEreditareDateCompDaOrd = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "NonEreditareDateCompDaOrd", "0", , "0")) <> 0)
            ' Read from the general options section.
            bDeterminaBolliSuOperazEsenti = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Opzioni", ".", ".", "DeterminaBolliSuOperazEsenti", "0", , "0")) <> 0)
            bPrioritaCodeseArticolo = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "PrioritaCodeseArticolo", "0", , "0")) <> 0)
            bProponiFornSuZ = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "ProponiFornSuZ", "0", , "0")) <> 0)
            bPassaCommessaTestataHLMO = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "PassaCommessaTestataHLMO", "0", , "0")) <> 0)
            nIgnoraTipobfTestata1Ordine = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "IgnoraTipobfTestata1Ordine", "0", , "0"))
            bConsentiCreazDocumCliFornBloccoFisso = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "ConsentiCreazDocumCliFornBloccoFisso", "0", , "0")) <> 0)
            bConfermacompilazioneSchedaTrasp = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "ConfermacompilazioneSchedaTrasp", "0", , "0")) <> 0)
            bSegnalaCreazDocumCliFornBloccati = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "SegnalaCreazDocumCliFornBloccati", "0", , "0")) <> 0)
            If strContrFidoInsolinInsDoc = "S" Then bSegnalaCreazDocumCliFornBloccati = False
            bSegnalaEvasioneOrdBloccati = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "SegnalaEvasioneOrdBloccati", "0", , "0")) <> 0)
            bNoAttribRifCLav = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "NoAttribRifCLav", "0", , "0")) <> 0)
            bAttribRifCLavAttSuScarProdArtFasi = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "AttribRifCLavAttSuScarProdArtFasi", "0", , "0")) <> 0)
            ' Read from the "BSORGSOR" section, not the document section.
            bDisabilitaControlliSubcomm = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSORGSOR", "OPZIONI", ".", "DisabilitaControlliSubcomm", "0", , "0")) <> 0)
            ' Assigned without Val, relying on the language's string-to-Boolean conversion.
            bCreaFilePick = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "NotaPrelCreaPicking", "0", , "0")
            ' The default is an empty string.
            strDescrLinguaRifAcc = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DescrLinguaRifAcc", "", , "")
            bRiportaIncassato1Ord = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RiportaIncassato1Ord", "0", , "0")) <> 0)
            bRiportaAbbuono1Ord = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RiportaAbbuono1Ord", "0", , "0")) <> 0)
            bRiportaIncassato1Nota = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RiportaIncassato1Nota", "0", , "0")) <> 0)
            bRiportaAbbuono1Nota = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RiportaAbbuono1Nota", "0", , "0")) <> 0)
            bNonRiportareAbiCabBancaInEvasione = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "NonRiportareAbiCabBancaInEvasione", "0", , "0")) <> 0)
            bRiportaPesoColliNota = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RiportaPesoColliNotaPrelievo", "0", , "0")) <> 0)
            ' Read from the "BSORGNNP" section. CBool on the text works for numeric strings such
            ' as "0" and "-1".
            bIgnoraDisponibilita = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSORGNNP", "OPZIONI", ".", "IgnoraDisponibilita", "0", , "0"))
            If bForzaLetturaPrezziQta Then
                nPrperqta = 2
            End If
            ' Same rule for discounts: nScperqta becomes 2 only when forced, and is otherwise left
            ' unchanged.
            If bForzaLetturaScontiQta Then
                nScperqta = 2
            End If
            ' The flag is inverted. The stored option means "no explosion", so the default "0"
            ' gives bEsplodiD = True.
            bEsplodiD = Not CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "No_Esplosione_Articolo_D", "0", , "0"))
            bSalvaAncheSeNonModificato = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "SalvaAncheSeNonModificato", "0", , "0"))
            ' Read from the global "OPZIONI" path without a company, with Val applied before
            ' CBool.
            bCollaudiSuDocEmessi = CBool(Val(oCldBoll.GetSettingBus("OPZIONI", ".", ".", "CollaudiSuDocEmessi", "0", , "0")))
            bProponiEvasioneOrdini = CBool(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ProponiEvasioneOrdini", "0", , "0")))
            bApriAnalottiDopoNew = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "ApriAnalottiDopoNew", "0", , "0")
            bConsentiEvasSuperioreTC = (Val(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "ConsentiEvasSuperioreTC", "0", , "0")) <> 0)

            bDatIvaComeDatdoc = (Val(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "DatIvaComeDatdoc", "0", , "0")) <> 0)
            bUsaPrezziScontiCtoVisione = (Val(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "UsaPrezziScontiCtoVisione", "0", , "0")) <> 0)
            nInibisciTipiArticoliDiversi = NTSCInt(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "InibisciTipiArticoliDiversi", "0", , "0"))
            nInibisciTipiArticoliDiversiTrannePagContanti = NTSCInt(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "InibisciTipiArticoliDiversiTrannePagContanti", "0", , "0"))
            ' The default is the text "ar_tipo", used as a field name. It goes through NTSCStr
            ' before being stored.
            strNomeCampoArtico = NTSCStr(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "NomeCampoArtico", "ar_tipo", , "ar_tipo"))

            ' The default is an empty string, so with nothing stored no date is set for this
            ' check.
            strDataInibisciArticoliDiversi = NTSCStr(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "DataInibisciArticoliDiversi", "", , ""))
            bArticoliDiversiChiediConferma = CBool(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "ArticoliDiversiChiediConferma", "0", , "0"))

            ' The only read made through oCldDocu instead of oCldBoll, and from the global options
            ' path.
            bRilevaCodPagaCambioContoDocModif = CBool(oCldDocu.GetSettingBus("OPZIONI", ".", ".", "RilevaCodPagaCambioContoDocModif", "0", , "0"))

            ' The default depends on bModRSM: "0" when it is set, "1" otherwise. The same
            ' expression is given for both default positions.
            strControlloPIvaCodFis = oCldDocu.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "ControlloPIvaCodFis", NTSCStr(IIf(bModRSM, "0", "1")), , NTSCStr(IIf(bModRSM, "0", "1")))
            bConsModifNoteAnteChiusuraMag = (Val(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "ConsModifNoteAnteChiusuraMag", "0", , "0")) <> 0)

            bMsgPrezzoZeroFinale = (Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "MsgPrezzoZeroFinale", "0", , "0")) <> 0)
            ' Defaults to "-1", so CBool gives True unless "0" is stored.
            bFlagRielabFattDiffSuVariazioneDDT = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "FlagRielabFattDiffSuVariazioneDDT", "-1", , "-1"))

            ' These three measure options pass "." as the seventh argument where most other reads
            ' leave it empty.
            lRiportaMisura1DaArtico = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RiportaMisura1DaArticolo", "0", ".", "0"))
            lRiportaMisura2DaArtico = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RiportaMisura2DaArticolo", "0", ".", "0"))
            lRiportaMisura3DaArtico = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "RiportaMisura3DaArticolo", "0", ".", "0"))
            bRiportaCodeseInEvasione = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "RiportaCodeseInEvasione", "0", , "0"))
            bGestioneAbbinamentiTaglie = CBool(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Gestione_Abbinamenti_Taglie", "0", , "0"))
            bCancellaRegCG = CBool(oCldBoll.GetSettingBus("BSVEBOLL", "Opzioni", ".", "CancellaRegCG", "0", , "0"))
            bSelDichAutomaticamente = CBool(oCldBoll.GetSettingBus("OPZIONI", ".", ".", "Sel_Dichiarazione_Autom", "0", , "0"))
            dPercControlloImportoDich = NTSCDec(oCldBoll.GetSettingBus("OPZIONI", ".", ".", "Perc_Controllo_Importo_Dichiarazione", "0", , "0"))
            bSoloSerieInTRKTPBF = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "SoloSerieInTRKTPBF", "0", ".", "0"))
            bConsentiScontiSuOmaggi = CBool(oCldBoll.GetSettingBus("OPZIONI", ".", ".", "ConsentiScontiSuOmaggi", "0", , "0"))
            ' The same key is read twice, from "BSORGNNP" here and from "BSVEGNBF" on the next
            ' line, into separate flags.
            bGnnpCheckFidoInsolu_NoBlocco = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSORGNNP", "OPZIONI", ".", "CheckFidoInsoluti_NoBlocco", "0", ".", "0"))
            bGnbfCheckFidoInsolu_NoBlocco = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEGNBF", "OPZIONI", ".", "CheckFidoInsoluti_NoBlocco", "0", ".", "0"))
            bSpezzaDocArt62Deterior = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "SpezzaDocArt62Deterior", "0", ".", "0"))
            bNoPesiSuRigheKitFittizie = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "Opzioni", ".", "NoPesiSuRigheKitFittizie", "0", , "0"))
            ' Read from the "BSREGSRE" section with "M" as the default. The lines up to 275 also
            ' come from that section.
            strStampaRigaOmaggi = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSREGSRE", "OPZIONI", ".", "StampaRigaOmaggi", "M", , "M")
            lCodivaOmaggi = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSREGSRE", "OPZIONI", ".", "CodiceIvaOmaggi", "0", , "0"))
            ' The default is an empty string.
            strPromoNoStornoResi = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSREGSRE", "OPZIONI", ".", "TipiPromozioniSuiResi", "", ".", "")
            strOmaggiDesel = oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSREGSRE", "OPZIONI", ".", "OmaggiProponiDeselezionati", "A", ".", "A")
            lCausaleScontiPiede = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSREGSRE", "OPZIONI", ".", "CausaleScontiPiede", "0", , "0"))
            ' Read from the general options section. The six-letter default is kept as raw text.
            strTipiRkNoPromozioni = oCldBoll.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "TipiRkNoPromozioni", "TUZHXY", ".", "TUZHXY")

            ' Read without the company code.
            bSalvaNuovoDocApplicaPromo = (Val(oCldBoll.GetSettingBus("BSVEBOLL", "Opzioni", ".", "SalvaNuovoDocApplicaPromo", "0", , "0")) <> 0)

            ' Read as an integer and validated on the next line, the only option in this sub with
            ' a range check.
            nListinoCalcoloRicaricoMargine = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "ListinoCalcoloRicaricoMargine", "0", ".", "0"))
            ' Accepted range is -2 to 9999 inclusive. For example, -2 and 9999 pass, while -3 or
            ' 10000 raise the warning and fall back to 0.
            If nListinoCalcoloRicaricoMargine < -2 Or nListinoCalcoloRicaricoMargine > 9999 Then
                ' The warning goes out as a remote event with an empty first argument, and
                ' execution continues. The offending value is shown between bars in the message
                ' text.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130804005158503185, "Attenzione!" & vbCrLf & "L'opzione di registro:" & vbCrLf & " . 'BSVEBOLL/OPZIONI/ListinoCalcoloRicaricoMargine'" & vbCrLf & "è stata impostata con un valore NON valido (|" & nListinoCalcoloRicaricoMargine.ToString & "|)." & vbCrLf & "Valore consentito compreso fra '-2' e '9999'." & vbCrLf & "L'opzione sarà considerata a '0'.")))
                ' Resets the value so the rest of the code only ever sees a value inside the
                ' range.
                nListinoCalcoloRicaricoMargine = 0
            End If

            bMargineValoreUnitario = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "MargineValoreUnitario", "0", ".", "0"))

            ' Read without the company code and kept as an integer.
            nRiportaDescrNoteDaCaricoCLAV = NTSCInt(oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "RiportaDescrNoteDaCaricoCLAV", "0", , "0"))

            strGLOBCalcPesi = strCalcPesi
            strGLOBTestScomin = strTestScomin
            strGLOBTestEsist = strTestEsist
            strGLOBTestEsistArtTc = strTestEsistArtTc
            strGLOBContrFidoInsolinInsDoc = strContrFidoInsolinInsDoc
            strGLOBVisMemList1 = strVisMemList1
            strGLOBVisNoteConto = strVisNoteConto
            strGLOBVisNoteContoApertura = strVisNoteContoApertura
            bGLOBUsaKeyMag = bUsaKeyMag
            bGLOBMantieniMagRigheOrdine = bMantieniMagRigheOrdine
            bGLOBEliminaMessaggioCambioDatiTest = bEliminaMessaggioCambioDatiTest
            strGLOBTestSottoCosto = strTestSottoCosto
            strGLOBTestSottoCostoModifica = strTestSottoCostoModifica
            strGLOBTestSottoCostoQuando = strTestSottoCostoQuando
            strGLOBTestSottoCostoTipo = strTestSottoCostoTipo
            strGLOBTestSottoCostoZero = strTestSottoCostoZero
            dGLOBTestSottoCostoRicaricoMinimo = dTestSottoCostoRicaricoMinimo
            strGLOBCalcolaSpeseTrasp = strCalcolaSpeseTrasp
            bGLOBCalcolaSpeseTraspSoloNuovi = bCalcolaSpeseTraspSoloNuovi
            bGLOBUsaVettore1perCalcoloSpeseTrasp = bUsaVettore1perCalcoloSpeseTrasp
            strGLOBTestEsistQuando = strTestEsistQuando
            strGLOBNoteNuoviDocumenti = strNoteNuoviDocumenti
            bGLOBRiportaNote1CF = bRiportaNote1CF
            bGLOBRiportaNote2CF = bRiportaNote2CF
            bGLOBIgnoraMagTestata1Ordine = bIgnoraMagTestata1Ordine
            bGLOBRiproponiDataDoc = bRiproponiDataDoc
            nGLOBRicalcPrezziOrd = nRicalcPrezziOrd
            nGLOBRicalcPrezziNota = nRicalcPrezziNota
            nGLOBRicalcScontiOrd = nRicalcScontiOrd
            nGLOBRicalcScontiNota = nRicalcScontiNota
            nGLOBRicalcProvvOrd = nRicalcProvvOrd
            nGLOBRicalcProvvNota = nRicalcProvvNota
            bGLOBChiediContoOrdini = bChiediContoOrdini
            nGLOBVisMemNumList = nVisMemNumList
            bGLOBDisabilitaMsgPrezzoZero = bDisabilitaMsgPrezzoZero
            bGLOBDisabilitaMsgQuantZero = bDisabilitaMsgQuantZero
            bGLOBContoNuoviDoc = bContoNuoviDoc
            nGLOBContoNuoviDocQuale = nContoNuoviDocQuale
            bGLOBChiediDestInTestata = bChiediDestInTestata
            bGLOBRilevaDisponibPerCommessa = bRilevaDisponibPerCommessa
            strGLOBTestEsistCome = strTestEsistCome
            bGLOBTestEsistPerComm = bTestEsistPerComm
            bGLOBUsaMagStockArticolo = bUsaMagStockArticolo
            bGLOBIncassoTotalePagContanti = bIncassoTotalePagContanti
            bGLOBFiltroMagazRigheOrdini = bFiltroMagazRigheOrdini
            nGLOBFiltroMagazRigheOrdiniEscludiTipobf = nFiltroMagazRigheOrdiniEscludiTipobf
            bGLOBRiapriDocSuSalva = bRiapriDocSuSalva
            bGLOBDopoStpChiamaStpRegCassa = bDopoStpChiamaStpRegCassa
            bGLOBMovimQtaLotti = bMovimQtaLotti
            bGLOBSalvaCondizioniFinali = bSalvaCondizioniFinali
            nGLOBSalvaCondizioniFinaliClientiDove = nSalvaCondizioniFinaliClientiDove
            nGLOBSalvaCondizioniFinaliFornitoriDove = nSalvaCondizioniFinaliFornitoriDove
            bGLOBModifColliSuQuant = bModifColliSuQuant
            bGLOBEvadendoRiportaSempreDatiTrasp = bEvadendoRiportaSempreDatiTrasp
            bGLOBDisabilitaCheckDateAnteriori = bDisabilitaCheckDateAnteriori
            bGLOBConsentiCreazDocumCliFornBloccoFisso = bConsentiCreazDocumCliFornBloccoFisso
            bGLOBConfermacompilazioneSchedaTrasp = bConfermacompilazioneSchedaTrasp
            bGLOBApriAnalottiDopoNew = bApriAnalottiDopoNew
            nGLOBInibisciTipiArticoliDiversi = nInibisciTipiArticoliDiversi
            strGLOBDataInibisciArticoliDiversi = strDataInibisciArticoliDiversi
            bGLOBArticoliDiversiChiediConferma = bArticoliDiversiChiediConferma
            bGLOBMsgPrezzoZeroFinale = bMsgPrezzoZeroFinale
            bGLOBSpezzaDocArt62Deterior = bSpezzaDocArt62Deterior

            ' Runs after the GLOB copies, and bDisabilitaCheckLotti has no GLOB copy. When
            ' alphanumeric lots are active (bLottoNew), the disable option is forced off and the
            ' user is told through an MSG_INFO event.
            If bDisabilitaCheckLotti And bLottoNew Then
                bDisabilitaCheckLotti = False
                ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130304635262801630, "ATTENZIONE: in anagrafica ditta è stato impostato di gestire i lotti Alfanumerici. Con questa modalità l'opzione di registro BSVEBOLL/OPZIONI/DisabilitaCheckLotti verrà ignorata")))
            End If
            ' Read after the GLOB block, so it has no GLOB copy here.
            nDatiniCompMese = NTSCInt(Val(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "DatiniCompMese", "0", , "0")))
            ' Its GLOB copy is taken on the next line, separately from the main copy block.
            bControllaRifPartireDocRicevuti = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "ControllaRifPartireDocRicevuti", "0", , "0"))
            bGLOBControllaRifPartireDocRicevuti = bControllaRifPartireDocRicevuti
        Catch ex As Exception
            ' On any exception, GestErrorCallThrow chooses between throwing an NTSException built
            ' by GestError and raising the same text as a remote event. Either way, the options
            ' after the failing line are not read.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Sub

#End Region '"Funzioni apertura e salvataggio dati"

End Class
