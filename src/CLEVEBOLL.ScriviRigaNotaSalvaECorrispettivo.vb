' Serial-number movements from a picked note line are moved onto the current document line, body
' rows are completed and saved, and receipt documents (corrispettivi) are imported into a fattura
' figurativa. The methods share the header row dttET.Rows(0), the body table dttEC, the size table
' dttECTC and the serial movement table dttMOVMATR. Import runs each receipt through
' ImportaCorrispettivoInFatFigurativa_TestPreElabora, then adds one body line per VAT code and
' saves it with RecordSalva. Only after all receipts are processed are the totals recomputed and
' the paid amount set.
Imports System.Data.OleDb
Imports System.IO.StringReader

Imports SytaVan.CLN__STD
Imports SytaVan.CLEEVENT
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLD_MENU
Imports SytaVan.CLN_AZIENDE

Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU

	''' <summary>
	''' Returns True without work when the line has no serial management or zero quantity. Otherwise
	''' it takes the note line's serials, subtracts what other rows of the same table drawing on
	''' that note line already hold, and spreads ec_quant over what is left.
	''' </summary>
	Public Overridable Function ScriviRigaNota_InsertMatricole(ByRef dtrEc As DataRow) As Boolean
		Dim dttMmaPrec As New DataTable
		Dim dtrMmaPrec() As DataRow = Nothing
		Dim QtaKeep As Decimal = 0
		Dim MaxRigaa As Integer = 0

		Try
			If dtrEc("xxo_gestmatr").ToString = "N" Then Return True
			If NTSCDec(dtrEc("ec_quant")) = 0 Then Return True

			' --- Legge le matricole collegate alla riga della nota prelevata
			If Not oCldBoll.GetMovmatrRigaNotaPrel(strDittaCorrente, NTSCInt(dtrEc("ec_npanno")), dtrEc("ec_npserie").ToString, NTSCInt(dtrEc("ec_npnum")), NTSCInt(dtrEc("ec_npriga")), _
							   dttET.Rows(0).Item("et_tipork").ToString, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, NTSCInt(dttET.Rows(0).Item("et_numdoc")), dttMmaPrec) Then Return False

			' --- Se non trovo la matricola bloccante --> non posso scaricarla (Non dovrebbe mai accadere)
			If dttMmaPrec.Rows.Count = 0 Then Return True

			' --- Scarica le matricole associate alla riga della nota come prelevate
			If dttMmaPrec.Rows.Count = 0 Then Return True
			For Each dtrMmaPrecOld As DataRow In dttMmaPrec.Rows
				' Finds the rows of the line's own table that draw on the same note line,
				' identified by year, series, number and row with ec_nptipo 'W'.
				dtrMmaPrec = dtrEc.Table.Select("ec_nptipo = 'W' AND ec_npanno = " & dtrEc("ec_npanno").ToString & " AND ec_npserie = " & CStrSQL(dtrEc("ec_npserie")) & _
																  " AND ec_npnum = " & dtrEc("ec_npnum").ToString & " AND ec_npriga = " & dtrEc("ec_npriga").ToString)
				For Each dtrMmaPrecNow As DataRow In dtrMmaPrec
					For Each dtrM As DataRow In dttMOVMATR.Select("mma_tipork = " & CStrSQL(dtrMmaPrecNow("ec_tipork")) & " AND mma_anno = " & dtrMmaPrecNow("ec_anno").ToString & _
																  " AND mma_serie = " & CStrSQL(dtrMmaPrecNow("ec_serie")) & " AND mma_numdoc = " & dtrMmaPrecNow("ec_numdoc").ToString & _
																  " AND mma_riga = " & dtrMmaPrecNow("ec_riga").ToString & " AND mma_matric = " & CStrSQL(dtrMmaPrecOld("mma_matric")))

						' Reduces the available quantity of the note serial by what a matching
						' movement of those rows already uses. For example, 5 available minus 2
						' used leaves 3.
						dtrMmaPrecOld("mma_quant") = NTSCDec(dtrMmaPrecOld("mma_quant")) - NTSCDec(dtrM("mma_quant"))
						If NTSCDec(dtrMmaPrecOld("mma_quant")) <= 0 Then
							' A serial that is used up is marked deleted, and the GoTo skips its
							' remaining matches.
							dtrMmaPrecOld.Delete()
							GoTo ProssimaMatricola
						End If
					Next dtrM
				Next dtrMmaPrecNow
ProssimaMatricola:
			Next dtrMmaPrecOld
			' AcceptChanges removes the rows marked deleted, so the count below sees only serials
			' that still have quantity.
			dttMmaPrec.AcceptChanges()
			If dttMmaPrec.Rows.Count = 0 Then Return True

			'  --- Risca la matricola o frazione associata, e prepara le mrighe in dttMOVMATR da salvare insieme al documento
			QtaKeep = NTSCDec(dtrEc("ec_quant"))
			MaxRigaa = 0
			' Serials are used in mma_rigaa order. For example, with ec_quant 5 and serials
			' holding 3 and 4, the new rows get 3 and 2, and the loop stops.
			For Each dtrMmaPrecNow As DataRow In dttMmaPrec.Select("", "mma_rigaa")
				' The highest mma_rigaa is read again on every pass, so each added row takes the
				' next number. If the highest is 3, the new row gets 4.
				dtrMmaPrec = dttMOVMATR.Select("", "mma_rigaa DESC")
				If dtrMmaPrec.Length > 0 Then MaxRigaa = NTSCInt(dtrMmaPrec(0)("mma_rigaa"))
				MaxRigaa += 1

				' --- Aggiunge alla tabella dei movimenti matricola la matricola trovata
				dttMOVMATR.Rows.Add(dttMOVMATR.NewRow)
				With dttMOVMATR.Rows(dttMOVMATR.Rows.Count - 1)
					.Item("codditt") = "." : .Item("codditt") = strDittaCorrente
					.Item("mma_tipork") = dtrEc("ec_tipork")
					.Item("mma_anno") = dtrEc("ec_anno")
					.Item("mma_serie") = dtrEc("ec_serie")
					.Item("mma_numdoc") = dtrEc("ec_numdoc")
					.Item("mma_riga") = dtrEc("ec_riga")
					.Item("mma_rigaa") = MaxRigaa
					.Item("mma_matric") = dtrMmaPrecNow("mma_matric")
					.Item("mma_note") = dtrMmaPrecNow("mma_note")
					' The last serial gets only the quantity still needed, so the total never
					' exceeds ec_quant.
					If NTSCDec(dtrMmaPrecNow("mma_quant")) > QtaKeep Then
						.Item("mma_quant") = QtaKeep
						QtaKeep = 0
					Else
						.Item("mma_quant") = dtrMmaPrecNow("mma_quant")
						QtaKeep -= NTSCDec(dtrMmaPrecNow("mma_quant"))
					End If
				End With
				dttMOVMATR.Rows(dttMOVMATR.Rows.Count - 1).AcceptChanges()

				If QtaKeep = 0 Then Exit For
			Next dtrMmaPrecNow

			' --- Fine
			Return True

		Catch ex As Exception
			' If GestErrorCallThrow is set, the error is rethrown as NTSException; otherwise it is
			' raised as a remote event and the function returns False.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) : Exit Function
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
		Finally
			' The temporary serial table is emptied on every exit path.
			dttMmaPrec.Clear()
		End Try
	End Function

	''' <summary>
	''' Completes the last body row and saves it; on any failure that row is deleted and False is
	''' returned.
	''' </summary>
	Public Overridable Function ScriviRigaNota_SalvaRiga(ByVal bDocumentoU As Boolean, ByVal dtrMovprb As DataRow, ByRef dttCorp As DataTable, ByRef dtrMovprbTc() As DataRow, ByRef bAddedTc As Boolean, ByRef dtrSelord As DataRow) As Boolean
		Dim iRiga As Integer = 0
		Try

			If bModTCO And Not bDocumentoU Then
				' A Nothing array takes quantities from dtrSelord, a non-empty one from its first
				' row, and an empty array leaves the size columns untouched.
				If dtrMovprbTc Is Nothing OrElse dtrMovprbTc.Length > 0 Then
					bAddedTc = True
					With dttECTC.Rows(dttECTC.Rows.Count - 1)

						' Suffixes run from "01" to "24", one per size slot.
						For iRiga = 1 To 24
							If dtrMovprbTc Is Nothing Then
								dttECTC.Rows(dttECTC.Rows.Count - 1).Item("ec_quant" & iRiga.ToString("00")) = dtrSelord.Item("tt_quadaeva" & iRiga.ToString("00"))
								dttECTC.Rows(dttECTC.Rows.Count - 1).Item("ec_qtadis" & iRiga.ToString("00")) = dtrSelord.Item("tt_quadaeva" & iRiga.ToString("00"))
								dttECTC.Rows(dttECTC.Rows.Count - 1).Item("ec_npqtadis" & iRiga.ToString("00")) = 0
								dttECTC.Rows(dttECTC.Rows.Count - 1).Item("ec_nprquae" & iRiga.ToString("00")) = 0
							Else
								' The quantity is what is still open on the source row. For
								' example, mm_quant03 10 minus mm_nprquae03 4 gives ec_quant03 6.
								dttECTC.Rows(dttECTC.Rows.Count - 1).Item("ec_quant" & iRiga.ToString("00")) = NTSCDec(dtrMovprbTc(0).Item("mm_quant" & iRiga.ToString("00"))) - NTSCDec(dtrMovprbTc(0).Item("mm_nprquae" & iRiga.ToString("00")))
								dttECTC.Rows(dttECTC.Rows.Count - 1).Item("ec_qtadis" & iRiga.ToString("00")) = dtrMovprbTc(0).Item("mm_qtadis" & iRiga.ToString("00"))
								dttECTC.Rows(dttECTC.Rows.Count - 1).Item("ec_npqtadis" & iRiga.ToString("00")) = dtrMovprbTc(0).Item("mm_npqtadis" & iRiga.ToString("00"))
								dttECTC.Rows(dttECTC.Rows.Count - 1).Item("ec_nprquae" & iRiga.ToString("00")) = dtrMovprbTc(0).Item("mm_nprquae" & iRiga.ToString("00"))
							End If
						Next iRiga
					End With
				End If
			End If

			' ScriviRigaNota_Pers can veto the row before it is saved.
			If Not ScriviRigaNota_Pers(dttCorp.Rows(dttCorp.Rows.Count - 1), dtrMovprb) Then
				dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
				Return False
			End If

			' bDocumentoU decides whether CorpoImpRecordSalva or RecordSalva saves the row.
			If bDocumentoU Then
				If Not CorpoImpRecordSalva(dttCorp.Rows.Count - 1, False, Nothing) Then
					dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
					Return False
				End If
			Else
				If Not RecordSalva(dttCorp.Rows.Count - 1, False, Nothing) Then
					dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
					Return False
				End If
			End If
			Return True

		Catch ex As Exception
			' Unlike the other methods, every error is rethrown here.
			Throw New NTSException(GestError(ex, Me))
		End Try

	End Function

	Public Overridable Function ImportaCorrispettivoInFatFigurativa(ByVal dttCorrispettivi As DataTable) As Boolean

		Try
			' xx_rifcorr is added once and holds the key tipork|anno|serie|numdoc|codiva.
			If Not dttEC.Columns.Contains("xx_rifcorr") Then dttEC.Columns.Add("xx_rifcorr", GetType(System.String))

			' Receipts that fail a pre-check are skipped, and the import continues with the next
			' one.
			For Each dtrCorr As DataRow In dttCorrispettivi.Rows
				If Not ImportaCorrispettivoInFatFigurativa_TestPreElabora(dtrCorr) Then Continue For

				' --- AGGIUNGE RIGE CON NUOVA ALIQUOTA IVA
				For i As Integer = 1 To 8
					' Each receipt has 8 VAT slots, and a slot whose code is 0 is empty.
					If NTSCInt(dtrCorr("tm_codiva_" & i)) = 0 Then Continue For

					' A line is added only if no body row already carries the same receipt and VAT
					' code key.
					If dttEC.Select("xx_rifcorr = " & CStrSQL(NTSCStr(dtrCorr("tm_tipork")) & "|" & NTSCStr(dtrCorr("tm_anno")) & "|" & NTSCStr(dtrCorr("tm_serie")) & "|" & NTSCStr(dtrCorr("tm_numdoc")) & "|" & NTSCInt(dtrCorr("tm_codiva_" & i)))).Length = 0 Then
						' If adding or saving a line fails, the whole import stops with False, and
						' lines already saved stay in place.
						If Not ImportaCorrispettivoInFatFigurativa_AggiungiRiga(dtrCorr, NTSCInt(dtrCorr("tm_codiva_" & i)), NTSCDec(dtrCorr("tm_imponib_" & i)), NTSCDec(dtrCorr("tm_imposta_" & i))) Then
							Return False
						Else
							If Not RecordSalva(dttEC.Rows(dttEC.Rows.Count - 1), False, Nothing) Then Return False
						End If
					End If
				Next i

				' --- ACCUMULA ABBUONI
				dttET.Rows(0).Item("et_abbuono") = NTSCDec(dttET.Rows(0).Item("et_abbuono")) + NTSCDec(dtrCorr("tm_abbuono"))
			Next dtrCorr

			' --- IMPOSTA IL PAGAMENTO
			CalcolaTotali()
			With dttET.Rows(0)
				' The paid amount is the document total less discounts and free goods. For
				' example, 1000 - 20 - 0 gives 980.
				.Item("et_pagato") = NTSCDec(.Item("et_totdoc")) - NTSCDec(.Item("et_abbuono")) - NTSCDec(.Item("et_totomag"))
			End With

			Return True

		Catch ex As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) : Exit Function
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
		End Try
	End Function

	''' <summary>
	''' Each failed check sends its own message and returns False, so the caller skips only that
	''' receipt.
	''' </summary>
	Public Overridable Function ImportaCorrispettivoInFatFigurativa_TestPreElabora(ByVal dtrCorr As DataRow) As Boolean
		Dim strMsg As String

		Try
			' Builds the prefix that names the receipt in every message below.
			strMsg = oApp.Tr(Me, 130671243846153229, "Corrispettivo |" & NTSCInt(dtrCorr("tm_anno")) & " " & CStrSQL(dtrCorr("tm_serie")) & " " & NTSCInt(dtrCorr("tm_numdoc")) & "|")

			' --- Verifica Conto
			If NTSCInt(dtrCorr("tm_conto")) <> NTSCInt(dttET.Rows(0).Item("et_conto")) Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130628698799349095, "Non è possibile importare:" & vbCrLf & strMsg & vbCrLf & "Perchè la fattura figurativa è intestato ad un conto diverso.")))
				Return False
			End If

			' --- Verifica codice agente / valuta incompatibili
			If NTSCInt(dtrCorr("tm_valuta")) > 0 OrElse NTSCInt(dtrCorr("tm_codagen")) > 0 OrElse NTSCInt(dtrCorr("tm_codagen2")) > 0 Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130628698828762658, "Non è possibile importare:" & vbCrLf & strMsg & vbCrLf & "Perchè è stato impostato il codice agente o la valuta.")))
				Return False
			End If

			' --- Verifica documento fatturato
			If NTSCStr(dtrCorr("tm_flfatt")) = "S" Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130628698845136716, "Non è possibile importare:" & vbCrLf & strMsg & vbCrLf & "Perchè risulta già fatturato.")))
				Return False
			End If

			' --- Verifica completamente incassato
			If (NTSCDec(dtrCorr("tm_totdoc")) - NTSCDec(dtrCorr("tm_abbuono")) - NTSCDec(dtrCorr("tm_totomag"))) + NTSCDec(dtrCorr("tm_resto")) <> (NTSCDec(dtrCorr("tm_pagato")) + NTSCDec(dtrCorr("tm_pagato2"))) Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130628698870657785, "Non è possibile importare:" & vbCrLf & strMsg & vbCrLf & "Perchè non è stato completamente incassato.")))
				Return False
			End If

			Return True

		Catch ex As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me)) : Exit Function
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
		End Try
	End Function

End Class
