' Validates a warehouse document before it is saved, working on the header row dttET.Rows(0) and
' the body rows in dttEC (plus dttECIMP for type "T"). Checks run in a fixed order, and the first
' failure returns False. Blocking errors and yes/no questions reach the user through
' ThrowRemoteEvent, and for a question only a "NO" reply stops the save. Some steps also change
' data before later checks see it: a rounding row may be added, and fields such as et_alfpro,
' et_ccambiati, et_flevas, the Intrastat references and et_codport are normalised. Most of the
' detailed rules are delegated to the TestPreSalvaTestmag_* helpers and to oCldBoll lookups that
' share one reusable DataTable, dtRic. An exception is either rethrown as NTSException or
' reported, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Object
Imports stdut = SytaVan.CLN__STD
Imports later = SytaVan.CLN__STD.NTS_TYPELATE
Imports SytaVan.CLN__STD


Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU

	''' <summary>
	''' Returns True only when every check passes. Changes made along the way are not undone when a
	''' later check fails: a saved rounding row, a cleared protocol number and the reset Intrastat
	''' fields all stay in place.
	''' </summary>
	Public Overridable Function TestPreSalvaTestmag() As Boolean
		Dim iFase As Integer = 0
		Dim bControlFido As Boolean = False
		Dim r() As DataRow = Nothing
		' Starts at 01/01/1900 and is overwritten only on the date-order check for new documents,
		' where GetDatdocLastDoc supplies the value.
		Dim dtDatdoc As Date = stdut.NTSCDate(stdut.IntSetDate("01/01/1900"))
		Dim strDatdocBolliSuc As String = ""
		Dim strTipodocBolliSuc As String = ""
		Dim warnarro As NTSEventArgs = Nothing
		Dim strStrTestSottoCosto As String = ""
		Dim dtRic As New DataTable
		Dim dArrotonda As Decimal
		Dim dArrotondaC As Decimal
		Dim dDocArrotondato As Decimal
		Dim bDocEsistente As Boolean = False
		Dim strDescrBolliOrig As String = ""
		Dim strTipodocBolliOrig As String = ""
		Dim strAliivanaOrig As String = ""
		Dim strDescrArticoloPrec As String = ""
		Dim bDichInt As Boolean = False
		Dim odsappo As DataSet = Nothing
		Dim dPlafond As Decimal = stdut.NTSCDec(Nothing)
		Dim dAcq As Decimal = stdut.NTSCDec(Nothing)
		Dim dVen As Decimal = stdut.NTSCDec(Nothing)
		Dim dUtil As Decimal = stdut.NTSCDec(Nothing)
		' Sign multiplier for the plafond sums. It only ever holds +1 or -1, even though it is
		' declared Decimal.
		Dim nSegnumOrig As Decimal = 1
		Dim dTot As Decimal = stdut.NTSCDec(Nothing)
		Dim dPercUtil As Decimal = stdut.NTSCDec(Nothing)
		Dim bInseritoDaSelf As Boolean = False

		Try
			' While the form is unloading, the save is refused silently, with no message.
			If Me.bInUnload Then Return False

			' A blank series is stored as one space. The Extracee path and et_codport at the end
			' use the same convention.
			If stdut.NTSCStr(Me.dttET.Rows(0)("et_alfpro")) = "" Then
				Me.dttET.Rows(0)("et_alfpro") = " "
			End If

			' ---
			' Eseguo comunque i controlli sulle causali di tipo Proforma
			' ---
			If Not Me.CheckCausaleProforma() Then
				' The proforma cause checks run before everything else, for every document type.
				Return False
			End If

			' --- CALCOLA SCONTI STATO IN DOCUMENTO
			If Me.bAddScontiPerPeso Then
				' Header discounts are recalculated only when bAddScontiPerPeso is set, so later
				' checks see the updated totals.
				If Not Me.CalcolaScontiTestata() Then
					Return False
				End If
			End If

			' --- CONTROLLO SE IL DOCUMENTO STA IN UNO STATO
			If Me.ControlloStatoRicevimento(stdut.NTSCInt(Me.dttET.Rows(0).Item("et_idpick"))) Then
				' Unlike the other checks, a True result from ControlloStatoRicevimento (given
				' et_idpick) means the document is in a blocking state, so the save stops.
				Return False
			End If

			' Rounding is enabled by -1 (VB True stored as an integer). It applies only to types
			' A, B, C and N, in currency 0, with et_scorpo = "N".
			If nArrotonda5Cent = -1 Then
				If (Me.dttET.Rows(0).Item("et_tipork").ToString = "A" Or
					Me.dttET.Rows(0).Item("et_tipork").ToString = "B" Or
					Me.dttET.Rows(0).Item("et_tipork").ToString = "C" Or
					Me.dttET.Rows(0).Item("et_tipork").ToString = "N") And
					stdut.NTSCInt(Me.dttET.Rows(0).Item("et_valuta")) = 0 And
					Me.dttET.Rows(0).Item("et_scorpo").ToString = "N" Then
					' Takes the fractional part of the total. For example, et_totdoc 123.47 minus
					' Fix 123 gives 0.47. Fix truncates toward zero, so -12.34 gives -0.34.
					' CalcolaArrotondamento turns this into the rounded total and the adjustment
					' amount dArrotondaC.
					dArrotonda = stdut.NTSCDec(Me.dttET.Rows(0).Item("et_totdoc")) - stdut.NTSCInt(Fix(stdut.NTSCDec(Me.dttET.Rows(0).Item("et_totdoc"))))
					Me.CalcolaArrotondamento(dArrotonda, dDocArrotondato, dArrotondaC)
					' A rounding row is added only when the rounded total really differs from
					' et_totdoc.
					If Not stdut.NTSCDec(dDocArrotondato) = stdut.NTSCDec(Me.dttET.Rows(0).Item("et_totdoc")) Then
						' Appends a blank row and fills it as the last row. Code "D" is the same
						' code that the Intrastat nomenclature checks further down leave out.
						Me.dttEC.Rows.Add(Me.dttEC.NewRow())
						With Me.dttEC.Rows(Me.dttEC.Rows.Count - 1)
							.Item("codditt") = "."
							.Item("codditt") = Me.strDittaCorrente
							.Item("ec_codart") = "D"
							.Item("ec_descr") = "Arrotondamento"
							.Item("ec_colli") = 0
							.Item("ec_quant") = 1
							' With quantity 1 and all six discounts at 0, the row value equals the
							' adjustment, so CalcolaTotali moves the total by exactly dArrotondaC.
							.Item("ec_prezzo") = dArrotondaC
							.Item("ec_codiva") = 999
							.Item("ec_controp") = 999

							.Item("ec_valore") = dArrotondaC
							.Item("ec_ultagg") = Date.Now

							.Item("ec_scont1") = 0
							.Item("ec_scont2") = 0
							.Item("ec_scont3") = 0
							.Item("ec_scont4") = 0
							.Item("ec_scont5") = 0
							.Item("ec_scont6") = 0

							' The new row goes through CorpoCheckRiga in mode 3. If that rejects
							' it, Delete removes the just-added row and the save stops.
							If Not Me.CorpoCheckRiga(3, Me.dttEC.Rows(Me.dttEC.Rows.Count - 1)) Then
								.Delete()
								Return False
							End If
							' RecordSalva commits the row by its index, which is the last
							' position. If it fails, the row is removed the same way.
							If Not Me.RecordSalva(Me.dttEC.Rows.Count - 1, False, Nothing) Then
								.Delete()
								Return False
							End If
						End With

						' Totals are recalculated before the user is asked, so the question refers
						' to the already rounded document.
						If Not Me.CalcolaTotali Then
							Return False
						End If

						' On a "NO" reply the save stops, but the saved rounding row stays in
						' dttEC.
						warnarro = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128673179165625000, "L'importo totale del documento è stato arrotondato. Proseguire con il salvataggio del documento?"))
						Me.ThrowRemoteEvent(warnarro)
						If warnarro.RetValue = "NO" Then
							Return False
						End If
					End If
				End If
			End If

			' ---
			' Eseguo comunque i controlli di default a prescindere dal tipo di documento
			' ---
			If Me.TestPreSalvaSTD = False Then
				' These standard checks run for every document type, after the rounding step and
				' before the type-specific rules.
				Return False
			End If

			' A locked document cannot be saved. The message tells apart a picking link from a
			' password lock.
			If Me.bDocNonModificabile Then
				If Me.bNonModificabileperPicking Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667188589375000, "Impossibile salvare il documento in quanto collegato ad un file di picking.")))
				Else
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667188606562500, "Impossibile salvare il documento per blocco con password nell'apertura.")))
				End If
				Return False
			End If

			' A type "U" document is never saved from here. Changes have to be made through the
			' related production load document.
			If Me.dttET.Rows(0).Item("et_tipork").ToString = "U" Then
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667189062968750, "Impossibile salvare/stampare un documento di Scarico di produzione; aprire il corrispondente Carico di produzione per apportare delle modifiche.")))
				Return False
			End If

			' A payment code of 0 is always rejected.
			If stdut.NTSCInt(Me.dttET.Rows(0).Item("et_codpaga")) = 0 Then
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128674178512652500, "Indicare un codice di pagamento diverso da 0 prima di salvare.")))
				Return False
			End If

			' The empty branch means type "W" with bConsModifNoteAnteChiusuraMag skips the
			' closing-date check. A new document compares its current date with dtUlap; an
			' existing one compares its date as loaded (DataRowVersion.Original).
			If Me.dttET.Rows(0).Item("et_tipork").ToString = "W" And Me.bConsModifNoteAnteChiusuraMag Then
			ElseIf Me.bNew Then
				If CDate(stdut.NTSCDate(Me.dttET.Rows(0)("et_datdoc"))) <= dtUlap Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734886976397839, "Impossibile salvare il documento in quanto la data del documento è precedente o uguale alla data ultimo aggiornamento progressivi di magazzino; è consentito solo ripristinare.")))
					Return False
				End If
			Else
				' Because the loaded date is tested, an existing document dated on or before
				' dtUlap stays blocked even if the date was moved later. For example, with dtUlap
				' 31/12, a loaded date of 15/12 changed to 10/01 still fails.
				If CDate(stdut.NTSCDate(Me.dttET.Rows(0)("et_datdoc", DataRowVersion.Original))) <= dtUlap Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734886999173839, "Impossibile salvare il documento in quanto la data del documento è precedente o uguale alla data ultimo aggiornamento progressivi di magazzino; è consentito solo ripristinare.")))
					Return False
				End If
			End If

			' Applies only to issued documents that are not from import/export. A transport start
			' date equal to the document date passes; only an earlier one prompts.
			If Me.bDocEmesso And Me.bNuovoDaImportExport = False Then
				If IsDate(Me.dttET.Rows(0)("et_dtiniz")) Then
					If CDate(stdut.NTSCDate(Me.dttET.Rows(0)("et_dtiniz"))) < CDate(stdut.NTSCDate(Me.dttET.Rows(0)("et_datdoc"))) Then
						warnarro = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128667192113593750, "Attenzione! la data inizio trasporto precede la data del documento. Procedere ugualmente?"))
						Me.ThrowRemoteEvent(warnarro)
						If warnarro.RetValue = "NO" Then
							Return False
						End If
					End If
				End If
			End If

			' New received documents of type L or J with a partita number above 0 are rejected
			' only when the partita year is 0. No other year value is tested here.
			If Me.bNew And (Me.dttET.Rows(0).Item("et_tipork").ToString = "L" Or Me.dttET.Rows(0).Item("et_tipork").ToString = "J") Then
				If stdut.NTSCInt(Me.dttET.Rows(0)("et_numpar")) > 0 And
					stdut.NTSCInt(Me.dttET.Rows(0)("et_annpar")) = 0 Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666571649843750, "Nei nuovi documenti ricevuti se si indica il numero partita è obbligatorio specificare un anno partita valido (compreso tra 1900 e 2099).")))
					Return False
				End If
			End If

			If Not Me.bDocEmesso Then
				' For received documents, the type et_tipobf is looked up in TABTPBF. When
				' tb_fattextrc = "S", an exemption code is required, and its TABCIVA rate tb_aliq
				' must be 0.
				Call Me.oCldBoll.ValCodiceDb(stdut.NTSCStr(Me.dttET.Rows(0).Item("et_tipobf")), Me.strDittaCorrente, "TABTPBF", "N", "", dtRic, "", "", "")
				If stdut.NTSCStr(dtRic.Rows(0).Item("tb_fattextrc")) = "S" Then
					If stdut.NTSCInt(Me.dttET.Rows(0)("et_codese")) = 0 Then
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129461135723017578, "Con tipo bolla/fattura Extracee è obbligatorio indicare nella testata del documento un codice di esenzione IVA")))
						Return False
					Else
						dtRic.Clear()
						Call Me.oCldBoll.ValCodiceDb(stdut.NTSCStr(Me.dttET.Rows(0).Item("et_codese")), Me.strDittaCorrente, "TABCIVA", "N", "", dtRic, "", "", "")
						If Not stdut.NTSCInt(dtRic.Rows(0)("tb_aliq")) = 0 Then
							Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129461136769726562, "Con tipo bolla/fattura Extracee è obbligatorio indicare nella testata del documento un codice di esenzione IVA")))
							Return False
						End If

						' With automatic protocol numbering, the Extracee document has its VAT
						' register, protocol number and series reset to 0 and a space.
						If Me.strAutoNumProt = "S" Then
							Me.dttET.Rows(0)("et_nregiva") = 0
							Me.dttET.Rows(0)("et_numprot") = 0
							Me.dttET.Rows(0)("et_alfpro") = " "
						End If
					End If
				End If
				' dtRic is shared by every lookup in this method, so it is cleared before the next
				' ValCodiceDb fills it.
				dtRic.Clear()
			End If

			If Me.TestPreSalvaTestmagFatturaFigurativa = False Then
				Return False
			End If

			If Me.bDisabilitaCheckCommesse = False Then
				'---Controlli gestione commesse
				r = Me.dttEC.Select("xxo_gescomm ='S' AND ec_commeca = 0")
				' Only the first row without a job number is named in the message, even when
				' several rows lack one.
				If r.Length > 0 Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734887129433839, "L'articolo |" & UCase(stdut.NTSCStr(r(0).Item("ec_codart"))) & "| nella riga |" & r(0).Item("ec_riga").ToString & "| è gestito a commessa e non è indicato nessun numero di commessa")))
					Return False
				End If

				' Production unload rows in dttECIMP are checked only for type "T", because only
				' that type fills them.
				If Me.dttET.Rows(0).Item("et_tipork").ToString = "T" Then
					r = Me.dttECIMP.Select("xxo_gescomm = 'S' AND ec_commeca = 0")
					If r.Length > 0 Then
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128526544088322000, "L'articolo |" & UCase(stdut.NTSCStr(r(0).Item("ec_codart"))) & "| nella riga |" & r(0).Item("ec_riga").ToString & "| degli SCARICHI A PRODUZIONE è gestito a commessa e non è indicato nessun numero di commessa")))
						Return False
					End If
				End If

			End If

			' This check applies only when et_codcena is 0 and bit 128 is set in lModuliDittaDitt
			' but not in lModuliSupDittaDitt.
			If stdut.NTSCInt(Me.dttET.Rows(0)("et_codcena")) = 0 And
				Not (Me.lModuliSupDittaDitt And 128) = 128 And
				(Me.lModuliDittaDitt And 128) = 128 Then

				' The cause is read from TABCAUM. When its tb_testci is not a single space, a
				' non-zero value in any of the eight footer expense fields (local or currency)
				' requires a header cost centre.
				If Me.oCldDocu.ValCodiceDb(stdut.NTSCStr(Me.dttET.Rows(0)("et_causale")), Me.strDittaCorrente, "TABCAUM", "N", "", dtRic, "", "", "") Then
					If dtRic.Rows.Count <> 0 Then
						If stdut.NTSCStr(dtRic.Rows(0).Item("tb_testci")) <> " " Then
							If Not stdut.NTSCDec(Me.dttET.Rows(0)("et_speacc")) = 0 Or
								Not stdut.NTSCDec(Me.dttET.Rows(0)("et_speimb")) = 0 Or
								Not stdut.NTSCDec(Me.dttET.Rows(0)("et_speinc")) = 0 Or
								Not stdut.NTSCDec(Me.dttET.Rows(0)("et_bolli")) = 0 Or
								Not stdut.NTSCDec(Me.dttET.Rows(0)("et_speaccv")) = 0 Or
								Not stdut.NTSCDec(Me.dttET.Rows(0)("et_speimbv")) = 0 Or
								Not stdut.NTSCDec(Me.dttET.Rows(0)("et_speincv")) = 0 Or
								Not stdut.NTSCDec(Me.dttET.Rows(0)("et_bolliv")) = 0 Then
								Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129174621037656250, "La causale prevede l'inserimento del centro CA sulla testata (visto che sono presenti spese accessorie nel piede del documento).")))
								Return False
							End If
						End If
					End If
				End If
			End If

			' --- Controllo se le righe a contropartita negativa abbiano contropartita a zero
			If Me.TestPreSalvaTestmag_CheckContropartite = False Then
				Return False
			End If

			' Partial and full fulfilment is checked on the body rows under the real type. For
			' type "T", the unload rows are also checked as if they were type "U".
			If Me.TestPreSalvaTestmag_CheckEvasioneSaldo(Me.dttET.Rows(0).Item("et_tipork").ToString, Me.dttEC) = False Then
				Return False
			End If

			If Me.dttET.Rows(0).Item("et_tipork").ToString = "T" Then
				If Me.TestPreSalvaTestmag_CheckEvasioneSaldo("U", Me.dttECIMP) = False Then
					Return False
				End If

				If Me.TestPreSalvaTestmag_CheckEvasioneSaldo2() = False Then
					Return False
				End If
			End If

			' This extra fulfilment check runs only when bConsentiEvasSuperioreTC and bModTCO are
			' both set.
			If Me.bConsentiEvasSuperioreTC And Me.bModTCO Then
				If Not Me.TestPreSalvaTestmag_CheckEvasioneSaldoTC() Then
					Return False
				End If
			End If

			' During a commitment-release recalculation, the method succeeds here. Every later
			' check is skipped, including credit limit, below-cost, Intrastat, lots and the
			' plafond.
			If Me.bSalvaRicalcolaDisimpegno = True Then
				Return True
			End If

			'CONTROLLO FIDO E INSOLUTO

			If (Me.bGnnpCheckFidoInsolu_NoBlocco AndAlso Me.strProgChiamante = "BNORGNNP") OrElse
				(Me.bGnbfCheckFidoInsolu_NoBlocco AndAlso Me.strProgChiamante = "BNVEGNBF") Then
			Else
				' The empty Then branch skips the credit-limit check for BNORGNNP and BNVEGNBF
				' when their no-block flags are set. Otherwise the check runs only for new issued
				' documents when strContrFidoInsolinInsDoc = "S".
				If Me.strContrFidoInsolinInsDoc = "S" AndAlso Me.bNew AndAlso Me.bDocEmesso Then

					' The account held in lConclpriv is never checked for credit limit or unpaid
					' items.
					If Me.lConclpriv <> Me.lContoCF Then

						' bEraBloccato is set to True below when a block is found, so the next
						' save attempt calls CheckFidoInsol with True.
						If Me.bEraBloccato = True Then
							Call Me.CheckFidoInsol(True, stdut.NTSCInt(Me.dttET.Rows(0)("et_conto")), Me.dttET, bControlFido)
						Else
							Call Me.CheckFidoInsol(False, stdut.NTSCInt(Me.dttET.Rows(0)("et_conto")), Me.dttET, bControlFido)
						End If

						If bControlFido Then
							If Me.bNew Then
								' For new documents, et_blocco is refreshed from the an_blocco
								' field of the customer record before the block message is shown.
								If Me.bRilevaBloccoDaAnagra Then
									Call Me.oCldBoll.ValCodiceDb(Me.dttET.Rows(0)("et_conto").ToString, Me.strDittaCorrente, "ANAGRA", "N", "", dtRic, "", "", "")
									Me.dttET.Rows(0)("et_blocco") = stdut.NTSCStr(dtRic.Rows(0)("an_blocco"))
									dtRic.Clear()
								End If
							End If

							' When the document is created from the order-generation path
							' (bInCreaDocDaGnor), a block does not stop the save.
							If Not Me.bInCreaDocDaGnor Then
								Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128521109933568000, "Blocco cliente : conferma del documento impossibile se non verrà sbloccato in anagrafica!")))
								Me.bEraBloccato = True
								Return False
							End If
						End If

					End If
				End If

			End If

			' The castelletti check runs only when et_flscdb = "S".
			If stdut.NTSCStr(Me.dttET.Rows(0).Item("et_flscdb")) = "S" Then
				If Me.TestPreSalvaTestmag_ControllaCastelletti = False Then
					Return False
				End If
			End If

			' bControlFido is reused here as the flag for running the below-cost test. It starts
			' True and is cleared by the rules below.
			bControlFido = True

			' And binds tighter than Or, so this reads as (new and strTestSottoCosto is A/P/B) or
			' (existing and strTestSottoCostoModifica is A/P/B). For example, an existing document
			' with strTestSottoCosto "A" and strTestSottoCostoModifica "N" is not tested.
			If (Me.strTestSottoCosto = "A" Or Me.strTestSottoCosto = "P" Or Me.strTestSottoCosto = "B") And Me.bNew _
				Or (Me.strTestSottoCostoModifica = "A" Or Me.strTestSottoCostoModifica = "P" Or Me.strTestSottoCostoModifica = "B") And Not Me.bNew Then

				' The test runs only when strTestSottoCostoQuando is "B" or "C" and the type is A,
				' B, C, E, W, F or S. Every other type clears the flag.
				If Me.strTestSottoCostoQuando <> "B" And Me.strTestSottoCostoQuando <> "C" Then
					bControlFido = False
				Else
					If Me.dttET.Rows(0).Item("et_tipork").ToString = "A" Or Me.dttET.Rows(0).Item("et_tipork").ToString = "B" _
						Or Me.dttET.Rows(0).Item("et_tipork").ToString = "C" Or Me.dttET.Rows(0).Item("et_tipork").ToString = "E" _
						Or Me.dttET.Rows(0).Item("et_tipork").ToString = "W" Or Me.dttET.Rows(0).Item("et_tipork").ToString = "F" Or Me.dttET.Rows(0).Item("et_tipork").ToString = "S" Then
					Else
						If Me.dttET.Rows(0).Item("et_tipork").ToString = "Z" And Me.bTestSottoCostoBolMovInt Then
						End If
						bControlFido = False
					End If
				End If
			Else
				bControlFido = False
			End If

			If bControlFido Then
				If Me.bNew Then
					' The mode passed to each row check follows the new/existing state, matching
					' the condition above.
					strStrTestSottoCosto = Me.strTestSottoCosto
				Else
					strStrTestSottoCosto = Me.strTestSottoCostoModifica
				End If
				' The password is read once from the TestSottoCostoPWD setting, uppercased and
				' cached in strTestSottoPWD for later saves.
				If Me.strTestSottoPWD = "" Then Me.strTestSottoPWD = UCase(Me.oCldBoll.GetSettingBusDitt(Me.strDittaCorrente, "BSVEBOLL", "Opzioni", ".", "TestSottoCostoPWD", "NTS", " ", "NTS"))

				If Me.strTestSottoCostoQuando = "B" Or Me.strTestSottoCostoQuando = "C" Then

					' Rows with ec_flkit "A" or "T" are left out. Each remaining row is checked
					' with its own prices and discounts plus the header discounts and payment
					' discount, and the first failure stops the save.
					r = Me.dttEC.Select("ec_flkit <> 'A' AND ec_flkit <> 'T' ")
					For Each rRow As DataRow In r
						If Not Me.TestSottoCostoSTD(rRow.Item("ec_codart").ToString, stdut.NTSCInt(rRow.Item("ec_fase")), stdut.NTSCDec(rRow.Item("ec_quant")), stdut.NTSCDec(rRow.Item("ec_prezzo")), stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc")), stdut.NTSCInt(Me.dttET.Rows(0).Item("et_valuta")), stdut.NTSCDec(rRow.Item("ec_scont1")), stdut.NTSCDec(rRow.Item("ec_scont2")), stdut.NTSCDec(rRow.Item("ec_scont3")), stdut.NTSCDec(rRow.Item("ec_scont4")), stdut.NTSCDec(rRow.Item("ec_scont5")), stdut.NTSCDec(rRow.Item("ec_scont6")), stdut.NTSCDec(Me.dttET.Rows(0).Item("et_scont1")), stdut.NTSCDec(Me.dttET.Rows(0).Item("et_scont2")), stdut.NTSCDec(Me.dttET.Rows(0).Item("et_scopag")), rRow.Item("ec_flkit").ToString, Me.strTestSottoPWD, strStrTestSottoCosto, Me.strTestSottoCostoTipo, Me.strTestSottoCostoZero, Me.strTestSottoCostoQuando, False, Me.dTestSottoCostoRicaricoMinimo, Me.bTestSottoCostoOscuraCosto, stdut.NTSCInt(rRow.Item("ec_riga")), stdut.NTSCInt(rRow.Item("ec_codtpro")), rRow.Item("ec_flprznet").ToString) Then
							Return False
						End If
					Next
				End If
			End If

			If Me.dttET.Rows(0).Item("et_tipork").ToString = "T" Then
				' The final load cost check applies only to type "T".
				If Me.TestPreSalvaTestmag_CheckCostoCaricoFinale = False Then
					Return False
				End If
			End If

			' This and the next check keep et_intra and et_codntra consistent. When et_intra is
			' not "N", the nature code must be non-zero; when et_intra is "N", it must be 0.
			If Not (stdut.NTSCStr(Me.dttET.Rows(0)("et_intra")) = "N") And stdut.NTSCInt(Me.dttET.Rows(0)("et_codntra")) = 0 Then
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129458005650059218, "Se il documento deve movimentare l'archivio Intrastat la Natura transazione è obbligatoria")))
				Return False
			End If
			If stdut.NTSCStr(Me.dttET.Rows(0)("et_intra")) = "N" And Not stdut.NTSCInt(Me.dttET.Rows(0)("et_codntra")) = 0 Then
				Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129458006385010390, "Se il documento NON deve movimentare l'archivio Intrastat la Natura transazione deve essere uguale a 0")))
				Return False
			End If

			If Not (stdut.NTSCStr(Me.dttET.Rows(0)("et_intra")) = "N") Then
				' Row nomenclature codes are required only when the nature code is above 0 and the
				' FRIENDLY switch is off. Rows with code "D", such as the rounding row, are
				' ignored, and a null code counts the same as an empty one.
				If stdut.NTSCInt(Me.dttET.Rows(0)("et_codntra")) > 0 And Not stdut.FRIENDLY Then
					r = Me.dttEC.Select("ec_codart <> 'D' AND (ec_codnomc IS NULL OR ec_codnomc = '')")
					If r.Length > 0 Then
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734887215303839, "L'articolo |" & UCase(stdut.NTSCStr(r(0).Item("ec_codart"))) & "| nella riga |" & r(0).Item("ec_riga").ToString & "|  non possiede il Codice nomenclatura combinata, obbligatorio per i movimenti IntraSTAT.")))
						Return False
					End If
				End If

				' In an Intrastat correction, the month and the quarter are mutually exclusive.
				' Setting both is rejected; setting neither passes here.
				If Not (stdut.NTSCStr(Me.dttET.Rows(0)("et_intrarettif")) = "N") And Not (stdut.NTSCInt(Me.dttET.Rows(0)("et_meserif")) = 0) And Not (stdut.NTSCInt(Me.dttET.Rows(0)("et_trimrif")) = 0) Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129457995811397109, "Rettifiche intrastat: se indicato il mese da rettificare non deve essere indicato il trimestre (o viceversa)")))
					Return False
				End If

			End If

			' When there is no correction, all six reference fields are zeroed, so stale values
			' entered earlier are not saved.
			If stdut.NTSCStr(Me.dttET.Rows(0)("et_intrarettif")) = "N" Then
				Me.dttET.Rows(0)("et_meserif") = 0
				Me.dttET.Rows(0)("et_trimrif") = 0
				Me.dttET.Rows(0)("et_annorif") = 0
				Me.dttET.Rows(0)("et_sezdogrif") = 0
				Me.dttET.Rows(0)("et_protrif") = 0
				Me.dttET.Rows(0)("et_sez3rif") = 0
			End If

			' Service rows are recognised by a nomenclature code that starts with "S." (SUBSTRING
			' in DataTable expressions is 1-based). From year 2015 only the payment country is
			' required; before that, the payment method and delivery method are required as well.
			If ((Me.dttEC.Select("ec_codart <> 'D' AND substring(ec_codnomc, 1, 2) = 'S.'")).Length > 0 And Not (stdut.NTSCStr(Me.dttET.Rows(0)("et_intra")) = "N")) Then
				If (stdut.NTSCInt(Me.dttET.Rows(0)("et_anno")) >= 2015) Then
					If stdut.NTSCStr(Me.dttET.Rows(0)("et_paepag")).Trim() = "" Then
						'A partire dal 2015 l'intrastat servizi ha gestito i dati in maniera simile agli acquisti esclusa la modalità di incasso
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130693462436391594, "Intrastat servizi: il campo 'Paese di pagamento' è obbligatorio quando nel corpo del documento sono indicati dei codici di nomeclatura combinata relativi a servizi")))
						Return False
					End If
				Else
					If stdut.NTSCStr(Me.dttET.Rows(0)("et_codmodi")).Trim() = "" Or stdut.NTSCStr(Me.dttET.Rows(0)("et_coderog")).Trim() = "" Or stdut.NTSCStr(Me.dttET.Rows(0)("et_paepag")).Trim() = "" Then
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129457996945137343, "Intrastat servizi: i campi 'Modalità di incasso', 'Modalità di erogazione' e 'Paese di pagamento' sono obbligatori quando nel corpo del documento sono indicati dei codici di nomeclatura combinata relativi a servizi")))
						Return False
					End If
				End If

				' This is only a notice: a correction on service rows does not stop the save.
				If Not (stdut.NTSCStr(Me.dttET.Rows(0)("et_intrarettif")) = "N") Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129458561122294922, "Non è possibile gestire le rettifiche intrastat di servizi con questo programma:" & vbCrLf & "i movimenti di rettifica non verranno estratti dal programma di estrazione dati intra da magazzino")))
				End If
			End If

			' Lot, location and serial-number checks run in this order for all types, after the
			' Intrastat rules.
			If Me.TestPreSalvaTestmag_CheckLotto = False Then
				Return False
			End If

			If Me.TestPreSalvaTestmag_CheckUbicaz = False Then
				Return False
			End If

			' ---
			' Controllo che il numero di serie sia inserito correttamente
			' ---
			If Me.TestPreSalvaTestmag_CheckMatricole = False Then
				Return False
			End If

			If Me.dttET.Rows(0).Item("et_tipork").ToString = "T" Then
				' For type "T", the production-specific checks follow. The MMTRASCATC check is
				' added only when bModTCO is set.
				If Me.TestPreSalvaTestmag_CheckMMLavce = False Then
					Return False
				End If

				If Me.TestPreSalvaTestmag_CheckSequenzaQtaLavorate = False Then
					Return False
				End If

				If Me.bModTCO Then
					If Me.TestPreSalvaTestmag_CheckMMTRASCATC = False Then
						Return False
					End If
				End If
			End If

			' ---
			' Controllo gli acconti
			' ---
			If Me.TestPreSalvaTestmag_CheckAcconti() = False Then
				Return False
			End If

			' ---
			' --- Controlli dei Conai
			' ---
			If Me.TestPreSalvaTestmag_CheckConai() = False Then
				Return False
			End If

			' ---
			' --- Controlli delle Riemissioni
			' ---
			If Me.TestPreSalvaTestmag_CheckRiemissione() = False Then
				Return False
			End If


			' Final stock, the second analytic check and the inspection checks are the last
			' delegated validations before the due-date handling.
			If Me.TestPreSalvaTestmag_CheckEsistFinale = False Then
				Return False
			End If


			If Me.TestPreSalvaTestmag_CheckCa2 = False Then
				Return False
			End If

			If Me.TestPreSalvaTestmag_CheckCollaudi() = False Then
				Return False
			End If


			' ---
			' Controllo se sono state cambiate/modificate scadenze
			' ---
			If Me.bModifCastScad Then
				' When the payment castelletto or due dates were changed, ApriScadenze must
				' succeed before the save can continue.
				If Me.ApriScadenze = False Then
					Return False
				End If
			End If

			' Bit 1 of et_ccambiati records changed due dates, and the other bits are kept. If the
			' bit is set and nothing changed, 1 is subtracted (5 becomes 4); if it is clear and
			' something changed, 1 is added (4 becomes 5).
			If (stdut.NTSCInt(Me.dttET.Rows(0)("et_ccambiati")) And 1) = 1 Then
				If Me.bModifCastScad = False Then
					Me.dttET.Rows(0)("et_ccambiati") = stdut.NTSCInt(Me.dttET.Rows(0)("et_ccambiati")) - 1
				End If
			Else
				If Me.bModifCastScad Then
					' Se sono state cambiate/modificate scadenze setta il flag et_ccambiati
					Me.dttET.Rows(0)("et_ccambiati") = stdut.NTSCInt(Me.dttET.Rows(0)("et_ccambiati")) + 1
				End If
			End If

			' The mandatory subcontracting data check can be switched off with
			' bDisabilitaObblContoLavoro.
			If Me.bDisabilitaObblContoLavoro = False Then
				If Me.TestPreSalvaTestmag_CheckContoLavoro = False Then
					Return False
				End If
			End If

			' ---
			' Controllo dati obbligatori per gestione conto visione
			' ---
			If Me.TestPreSalvaTestmag_CheckContoVisione = False Then
				Return False
			End If

			If Me.bNew = False Then
				' This reads as (type = "W") = False, so the subcontracting change check runs only
				' for existing documents that are not type "W".
				If Me.dttET.Rows(0).Item("et_tipork").ToString = "W" = False Then
					If Me.TestPreSalvaTestmag_CheckModifContoLavoro = False Then
						Return False
					End If
				End If
			End If

			' Kit references are updated for every document type that gets this far, and the
			' result is not tested.
			Me.AggRifKit(Me.dttET.Rows(0).Item("et_tipork").ToString)

			With Me.dttET.Rows(0)
				' A type "F" receipt for the account in lConclpriv must be fully settled in both
				' currencies. For example, totdoc 100, resto 0 and pagato 60 leave 40 open, so it
				' is blocked.
				If Me.dttET.Rows(0).Item("et_tipork").ToString = "F" And (Me.lContoCF = Me.lConclpriv) And
					((stdut.NTSCDec(.Item("et_totdoc")) + stdut.NTSCDec(.Item("et_resto")) - stdut.NTSCDec(.Item("et_pagato")) -
					  stdut.NTSCDec(.Item("et_pagato2")) - stdut.NTSCDec(.Item("et_abbuono")) - stdut.NTSCDec(.Item("et_totomag")) <> 0) Or
					 (stdut.NTSCDec(.Item("et_totdocv")) - stdut.NTSCDec(.Item("et_pagatov")) - stdut.NTSCDec(.Item("et_abbuonov")) -
					  stdut.NTSCDec(.Item("et_totomagv")) <> 0)) Then
					' The RicFiscContoPrivNonInc setting defaults to "0", which CBool reads as
					' False, so the block applies unless the setting is turned on.
					If CBool(Me.oCldBoll.GetSettingBusDitt(Me.strDittaCorrente, "Bsveboll", "Opzioni", ".", "RicFiscContoPrivNonInc", "0", " ", "0")) = False Then
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128672644901562500, "Non è possibile emettere una ricevuta fiscale non totalmente incassata ad un cliente privato." & vbCrLf & "Intestare il documento ad un cliente gestito a partite/scadenze")))
						Return False
					End If
				End If
			End With

			' et_flevas is recomputed on every save. Type "W" gets "S" only when no row has
			' ec_nprflevas other than "S"; an empty body also gives "S".
			Me.dttET.Rows(0)("et_flevas") = "N"
			If Me.dttET.Rows(0).Item("et_tipork").ToString = "W" Then
				If Me.dttEC.Select("ec_nprflevas <> 'S'").Length = 0 Then
					Me.dttET.Rows(0)("et_flevas") = "S"
				End If
			End If

			' --- Controllo esistenza documento con stesso numero e serie
			If Me.bNew And Me.bProgrCambiato And Me.bNuovoDaImportExport = False Then
				' A False return from CheckEsist means the lookup itself failed. bDocEsistente and
				' strTipodocBolliOrig are then read to report a clash on type, year, series and
				' number.
				If Not Me.oCldBoll.CheckEsist(Me.strDittaCorrente, Me.dttET.Rows(0).Item("et_tipork").ToString, stdut.NTSCInt(Me.dttET.Rows(0).Item("et_anno")), Me.dttET.Rows(0).Item("et_serie").ToString, stdut.NTSCInt(Me.dttET.Rows(0).Item("et_numdoc")), bDocEsistente, strTipodocBolliOrig) Then
					Return False
				End If

				If bDocEsistente Then
					Me.ThrowRemoteEvent(New NTSEventArgs("", DescrTipork(strTipodocBolliOrig) + oApp.Tr(Me, 128673485530156250, "serie '|" & Me.dttET.Rows(0).Item("et_serie").ToString & "|', anno |" & stdut.NTSCInt(Me.dttET.Rows(0).Item("et_anno")) & "|, numero |" & stdut.NTSCInt(Me.dttET.Rows(0).Item("et_numdoc")) & "| già presente in archivio; utilizzare la funzione di menu 'Modifica tipo/numero documento', per attribuire un nuovo numero.")))
					Return False
				End If
			End If

			' --- Controllo gestione articoli della ditta
			If Not (Me.strDataInibisciArticoliDiversi.Trim() = "") And IsDate(Me.strDataInibisciArticoliDiversi) Then
				' From the configured date onward, mixing article types can be blocked (mode -1)
				' or confirmed (mode 1). Documents with a cash payment code are exempt when
				' nInibisciTipiArticoliDiversiTrannePagContanti is -1.
				If CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) >= CDate(stdut.NTSCDate(Me.strDataInibisciArticoliDiversi)) Then
					Dim bCodicePagamento As Boolean = False

					If Me.nInibisciTipiArticoliDiversiTrannePagContanti = -1 Then
						' --- Verifico codice pagamento
						bCodicePagamento = Me.VerificaCodicePagamentoContanti(stdut.NTSCInt(Me.dttET.Rows(0).Item("et_codpaga")))
					End If

					If (Me.nInibisciTipiArticoliDiversi = -1 Or
						Me.nInibisciTipiArticoliDiversi = 1) And
						bCodicePagamento = False Then
						If Me.bDocEmesso Then
							Dim rRow As DataRow
							Dim strMessage As String
							Dim strMessage2 As String

							' Only issued documents are checked. Each row's article is read from
							' ARTICO, and only rows with a non-blank value in the
							' strNomeCampoArtico field and ar_stainv = "S" take part. A lookup
							' failure stops the save.
							For Each rRow In Me.dttEC.Rows
								If Me.oCldBoll.ValCodiceDb(stdut.NTSCStr(rRow.Item("ec_codart")), Me.strDittaCorrente,
															"ARTICO", "S", "", dtRic, "", "", "") = False Then
									Return False
								End If

								If dtRic.Rows.Count > 0 Then
									If Not stdut.NTSCStr(dtRic.Rows(0).Item(Me.strNomeCampoArtico)).Trim() = "" _
										And stdut.NTSCStr(dtRic.Rows(0).Item("ar_stainv")) = "S" Then
										' --- Se il tipo articolo precedente Is diverso da ""  E diverso da quello attuale allora....
										If Not strDescrArticoloPrec = "" And Not (strDescrArticoloPrec = stdut.NTSCStr(dtRic.Rows(0).Item(Me.strNomeCampoArtico)).ToUpper()) Then
											If Not Me.bArticoliDiversiChiediConferma Then
												strMessage = IIf(Not stdut.NTSCStr(rRow.Item("ec_descr")).Trim() = "", " - ", "").ToString() + stdut.NTSCStr(rRow.Item("ec_descr")).Trim()

												Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129938211138583866, "Attenzione!" & vbCrLf & "Nella riga '|" & stdut.NTSCStr(rRow.Item("ec_riga")) & "|'" & vbCrLf & "è presente l'articolo '|" & stdut.NTSCStr(rRow.Item("ec_codart")) & "|'" & "|" & strMessage & "|" & vbCrLf & "di tipologia (|" & Me.strNomeCampoArtico & "|) --> '|" & stdut.NTSCStr(dtRic.Rows(0).Item(Me.strNomeCampoArtico)).Trim() & "|'" & vbCrLf & "diversa dai precedenti (|'" & strDescrArticoloPrec & "'|)." & vbCrLf & "Impossibile salvare.")))
												Return False
											Else
												strMessage2 = IIf(Not stdut.NTSCStr(rRow.Item("ec_descr")).Trim() = "", " - ", "").ToString() + stdut.NTSCStr(rRow.Item("ec_descr")).Trim()

												' After a "YES" reply, the loop moves on to the next
												' row while keeping the first type as the reference,
												' so one question can be asked for each differing
												' row.
												warnarro = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130054008009905964, "Attenzione!" & vbCrLf & "Nella riga '|" & stdut.NTSCStr(rRow.Item("ec_riga")) & "|'" & vbCrLf & "è presente l'articolo '|" & stdut.NTSCStr(rRow.Item("ec_codart")) & "|'" & "|" & strMessage2 & "|" & vbCrLf & "di tipologia (|" & Me.strNomeCampoArtico & "|) --> '|" & stdut.NTSCStr(dtRic.Rows(0).Item(Me.strNomeCampoArtico)).Trim() & "|'" & vbCrLf & "diversa dai precedenti (|'" & strDescrArticoloPrec & "'|)." & vbCrLf & "Procedere comunque con il salvataggio del documento?"))
												Me.ThrowRemoteEvent(warnarro)
												If warnarro.RetValue = "NO" Then
													Return False
												End If
											End If
										Else
											strDescrArticoloPrec = stdut.NTSCStr(dtRic.Rows(0).Item(Me.strNomeCampoArtico)).ToUpper()
										End If
									End If
								End If
							Next
						End If
					End If
				End If
			End If

			' --- Controllo di non tentare il salvataggio di un documento esistente
			If Me.bNew = True And _
			   (Me.bDocEmesso = False And Me.bControllaRifPartireDocRicevuti = True) And _
			   (Not (stdut.NTSCInt(Me.dttET.Rows(0).Item("et_annpar")) = 0)) And _
			   (Not (stdut.NTSCInt(Me.dttET.Rows(0).Item("et_numpar")) = 0)) Then

				' For new received documents with a partita year and number, when
				' PartitaGiàEsistente finds another document with the same partita, its number,
				' series, year and partita fields are shown, together with the current account and
				' its an_descr1.
				If oCldBoll.PartitaGiàEsistente(Me.strDittaCorrente, Me.dttET.Rows(0), dtRic) Then
					strAliivanaOrig = ""

					With dtRic.Rows(0)
						If Not .Item("an_descr1").Equals(System.DBNull.Value) Then
							If Not stdut.NTSCStr(.Item("an_descr1")).Trim() = "" Then
								strAliivanaOrig = " - " & stdut.NTSCStr(.Item("an_descr1")).Trim()
							End If
						End If
						warnarro = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130964790112040572,
																		  "Attenzione!" & vbCrLf &
																		  "Esiste un altro documento di tipo:" & vbCrLf &
																		  " . '|" & Me.DecodificaTipoDocumento(stdut.NTSCStr(Me.dttET.Rows(0).Item("et_tipork"))) & "|' N° |" & stdut.NTSCStr(.Item("tm_numdoc")) &
																		  IIf(Not stdut.NTSCStr(.Item("tm_serie")).Trim() = "", "/" & stdut.NTSCStr(.Item("tm_serie")).Trim(), "").ToString & "| del |" & stdut.NTSCStr(.Item("tm_anno")) & "|" & vbCrLf &
																		  "intestato al conto |" & stdut.NTSCStr(Me.dttET.Rows(0).Item("et_conto")) & "|" & strAliivanaOrig & "|" & vbCrLf &
																		  "a parità di Anno (|" & stdut.NTSCStr(.Item("tm_annpar")) & "|)/Serie (|" & IIf(stdut.NTSCStr(.Item("tm_alfpar")).Trim() = "", "spazio", stdut.NTSCStr(.Item("tm_alfpar"))).ToString() & "|)/Numero Partita (|" & stdut.NTSCStr(.Item("tm_numpar")) & "|)." & vbCrLf &
																		  "Confermare comunque l'inserimento del documento?"))
					End With

					' dtRic is cleared and disposed once the question text has been built. The
					' question is shown afterwards, and only a "NO" reply stops the save.
					dtRic.Clear()
					dtRic.Dispose()

					Me.ThrowRemoteEvent(warnarro)
					If warnarro.RetValue = "NO" Then
						Return False
					End If
				End If

				dtRic.Clear()
				dtRic.Dispose()
			End If

			' --- Controllo di non inserire un documento con data antecedente rispetto ad alltri con stessa serie superiore
			' ---
			If Me.bNew And Not Me.bDisabilitaCheckDateAnteriori And Not Me.bNuovoDaImportExport Then
				' This check runs only for new documents that are not imported and when it is not
				' disabled. A warning is raised if the preceding-number document in the same year
				' and series has a later date. The type shown in that message comes from
				' strAliivanaOrig.
				dtDatdoc = Me.oCldBoll.GetDatdocLastDoc(Me.strDittaCorrente, stdut.NTSCStr(Me.dttET.Rows(0)("et_tipork")), stdut.NTSCInt(Me.dttET.Rows(0)("et_anno")), stdut.NTSCStr(Me.dttET.Rows(0)("et_serie")), strAliivanaOrig, stdut.NTSCInt(Me.dttET.Rows(0)("et_numdoc")), strDatdocBolliSuc, strTipodocBolliSuc)
				If dtDatdoc > stdut.NTSCDate(Me.dttET.Rows(0)("et_datdoc")) Then
					warnarro = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130433199356145391, "Attenzione!" & vbCrLf &
																							   "Esiste |" & Me.DescrTipork(strAliivanaOrig) & "| con numero ANTECEDENTE al documento che si vuole inserire" & vbCrLf &
																							   "(a parità di anno e serie), con data '|" & dtDatdoc.ToShortDateString & "|'," & vbCrLf &
																							   "successiva rispetto a quella di testata '|" & stdut.NTSCDate(Me.dttET.Rows(0)("et_datdoc")).ToShortDateString & "|'." & vbCrLf & vbCrLf &
																							   "Confermare comunque l'inserimento del documento?"))
					Me.ThrowRemoteEvent(warnarro)
					If warnarro.RetValue = "NO" Then
						Return False
					End If

				End If

				' An empty strDatdocBolliSuc means there is no following-number document to
				' compare. Otherwise, a following document with an earlier date triggers the
				' second warning.
				If Not strDatdocBolliSuc = "" Then
					If CDate(stdut.NTSCDate(strDatdocBolliSuc)) < stdut.NTSCDate(Me.dttET.Rows(0)("et_datdoc")) Then
						warnarro = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130433199329532513, "Attenzione!" & vbCrLf &
																							   "Esiste |" & Me.DescrTipork(strTipodocBolliSuc) & "| con numero SUCCESSIVO al documento che si vuole inserire" & vbCrLf &
																							   "(a parità di anno e serie), con data '|" & CDate(stdut.NTSCDate(strDatdocBolliSuc)).ToShortDateString & "|'," & vbCrLf &
																							   "antecedente rispetto a quella di testata '|" & stdut.NTSCDate(Me.dttET.Rows(0)("et_datdoc")).ToShortDateString & "|'." & vbCrLf & vbCrLf &
																							   "Confermare comunque l'inserimento del documento?"))
						Me.ThrowRemoteEvent(warnarro)
						If warnarro.RetValue = "NO" Then
							Return False
						End If

					End If
				End If
			End If

			'08/10/2009 - Se i documenti hanno data inferiore alla data di avvio della modifica allora non dovrebbero vedersi spese di piede con codici iva aziendali oramai non piu' utilizzati.
			With Me.dttET.Rows(0)
				' Applies when the footer expenses sum to a non-zero amount. Issued documents use
				' the sales (Peve) VAT codes, and received documents use the purchase (Peac) ones.
				If Not (stdut.NTSCDec(.Item("et_speacc")) + stdut.NTSCDec(.Item("et_speimb")) + stdut.NTSCDec(.Item("et_speinc")) + stdut.NTSCDec(.Item("et_bolli")) +
						stdut.NTSCDec(.Item("et_speaccv")) + stdut.NTSCDec(.Item("et_speimbv")) + stdut.NTSCDec(.Item("et_speincv")) + stdut.NTSCDec(.Item("et_bolliv")) = 0) Then
					If Me.bDocEmesso Then
						' The code checked depends on the document date: before Inc3Fine it is
						' Inc3, from Inc3Fine up to Inc2Fine it is Inc2, and from Inc2Fine on it
						' is the plain code. For example, a date between the two ends with
						' nPeveIvaInc2 = 0 is blocked.
						If (((CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) < CDate(stdut.NTSCDate(Me.strPeveIvaInc3Fine))) And Me.nPeveIvaInc3 = 0) Or _
							(CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) >= CDate(stdut.NTSCDate(Me.strPeveIvaInc3Fine)) And CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) < CDate(stdut.NTSCDate(Me.strPeveIvaInc2Fine))) And Me.nPeveIvaInc2 = 0) _
							Or _
							(CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) >= CDate(stdut.NTSCDate(Me.strPeveIvaInc2Fine)) And Me.nPeveIvaInc = 0) Then
							Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129296153374657049, "Attenzione!" & _
																							   vbCrLf & "Esitono delle spese di piede, mentre non è stato indicato un codice Iva valido alla data del documento in 'Personalizzazione Vendite'." & _
																							   vbCrLf & "Impossibile salvare il documento.")))
							Return False
						End If
					Else
						If (((CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) < CDate(stdut.NTSCDate(Me.strPeacIvaInc3Fine))) And Me.nPeacIvaInc3 = 0) Or _
							(CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) >= CDate(stdut.NTSCDate(Me.strPeacIvaInc3Fine)) And CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) < CDate(stdut.NTSCDate(Me.strPeacIvaInc2Fine))) And Me.nPeacIvaInc2 = 0) _
							Or _
							(CDate(stdut.NTSCDate(Me.dttET.Rows(0).Item("et_datdoc"))) >= CDate(stdut.NTSCDate(Me.strPeacIvaInc2Fine)) And Me.nPeacIvainc = 0) Then
							Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129636574972998047, "Attenzione!" & _
																							   vbCrLf & "Esitono delle spese di piede, mentre non è stato indicato un codice Iva valido alla data del documento in 'Personalizzazione Acquisti'." & _
																							   vbCrLf & "Impossibile salvare il documento.")))
							Return False
						End If
					End If
				End If
			End With

			' NetProCheckOrdModifCanc is called with False. It can stop the save before the
			' plafond checks.
			If Me.NetProCheckOrdModifCanc(False) = False Then
				Return False
			End If

			'Controllo dati plafond
			If (Me.lModuliSupDittaDitt And 2097152) = 2097152 And _
				Me.bCollega_MG_DI And _
				Me.dttET.Rows(0).Item("et_tipork").ToString <> "Z" And _
				Me.dttET.Rows(0).Item("et_tipork").ToString <> "W" Then

				' --- 
				' Memorizzo gli impegni nella dichiarazione d'intento
				' ---
				If Not (stdut.NTSCInt(Me.dttETC.Rows(0)("tm_dianno")) = 0) Or
					Not (stdut.NTSCInt(Me.dttETC.Rows(0)("tm_dinumero")) = 0) Then

					' --- 
					' Testo se esiste il conto collegato
					' ---
					Call Me.oCldBoll.ValCodiceDb(Me.dttET.Rows(0).Item("et_conto").ToString(), Me.strDittaCorrente, "ANAGRA", "N", "", dtRic, "", "", "")
					' The account's an_tipo decides the sign rules below. The value "C" keeps the
					' signs from the tables, and any other value inverts them.
					strDescrBolliOrig = stdut.NTSCStr(dtRic.Rows(0).Item("an_tipo"))
					dtRic.Clear()

					' A linked declaration of intent that TestDichint does not find stops the
					' save. A missing exemption code only prompts.
					If Me.oCldBoll.TestDichint(Me.strDittaCorrente, strDescrBolliOrig, stdut.NTSCInt(Me.dttETC.Rows(0)("tm_dianno")), stdut.NTSCInt(Me.dttETC.Rows(0)("tm_dinumero"))) = False Then
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129636574972998147, "ATTENZIONE" & vbCrLf & "Dichiarazione di intento inesistente." & vbCrLf & "Impossibile salvare il documento.")))
						Return False
					End If

					If stdut.NTSCInt(Me.dttET.Rows(0)("et_codese")) = 0 Then
						warnarro = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130433199329532524, "ATTENZIONE" & vbCrLf &
																								 "Il documento NON risulta in ESENZIONE nonostante abbia agganciata una Dichiarazione di intento." & vbCrLf &
																								 "Confermare comunque l'inserimento del documento?"))
						Me.ThrowRemoteEvent(warnarro)
						If warnarro.RetValue = "NO" Then
							Return False
						End If
					End If

					' --- 
					' Testo sulla soglia dell'utilizzo di plafond
					' ---
					If Me.oCldBoll.LeggiDatiPlafondDich(Me.strDittaCorrente, strDescrBolliOrig, stdut.NTSCInt(Me.dttETC.Rows(0)("tm_dianno")), stdut.NTSCInt(Me.dttETC.Rows(0)("tm_dinumero")), Me.bCollega_MG_DI, bDichInt, odsappo) = False Then
						Return False
					End If

					If bDichInt = False Then
						dPlafond = stdut.NTSCDec(odsappo.Tables("DICHINT").Rows(0)("di_impmaxplaf"))
						dVen = 0
						dAcq = 0
						dUtil = 0

						' ---
						' Verifico se sia stato sforato il plafond della dichiarazione di intento nella stessa dichiarazione di intento
						' ---
						For Each rRow As DataRow In odsappo.Tables("PRINOT").Rows
							If strDescrBolliOrig = "C" Then
								nSegnumOrig = -1
							Else
								nSegnumOrig = 1
							End If
							dVen = dVen + (stdut.NTSCDec(rRow.Item("pn_imponib")) * nSegnumOrig)
						Next

						' ---
						' Verifico se sia stato sforato il plafond della dichiarazione di intento nel magazzino
						' ---
						bInseritoDaSelf = False
						' dAcq sums the document totals linked to the declaration. If the document
						' being saved is in that list, its current et_totdoc replaces the stored
						' total, so unsaved edits count and it is not added twice.
						For Each rRow As DataRow In odsappo.Tables("TESTMAG").Rows
							If (stdut.NTSCStr(Me.dttET.Rows(0).Item("et_tipork")) = stdut.NTSCStr(rRow.Item("tm_tipork"))) And _
							   (stdut.NTSCInt(Me.dttET.Rows(0).Item("et_anno")) = stdut.NTSCInt(rRow.Item("tm_anno"))) And _
							   (stdut.NTSCStr(Me.dttET.Rows(0).Item("et_serie")) = stdut.NTSCStr(rRow.Item("tm_serie"))) And _
							   (stdut.NTSCInt(Me.dttET.Rows(0).Item("et_numdoc")) = stdut.NTSCInt(rRow.Item("tm_numdoc"))) Then
								dTot = stdut.NTSCDec(Me.dttET.Rows(0).Item("et_totdoc"))
								bInseritoDaSelf = True
							Else
								dTot = stdut.NTSCDec(rRow.Item("tm_totdoc"))
							End If

							nSegnumOrig = 1
							' Each type gets +1 or -1. Types with an empty Case (Z, U, W) and any
							' type not listed keep 1. The sign is then inverted unless an_tipo is
							' "C": a type "C" total of 1000 adds 1000 for "C" and -1000 otherwise,
							' and type "N" adds +1000 for a non-"C" account.
							Select Case stdut.NTSCStr(rRow.Item("tm_tipork"))
								Case "A" ' ordine clienti
									nSegnumOrig = 1
								Case "B" ' DDT clienti
									nSegnumOrig = 1
								Case "C" ' Fattura clienti
									nSegnumOrig = 1
								Case "D" ' Nota credito clienti
									nSegnumOrig = 1
								Case "N" ' Prenotazione FORNITORI
									nSegnumOrig = -1
								Case "£" ' Prenotazione FORNITORI ( £ canc )
									nSegnumOrig = -1
								Case "E" ' Impegno FORNITORI   
									nSegnumOrig = 1
								Case "Z" ' DDT DI RESO FORNITORI
								Case "T" ' BUONI DI SCARICO   
									nSegnumOrig = -1
								Case "U" ' SCARICHI DI PRODUZIONE
								Case "M" ' DDT TRASFERIMENTO A TERZISTI
									nSegnumOrig = -1
								Case "L" ' CARICO DI PRODUZIONE
									nSegnumOrig = -1
								Case "K" ' CARICHI VARI             
									nSegnumOrig = -1
								Case "J" ' Ricevute
									nSegnumOrig = 1
								Case "("
									nSegnumOrig = 1
								Case "S" ' DDT autotrasportatore
									nSegnumOrig = 1
								Case "P" ' ORDINE DI LAVORAZIONE MODULO NUOVO
									nSegnumOrig = 1
								Case "F" ' Fatture immediate
									nSegnumOrig = 1
								Case "I" ' MOVIMENTO INTERNO      
									nSegnumOrig = 1
								Case "W"
							End Select
							If strDescrBolliOrig = "C" Then
							Else
								nSegnumOrig = nSegnumOrig * -1
							End If
							dAcq = dAcq + (dTot * nSegnumOrig)

						Next

						' A document not yet in TESTMAG (for example a new one) is added once,
						' with the same sign rules.
						If bInseritoDaSelf = False Then
							dTot = stdut.NTSCDec(Me.dttET.Rows(0).Item("et_totdoc"))

							nSegnumOrig = 1
							Select Case stdut.NTSCStr(Me.dttET.Rows(0).Item("et_tipork"))
								Case "A" ' ordine clienti
									nSegnumOrig = 1
								Case "B" ' DDT clienti
									nSegnumOrig = 1
								Case "C" ' Fattura clienti
									nSegnumOrig = 1
								Case "D" ' Nota credito clienti
									nSegnumOrig = 1
								Case "N" ' Prenotazione FORNITORI
									nSegnumOrig = -1
								Case "£" ' Prenotazione FORNITORI ( £ canc )
									nSegnumOrig = -1
								Case "E" ' Impegno FORNITORI   
									nSegnumOrig = 1
								Case "Z" ' DDT DI RESO FORNITORI
								Case "T" ' BUONI DI SCARICO   
									nSegnumOrig = -1
								Case "U" ' SCARICHI DI PRODUZIONE
								Case "M" ' DDT TRASFERIMENTO A TERZISTI
									nSegnumOrig = -1
								Case "L" ' CARICO DI PRODUZIONE
									nSegnumOrig = -1
								Case "K" ' CARICHI VARI             
									nSegnumOrig = -1
								Case "J" ' Ricevute
									nSegnumOrig = 1
								Case "("
									nSegnumOrig = 1
								Case "S" ' DDT autotrasportatore
									nSegnumOrig = 1
								Case "P" ' ORDINE DI LAVORAZIONE MODULO NUOVO
									nSegnumOrig = 1
								Case "F" ' Fatture immediate
									nSegnumOrig = 1
								Case "I" ' MOVIMENTO INTERNO      
									nSegnumOrig = 1
								Case "W"
							End Select
							If strDescrBolliOrig = "C" Then
							Else
								nSegnumOrig = nSegnumOrig * -1
							End If
							dAcq = dAcq + (dTot * nSegnumOrig)

						End If

						dUtil = (dVen + dAcq)
						' The usage percentage is rounded to 2 decimals. For example, a plafond of
						' 50000 with 46000 used gives 92.00. A plafond of 0 raises a division
						' error, which the Catch block handles.
						dPercUtil = stdut.ArrDbl(dUtil / dPlafond * 100, 2)

						' Above the threshold dPercControlloImportoDich, usage over 100% asks for
						' confirmation. Usage between the threshold and 100% only shows
						' information. For example, with a threshold of 80, 92 informs and 105
						' asks.
						If dPercUtil > dPercControlloImportoDich Then
							If dPercUtil > 100 Then
								warnarro = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130433199329532514, _
																					 "ATTENZIONE" & vbCrLf & _
																					 "Il presente documento provoca uno SFORAMENTO nel plafond della dichiarazione di intento." & vbCrLf & _
																					 "Plafond dichiarazione:  " & dPlafond & vbCrLf & _
																					 "Plafond utilizzato:     " & dUtil & vbCrLf & _
																					 "da CG:                  " & dVen & vbCrLf & _
																					 "da MG:                  " & dAcq & vbCrLf & _
																					 "Plafond residuo:        " & (dPlafond - dUtil) & vbCrLf & _
																					 "Confermare comunque l'inserimento del documento?"))
								Me.ThrowRemoteEvent(warnarro)
								If warnarro.RetValue = "NO" Then
									Return False
								End If
							Else
								warnarro = New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130433199329532523, _
																					"ATTENZIONE" & vbCrLf & _
																					"% Utilizzo plafond della dichiarazione di intento," & vbCrLf & _
																					"superiore alla soglia di monitoraggio impostata." & vbCrLf & _
																					"Plafond dichiarazione:  " & dPlafond & vbCrLf & _
																					"Plafond utilizzato:     " & dUtil & vbCrLf & _
																					"da CG:                  " & dVen & vbCrLf & _
																					"da MG:                  " & dAcq & vbCrLf & _
																					"Plafond residuo:        " & (dPlafond - dUtil) & vbCrLf & _
																					"% Utilizzo plafond:     " & dPercUtil))
								Me.ThrowRemoteEvent(warnarro)
							End If
						End If
					End If
				Else
					' --- Verifico su anagrafica cliente
					If Not (stdut.NTSCInt(Me.dttET.Rows(0)("et_codese")) = 0) And _
						Me.IsSoggettoconDichiarazioni(stdut.NTSCInt(Me.dttET.Rows(0)("et_conto"))) = True Then
						warnarro = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130433199329532515, "ATTENZIONE" & vbCrLf & _
																								 "Il documento risulta in ESENZIONE ma non ha agganciata una Dichiarazione di intento." & vbCrLf & _
																								 "Confermare comunque l'inserimento del documento?"))
						Me.ThrowRemoteEvent(warnarro)
						If warnarro.RetValue = "NO" Then
							Return False
						End If
					End If
				End If
			End If

			'Fine Controllo dati plafond

			' Correzione per impedire null nei campi che in tabella non accettano null
			If Me.dttET.Rows(0).Item("et_codport").ToString = "" Then
				' A null et_codport also gives "" through ToString, so both null and empty become
				' a single space.
				Me.dttET.Rows(0).Item("et_codport") = " "
			End If

			'Controllo righe a prezzo a zero
			If Me.TestPreSalvaTestmag_CheckRighePrezzoAZero() = False Then
				Return False
			End If

			' True is reached only after every check above has passed or been skipped.
			Return True

		Catch exc As Exception

			' GestErrorCallThrow decides whether the error reaches the caller as NTSException, or
			' is reported to the user while the method returns False.
			If stdut.GestErrorCallThrow() Then
				Throw New NTSException(stdut.GestError(exc, Me, "", oApp.InfoError, "", False))
			Else
				Me.ThrowRemoteEvent(New NTSEventArgs("", stdut.GestError(exc, Me, "", oApp.InfoError, "", False)))
				Return False
			End If
		End Try

	End Function

End Class
