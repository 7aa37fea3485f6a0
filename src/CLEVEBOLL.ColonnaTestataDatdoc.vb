' Checks and carries out the duplication of the loaded document under a new type, year, series and
' number, and validates changes to the header document date. DuplicaDoc works in place on the
' shared dataset (dsShared, dttET, dttETC, dttEC): it rejects disallowed type pairs and bad
' inputs, re-keys the document, clears data tied to the source, and recomputes the fiscal
' progressive and protocol state. The bInDuplicadoc flags are set only for the re-keying phase.
' BeforeColUpdate_TESTA_et_datdoc runs the base check first, then keeps et_dtcomiva aligned with
' et_datdoc and recalculates forced due dates.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports SytaVan.CLN__STD
Imports SytaVan.CLDPNFAC
Imports SytaVan.CLPNFAC
Imports SytaVan.CLDVEBOLL

Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU
#Region " Dichiarazioni "
#End Region
#Region " Metodi "
	''' <summary>
	''' Returns True only when every check passes and the in-memory dataset has been converted.
	''' Every rejection raises a remote message and returns False. An exception caught in non-throw
	''' mode also returns False, the Boolean default.
	''' </summary>
	Public Overridable Overloads Function DuplicaDoc(ByVal strNewTipork As String, ByVal nNewAnno As Integer, _
																										 ByVal strNewSerie As String, ByVal lNewNumord As Integer, _
																										 ByVal lNewConto As Integer, ByVal nNewTipobf As Integer) As Boolean
		Dim bOk As Boolean
		Dim dr() As DataRow, drDest() As DataRow
		Dim dtTest As DataTable
		Dim lIdx As Integer = 0
		Dim nNewNumdoc As Integer = 0
		Dim lNumOrig As Integer
		Dim lNewRiga As Integer = 0
		'
		dtTest = New DataTable
		bOk = False
		Dim nAnnoOrig As Integer
		Dim strSerieOrig As String, strTipoFiscale As String
		' The source key is read before CambiaNumdoc overwrites the header, so attachments can
		' later be copied from the original document.
		Dim strTiporkOrig As String = dttET.Rows(0)("et_tipork").ToString
		nAnnoOrig = NTSCInt(dttET.Rows(0)("et_anno"))
		strSerieOrig = dttET.Rows(0)("et_serie").ToString
		lNumOrig = NTSCInt(dttET.Rows(0)("et_numdoc"))
		dr = Nothing
		drDest = Nothing
		strTipoFiscale = ""
		Try
			'LETTURA TABELLA ACCOUNT CONFIG
			Me.oCleComm.AccconfGetBlocchi(strDittaCorrente, strNewTipork, dttAccconf)

			'Verifica se il tipo documento di origine è tra quelli ammessi per la duplicazione
			If BORDINI Then
				' Allowed order pairs are: same type; Q to R, O or #; and R or # to O or H. For
				' example Q to R passes, while R to Q reaches the Else and is rejected.
				If dttET.Rows(0).Item("et_tipork").ToString = strNewTipork Then
					'Documento della stessa natura
				ElseIf dttET.Rows(0).Item("et_tipork").ToString = "Q" And (strNewTipork = "R" Or strNewTipork = "O" Or strNewTipork = "#") Then
					'Da PREVENTIVO si può copiare in impegno cliente, ordine cliente o documento fornitore
				ElseIf (dttET.Rows(0).Item("et_tipork").ToString = "R" Or dttET.Rows(0).Item("et_tipork").ToString = "#") And (strNewTipork = "O" Or strNewTipork = "H") Then
					'da IMPEGNO CLIENTE o ORDINE CLIENTE si può copiare in ordine a fornitore o in documento di produzione
				Else
					ThrowRemoteEvent(New NTSEventArgs("", Tr("ATTENZIONE: sono consentite solo le seguenti duplicazioni: " & vbCrLf & _
																				"Nuovo documento dello stesso tipo del documento di origine" & vbCrLf & _
																				"Da 'preventivo' solo 'Impegno cliente', 'Documento fornitore', 'Impegno di commessa'" & vbCrLf & _
																				"DA 'Impegno cliente' o 'Impegno di commessa' solo 'Documento fornitore', 'Documento di produzione'")))
					DuplicaDoc = False
					Exit Function
				End If
			Else
				' A proforma A document may only become A or B. Outside orders, T and U are
				' refused as targets whatever the source type.
				If dttET.Rows(0).Item("et_tipork").ToString = "A" Then
					If dttET.Rows(0).Item("et_proforma").ToString = "S" And Not (strNewTipork = "A" Or strNewTipork = "B") Then
						ThrowRemoteEvent(New NTSEventArgs("", Tr("Da una 'Fattura immediata proforma' è possibile generare solo una 'Fattura immediata' o 'DDT emesso'.")))
						DuplicaDoc = False
						Exit Function
					End If
				End If
				If strNewTipork = "T" Or strNewTipork = "U" Then
					ThrowRemoteEvent(New NTSEventArgs("", Tr("Non è possibile duplicare documenti di Carico e/o Scarico di produzione.")))
					DuplicaDoc = False
					Exit Function
				End If
			End If

			'Lettura campi:
			lNewConto = NTSCInt(dttET.Rows(0)("et_conto"))
			' The account and Bolla/Fattura type validated below are taken from the source header,
			' replacing the values passed in.
			nNewTipobf = NTSCInt(dttET.Rows(0)("et_tipobf"))

			'------------
			'Verifiche
			'VERIFICA SULLA VALIDITA' DEL CONTO NON FATTA!!!
			If lNewConto = 0 Then
				ThrowRemoteEvent(New NTSEventArgs("", Tr("Indicare un conto cliente/fornitore valido")))
				DuplicaDoc = False
				Exit Function
			Else
				'VERIFICA SULL'ESISTENZA DEL CONTO
				oCldBoll.ValCodiceDb(lNewConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dtTest)
				' dtTest is filled by ValCodiceDb. No row means the account does not exist, and an
				' an_tipo of S is refused.
				If dtTest.Rows.Count = 0 Then
					ThrowRemoteEvent(New NTSEventArgs("", Tr("Codice conto |" & lNewConto.ToString & "| inesistente")))
					DuplicaDoc = False
					Exit Function
				Else
					If dtTest.Rows(0).Item("an_tipo").ToString = "S" Then
						ThrowRemoteEvent(New NTSEventArgs("", Tr("Il conto non può far parte dei sottoconti")))
						DuplicaDoc = False
						Exit Function
					End If
				End If
			End If
			If nNewTipobf = 0 Then
				ThrowRemoteEvent(New NTSEventArgs("", Tr("Il tipo Bolla/Fattura per il nuovo documento deve essere diverso da 0")))
				DuplicaDoc = False
				Exit Function
			End If
			If lNewNumord <= 0 Then
				ThrowRemoteEvent(New NTSEventArgs("", Tr("Il numero per il nuovo documento deve essere maggiore di 0")))
				DuplicaDoc = False
				Exit Function
			End If
			'VERIFICA SULL'ESISTENZA DEL NUOVO DOCUMENTO
			If oCldBoll.EsisteDoc(strDittaCorrente, strNewTipork, nNewAnno, strNewSerie, lNewNumord, dtTest) Then
				' EsisteDoc reuses dtTest and leaves the clashing document's row in it, so the
				' message can describe that document's type.
				ThrowRemoteEvent(New NTSEventArgs("", Tr("Esiste già un documento di tipo |'" & DescrTipork(dtTest.Rows(0).Item("tm_tipork").ToString) & "'| con le stesse caratteristiche di quello che si desidera creare.")))
				DuplicaDoc = False
				Exit Function
			End If
			'-----------

			'Impostazione stato
			bNew = True : bHasChangesET = True
			' These flags are cleared again at the end and in Finally, so they stay set only while
			' this method runs, whatever the exit path.
			bInDuplicadoc = True
			strInDuplicadocTiporkOrig = strTiporkOrig

			'Duplicazione SENZA PREVIA APERTURA
			'PREPARAZIONE AMBIENTE PER CAMBIO DOCUMENTO
			Call DocumentLockRemove()
			dttMOVCLA.Clear()
			' The whole dataset is moved to the new key, and bDocEmesso is then derived from the
			' new type rather than the source type.
			CambiaNumdoc(dsShared, strNewTipork, lNewNumord, strNewSerie, nNewAnno)
			bDocEmesso = IsDocumentoEmesso(strNewTipork)

			'In caso di conversione svuota i campi relativi al documento di origine
			If strTiporkOrig = "T" And strNewTipork <> "T" Then
				' Leaving type T empties the capture cause, the commitment warehouse and the
				' commitment tables. dttECIMPTC may not exist, so it is tested for Nothing first.
				dttET.Rows(0).Item("et_causcap") = 0
				dttET.Rows(0).Item("et_magimp") = 0
				If Not dttECIMPTC Is Nothing Then dttECIMPTC.Clear()
				dttECIMP.Clear()
			End If

			' A document marked as retail loses its point-of-sale data in the header, in the
			' footer and in every row before it is saved as a normal document.
			If NTSCStr(dttETC.Rows(0)("tm_retail")) = "S" Then
				ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", Tr("Attenzione! Si sta duplicando un documento creato da Gestione Punti Vendita." & vbCrLf & _
																"Verranno eliminati dal documento eventuali promozioni, data e ora stampa scontrin, il secondo codice pagamento (con anche il resto) e le informazioni sul negozio che ha creato il documento.")))
				dttETC.Rows(0)("tm_retail") = "N"
				dttETC.Rows(0)("tm_progchiu") = 0
				dttETC.Rows(0)("tm_datsco") = New Date(1900, 1, 1)
				dttETC.Rows(0)("tm_orasco") = 0
				dttETC.Rows(0)("tm_codrepc") = " "
				dttETC.Rows(0)("tm_datpromo") = DBNull.Value
				dttETC.Rows(0)("tm_orpromo") = 0
				dttETC.Rows(0)("tm_codtes") = 0
				dttETC.Rows(0)("tm_pagato2v") = 0
				dttETC.Rows(0)("tm_pagato2cambio") = 0
				dttETC.Rows(0)("tm_pagato2valu") = 0
				dttETC.Rows(0)("tm_codstab") = 0
				dttETC.Rows(0)("tm_numsco") = 0
				dttET.Rows(0)("et_resto") = 0
				dttET.Rows(0)("et_codpaga2") = 0
				dttET.Rows(0)("et_pagato2") = 0
				dttET.Rows(0)("et_datapag2") = DBNull.Value
				For lIdx = 0 To dttEC.Rows.Count - 1
					With dttEC.Rows(lIdx)
						.Item("ec_scontp") = 0
						.Item("ec_scontv") = 0
						.Item("ec_codrepr1") = 0
						.Item("ec_codrepr2") = 0
						.Item("ec_codrepr3") = 0
						.Item("ec_codrepr4") = 0
						.Item("ec_codrepr5") = 0
						.Item("ec_codrepr6") = 0
						.Item("ec_codrepc") = " "
					End With
				Next
			End If

			'PARTE STANDARD DI COMPLETAMENTO DELLA DUPLICAZIONE DI DOCUMENTO SENZA RICHIAMO DELL'OVERRIDABLE MADRE
			ApriDocumentoSvuotaRiferimenti(dsShared, strNewTipork, IIf(dttET.Rows(0).Item("et_proforma").ToString = "S", True, False))

			' Marks the prepared rows as unchanged, so the later row edits are the only pending
			' changes.
			dsShared.AcceptChanges()
			bProgrCambiato = False

			'AGGIORNAMENTO PROGR. FISCALE
			strTipoFiscale = strNewTipork
			Select Case strNewTipork
				Case "A", "D", "E", "N", "£"
					strTipoFiscale = "A"
				Case "B"
					strTipoFiscale = "B"
				Case "C"
					strTipoFiscale = "C"
				Case "M"
					strTipoFiscale = "M"
				Case "Z"
					strTipoFiscale = "Z"
				Case "L", "K", "J", "("
					strTipoFiscale = "L"
				Case "W"
					strTipoFiscale = "W"
				Case "T"
					strTipoFiscale = "T"
				Case "U"
					strTipoFiscale = "U"
				Case "F", "I"
					strTipoFiscale = "F"
				Case "S"
					strTipoFiscale = "S"
			End Select
			' bProgrCambiato records whether the requested number differs from what LegNuma
			' returns for that fiscal type, series and year.
			If lNewNumord <> LegNuma(strTipoFiscale, strNewSerie, nNewAnno) Then
				bProgrCambiato = True
			Else
				bProgrCambiato = False
			End If

			'Non bisogna duplicare il DATA RETAIL
			bDocRetail = False
			' The VAT register number and protocol are cleared so that InizProtocollo assigns them
			' afresh for the new document.
			dttET.Rows(0).Item("et_nregiva") = 0
			dttET.Rows(0).Item("et_numprot") = 0
			dttET.Rows(0).Item("et_alfpro") = ""
			'Gestione del numero di protocollo IVA
			InizProtocollo()

			'-------------------------------------------------------------------------------------------
			'Duplica gerarchia allegati di secondo e terzo livello
			If bDuplicaAllole Then
				' When copying the attachment hierarchy fails, any attachments already written
				' under the new key are deleted and the duplication reports False.
				If Not oCldBoll.DuplicaDocAllole(strDittaCorrente, strTiporkOrig, nAnnoOrig, strSerieOrig, lNumOrig, _
												 strNewTipork, nNewAnno, strNewSerie, lNewNumord) Then
					'Rimuove tutti gli allegati del documento appena inserito
					oCldBoll.DeleteDocAllole(strDittaCorrente, strNewTipork, nNewAnno, strNewSerie, lNewNumord, _
											 BORDINI, Nothing)
					'Ritorna False se non riesce a duplicare gerarchia di secondo e terzo livello
					DuplicaDoc = False
					Exit Function
				End If
			End If
			'-------------------------------------------------------------------------------------------

			bInDuplicadoc = False
			strInDuplicadocTiporkOrig = ""

			dsShared.AcceptChanges()
			DuplicaDoc = True
		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		Finally
			bInDuplicadoc = False
			strInDuplicadocTiporkOrig = ""
		End Try
	End Function
	'---------------------------------------------------------------------------------------
#End Region

#Region " Eventi "
	Public Overrides Function BeforeColUpdate_TESTA_et_datdoc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
		Dim evENDOC As NTSEventArgs = Nothing

		Try
			' A refusal from the base class stops all further checks.
			If Not MyBase.BeforeColUpdate_TESTA_et_datdoc(sender, e) Then
				Return False
			End If

			' For a W document with the consent flag set, the date is not checked against the last
			' progressive update.
			If dttET.Rows(0).Item("et_tipork").ToString = "W" And Me.bConsModifNoteAnteChiusuraMag Then
				'modificabile
			Else
				' On a new document, a date on or before dtUlap is rejected and the proposed value
				' is reset to the current date.
				If bNew And NTSCDate(e.ProposedValue) <= dtUlap Then
					e.ProposedValue = e.Row("et_datdoc")
					ThrowRemoteEvent(New NTSEventArgs("", Tr("La data del nuovo documento deve essere successiva alla data ultimo aggiornamento progressivi di magazzino.")))
					Return False
				End If
			End If

			'SE LE DATE SONO DIVERSE
			If NTSCDate(e.ProposedValue).ToShortDateString <> NTSCDate(e.Row("et_dtcomiva")).ToShortDateString Then
				'-------------------------------------------------------------------------
				'Se la data di registrazione non è impostata(01/01/1900)
				If NTSCDate(e.Row("et_dtcomiva")) = NTSCDate(IntSetDate("01/01/1900")) Then
					'MODIFICA AUTOMATICA
					e.Row("et_dtcomiva") = e.ProposedValue
					'--------------------------------------------------------------------------------
				ElseIf dttET.Rows(0).Item("et_tipork").ToString <> "B" And dttET.Rows(0).Item("et_tipork").ToString <> "M" And _
				dttET.Rows(0).Item("et_tipork").ToString <> "T" And dttET.Rows(0).Item("et_tipork").ToString <> "W" And _
				dttET.Rows(0).Item("et_tipork").ToString <> "Z" Then
					' Reached when et_dtcomiva is already set and its day differs from the
					' proposed date; the time part is ignored because both are compared as short
					' date strings. Only types other than B, M, T, W and Z ask the question.
					evENDOC = New NTSEventArgs("MSG_YESNO", Tr("Utilizzare la data |" & NTSCDate(e.ProposedValue).ToShortDateString & "| anche come data di competenza IVA?"))
					' In silent new-document mode, or when the VAT date must follow the document
					' date, the answer is forced to YES and no question is shown.
					If bInNuovoDocSilent Or bDatIvaComeDatdoc Then
						evENDOC.RetValue = "YES"
					Else
						ThrowRemoteEvent(evENDOC)
					End If
					If evENDOC.RetValue = "YES" Then
						e.Row("et_dtcomiva") = e.ProposedValue
					Else
						' Answering No still fills et_dtcomiva when it holds no valid date.
						If Not IsDate(e.Row("et_dtcomiva")) Then
							e.Row("et_dtcomiva") = e.ProposedValue
						End If
					End If
					'Se lo tipo documento non è AUTOFATTURA, NOTA DI CARICO, NOTA DI SCARICO, DOCUMENTO DI CARICO(PROD.)
					'e DOCUMENTO DI SCARICO (PRODUZIONE), in caso di differenza di data di competenza fiscale
					'viene chiesto se aggiornarla automaticamente o meno. Altrimenti la si modifica e basta.
					'---------------------------------------------------------------------------------------------
				Else
					' Types B, M, T, W and Z take the new date as VAT competence date without
					' asking.
					e.Row("et_dtcomiva") = e.ProposedValue
				End If
			End If

			If bModifCastScad Then
				ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", Tr("ATTENZIONE: nel documento erano state forzate manualmente le date di scadenza." & vbCrLf & _
																"Modificando la data del documento verranno ricalcolate le scadenze")))
				' Clears bit 1 of et_ccambiati by subtracting it only when it is set. For example,
				' 5 becomes 4, while 4 stays unchanged.
				If (NTSCInt(dttET.Rows(0).Item("et_ccambiati")) And 1) <> 0 Then dttET.Rows(0).Item("et_ccambiati") = NTSCInt(dttET.Rows(0).Item("et_ccambiati")) - 1
				bModifCastScad = False
				' Manually forced due dates are discarded and recalculated from the new document
				' date.
				CalcolaScadenzeStandard()
			End If

			Return True

		Catch ex As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				' In non-throw mode the error is reported, and the function returns the Boolean
				' default, False, which refuses the change.
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function
#End Region

End Class
