' Recalculates per-column quantities on document rows that reference orders or notes, and spreads
' the header's charges over the goods rows. Both methods read the header row in dttET. The first
' works on the rows passed in (dttIn) and their 24-column companion table (dttInTC); the second
' works on dttEC. For the recalculation, each 'S' row receives what is left on its order or note
' line after the 'C' rows pointing at the same line have taken their quantities. The charge spread
' hands each row a proportional share and moves the rounding residue onto the last row.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLDUTIL
Imports SytaVan.CLN_SQL
Imports SytaVan.CLD__BASE

Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU

#Region " Spese "
	''' <summary>
	''' Returns True on success and False when an evasion lookup fails. When an exception is not
	''' rethrown it is raised as a remote event and the function falls through, returning the
	''' default False. Column values are written into the matching dttInTC row, found through
	''' ec_riga.
	''' </summary>
	Public Overridable Function AggDisimpegnoTc(ByVal strTipork As String, ByRef dttIn As DataTable, ByRef dttInTC As DataTable) As Boolean
		'*** aggiornamento eventuale disimpegno di Ordini *** 03/01/2007
		Dim rsEC() As DataRow = Nothing
		Dim rsord() As DataRow = Nothing
		Dim rsQtad() As DataRow = Nothing

		Dim nRiga As Integer = 0
		Dim nColumn As Integer = 0
		Dim nRow As Integer = 0
		' Sized 0 to 25, but only indexes 1 to 24 are used, one per numbered column (01..24).
		Dim QuaDiff(25) As Decimal
		Dim dttRecOrd As New DataTable
		Dim QuaEva(25) As Decimal
		Dim strFlevas As String = ""

		Try

			'*** ciclo su Entrate
			rsEC = dttIn.Select("xxo_codtagl <> 0 AND ec_salcon = 'C' AND ec_ornum > 0 AND ec_qtadisimp > 0")

			' This pass must run before the 'S' pass below, because that pass subtracts the
			' ec_qtadis values set here. 'C' rows that are not selected here (ec_qtadisimp = 0)
			' keep whatever ec_qtadis values they already have.
			For nRiga = 0 To rsEC.Length - 1
				rsQtad = dttInTC.Select("ec_riga = " & rsEC(nRiga)("ec_riga").ToString)
				If rsQtad.Length > 0 Then
					For nColumn = 1 To 24
						rsQtad(0)("ec_qtadis" & nColumn.ToString("00")) = NTSCDec(rsQtad(0)("ec_quant" & nColumn.ToString("00")))
					Next nColumn
				End If

			Next nRiga
			'*** ciclo su Entrate
			rsEC = dttIn.Select("xxo_codtagl <> 0 AND ec_salcon = 'S' AND ec_ornum > 0", "ec_riga")

			' Rows are taken in ec_riga order. QuaEva and dttRecOrd are reused on every iteration
			' and filled by the lookup call for the referenced order line.
			For nRiga = 0 To rsEC.Length - 1
				'*** evasione cumulata e Qta evadibile ******
				If Not oCldBoll.GetQuaevaORDtc(strDittaCorrente, strTipork, _
							  NTSCInt(dttET.Rows(0)("et_anno")), _
							  dttET.Rows(0)("et_serie").ToString, _
							  NTSCInt(IIf(bNew, 0, dttET.Rows(0)("et_numdoc"))), _
							  rsEC(nRiga)("ec_ortipo").ToString, _
							  NTSCInt(rsEC(nRiga)("ec_oranno")), _
							  rsEC(nRiga)("ec_orserie").ToString, _
							  NTSCInt(rsEC(nRiga)("ec_ornum")), _
							  NTSCInt(rsEC(nRiga)("ec_orriga")), _
							  QuaEva, dttRecOrd) Then
					' One failed lookup stops the whole update. The rows already handled in this
					' pass keep their new values.
					Return False
				End If

				' If the lookup returns no row, the 'S' row's ec_qtadis columns are left
				' unchanged.
				If dttRecOrd.Rows.Count > 0 Then
					'*** se evaso completamente non posso + toccare 
					strFlevas = NTSCStr(dttRecOrd.Rows(0).Item("FLEVAS")).ToUpper

					For nColumn = 1 To 24
						QuaDiff(nColumn) = NTSCDec(dttRecOrd.Rows(0).Item("QuaDiff" & nColumn.ToString("00")))
						' A negative remainder is clamped to zero. When the line is flagged as
						' fully evaded (FLEVAS = 'S'), every column drops to zero.
						If QuaDiff(nColumn) < 0 Or _
							strFlevas = "S" Then
							QuaDiff(nColumn) = 0
						End If
					Next nColumn
					' se sono in modifica al valore attuale sommo qtaEva precedente
					' in New ho già la qtaeva precedente di questo OC
					If Not bNew Then
						' When an existing document is edited, its own earlier evasion is added
						' back. Example for column 03: QuaDiff 10 plus QuaEva 4 gives 14.
						For nColumn = 1 To 24
							QuaDiff(nColumn) += QuaEva(nColumn)
						Next nColumn
					End If

					' Finds every 'C' row in dttIn that points at the same order type, year,
					' series, number and line as the current 'S' row.
					rsord = dttIn.Select("ec_ortipo = " & CStrSQL(rsEC(nRiga)("ec_ortipo")) & " AND ec_oranno = " & rsEC(nRiga)("ec_oranno").ToString & _
											" AND ec_orserie = " & CStrSQL(rsEC(nRiga)("ec_orserie")) & " AND ec_ornum = " & rsEC(nRiga)("ec_ornum").ToString & _
											" AND ec_orriga = " & rsEC(nRiga)("ec_orriga").ToString & " AND ec_salcon = 'C'")

					For nRow = 0 To rsord.Length - 1
						rsQtad = dttInTC.Select("ec_riga = " & rsord(nRow)("ec_riga").ToString)
						'*** scarico la quantita prevista per questa riga *******
						For nColumn = 1 To 24
							' Only the first dttInTC match is read. Continuing the example, 'C'
							' rows holding 3 and 5 in column 03 reduce 14 to 6.
							QuaDiff(nColumn) -= NTSCDec(rsQtad(0)("ec_qtadis" & nColumn.ToString("00")))
						Next nColumn
					Next nRow
					' Writes the remainder, which can be negative after the subtraction, into the
					' 'S' row's own ec_qtadis columns.
					rsQtad = dttInTC.Select("ec_riga = " & rsEC(nRiga)("ec_riga").ToString)
					If rsQtad.Length > 0 Then
						For nColumn = 1 To 24
							rsQtad(0)("ec_qtadis" & nColumn.ToString("00")) = QuaDiff(nColumn)
						Next nColumn
					End If
				End If
			Next nRiga


			'********* se non è rientro prodotto fornito in C/VISIONE
			If strTipork <> "W" Then
				'*** ciclo su Note di Entrate
				rsEC = dttIn.Select("xxo_codtagl <> 0 AND ec_npsalcon = 'C' AND ec_npnum > 0 AND ec_npqtadis > 0")

				' Same two-pass logic as above, applied to the note reference (ec_np* fields and
				' ec_npqtadis columns). It is skipped when strTipork is "W".
				For nRiga = 0 To rsEC.Length - 1
					rsQtad = dttInTC.Select("ec_riga = " & rsEC(nRiga)("ec_riga").ToString)
					If rsQtad.Length > 0 Then
						For nColumn = 1 To 24
							rsQtad(0)("ec_npqtadis" & nColumn.ToString("00")) = NTSCDec(rsQtad(0)("ec_quant" & nColumn.ToString("00")))
						Next nColumn
					End If

				Next nRiga
				'*** ciclo su Entrate
				rsEC = dttIn.Select("xxo_codtagl <> 0 AND ec_npsalcon = 'S' AND ec_npnum > 0", "ec_riga")

				For nRiga = 0 To rsEC.Length - 1
					'*** evasione cumulata e Qta evadibile ******
					If Not oCldBoll.GetQuaevaNOTAtc(strDittaCorrente, strTipork, _
								  NTSCInt(dttET.Rows(0)("et_anno")), _
								  dttET.Rows(0)("et_serie").ToString, _
								NTSCInt(IIf(bNew, 0, dttET.Rows(0)("et_numdoc"))), _
							  rsEC(nRiga)("ec_nptipo").ToString, _
							  NTSCInt(rsEC(nRiga)("ec_npanno")), _
							  rsEC(nRiga)("ec_npserie").ToString, _
							  NTSCInt(rsEC(nRiga)("ec_npnum")), _
							  NTSCInt(rsEC(nRiga)("ec_npriga")), _
							  QuaEva, dttRecOrd) Then
						Return False
					End If

					If dttRecOrd.Rows.Count > 0 Then
						'*** se evaso completamente non posso + toccare 
						strFlevas = NTSCStr(dttRecOrd.Rows(0).Item("mm_nprflevas")).ToUpper

						' The fully-evaded flag for notes comes from mm_nprflevas instead of
						' FLEVAS.
						For nColumn = 1 To 24
							QuaDiff(nColumn) = NTSCDec(dttRecOrd.Rows(0).Item("QuaDiff" & nColumn.ToString("00")))
							If QuaDiff(nColumn) < 0 Or _
								strFlevas = "S" Then
								QuaDiff(nColumn) = 0
							End If
						Next nColumn
						' se sono in modifica al valore attuale sommo qtaEva precedente
						' in New ho già la qtaeva precedente di questo OC
						If Not bNew Then
							For nColumn = 1 To 24
								QuaDiff(nColumn) += QuaEva(nColumn)
							Next nColumn
						End If
						' Finds the 'C' note rows that share the current row's note type, year,
						' series, number and line.
						rsord = dttIn.Select("ec_nptipo = " & CStrSQL(rsEC(nRiga)("ec_nptipo")) & " AND ec_npanno = " & rsEC(nRiga)("ec_npanno").ToString & _
												" AND ec_npserie = " & CStrSQL(rsEC(nRiga)("ec_npserie")) & " AND ec_npnum = " & rsEC(nRiga)("ec_npnum").ToString & _
												" AND ec_npriga = " & rsEC(nRiga)("ec_npriga").ToString & " AND ec_npsalcon = 'C'")

						For nRow = 0 To rsord.Length - 1
							rsQtad = dttInTC.Select("ec_riga = " & rsord(nRow)("ec_riga").ToString)
							'*** scarico la quantita prevista per questa riga *******
							For nColumn = 1 To 24
								QuaDiff(nColumn) -= NTSCDec(rsQtad(0)("ec_npqtadis" & nColumn.ToString("00")))
							Next nColumn
						Next nRow
						rsQtad = dttInTC.Select("ec_riga = " & rsEC(nRiga)("ec_riga").ToString)
						If rsQtad.Length > 0 Then
							For nColumn = 1 To 24
								rsQtad(0)("ec_npqtadis" & nColumn.ToString("00")) = QuaDiff(nColumn)
							Next nColumn
						End If
					End If
				Next nRiga
			End If


			' Reached only when both passes, or the order pass alone for "W", finished with no
			' failed lookup.
			Return True

		Catch ex As Exception
			' GestErrorCallThrow decides whether the error is rethrown or only reported through
			' ThrowRemoteEvent.
			If GestErrorCallThrow() Then Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

		Finally
			' Runs on every exit path, including the early Return False.
			dttRecOrd.Clear()

		End Try

	End Function

	'*** ripartizione delle spese accessorie nel cursore delle righe
	Public Overridable Function AggSpeaccRiga() As Boolean

		' Spreads header charges over dttEC rows in proportion to ec_valore. The nSpeseDaRipartire
		' amount goes to ec_numpac and ec_numpacv, and the five cost fields go to ec_numpex.
		Dim lngSpeaccImp As Decimal = 0

		Dim lngSpeaccRigaImp As Decimal = 0
		Dim lngCosDog As Decimal = 0
		Dim lngCosvar1 As Decimal = 0
		Dim lngTotMerce As Decimal = 0
		Dim lngTotMercev As Decimal = 0
		Dim lngAcconto As Decimal = 0
		Dim rsEC As DataRow()
		Dim dttAcc As New DataTable
		Dim nRiga As Int32

		Dim oGroupby As New CLEGROUPBY
		Dim oRsEt As DataRow

		Dim lngSpeaccerev As Decimal = 0
		Dim lngAccontev As Decimal = 0
		Dim lngSpeinc As Decimal = 0
		Dim lngSpeaccdif As Decimal = 0
		Dim lngSpeaccvdif As Decimal = 0
		Dim lngSpeaccv As Decimal = 0

		rsEC = Nothing
		nRiga = 0
		Try
			oRsEt = dttET.Rows(0)
			'la ripartizione
			If nSpeseDaRipartire = 0 Then
				'non traggo niente
				lngSpeaccImp = 0
			Else
				' nSpeseDaRipartire 1 spreads only et_speacc and et_speimb. Any other nonzero
				' value also adds et_speinc and et_bolli. The "v" amounts are collected only when
				' et_valuta is nonzero.
				If nSpeseDaRipartire = 1 Then
					'solo spese di trasporto
					lngSpeaccImp = NTSCDec(oRsEt("et_speacc")) + NTSCDec(oRsEt("et_speimb"))
					If NTSCInt(oRsEt("et_valuta")) <> 0 Then
						lngSpeaccerev = NTSCDec(oRsEt("et_speaccv")) + NTSCDec(oRsEt("et_speimbv"))
					End If
				Else
					lngSpeaccImp = NTSCDec(oRsEt("et_speacc")) + NTSCDec(oRsEt("et_speimb")) + NTSCDec(oRsEt("et_speinc")) + NTSCDec(oRsEt("et_bolli"))
					If NTSCInt(oRsEt("et_valuta")) <> 0 Then
						lngSpeaccerev = NTSCDec(oRsEt("et_speaccv")) + NTSCDec(oRsEt("et_speimbv")) + NTSCDec(oRsEt("et_speincv")) + NTSCDec(oRsEt("et_bolliv"))
					End If
				End If
			End If

			' These costs are spread regardless of nSpeseDaRipartire.
			lngSpeaccRigaImp = NTSCDec(oRsEt("et_cosdog")) + NTSCDec(oRsEt("et_costrasp")) + NTSCDec(oRsEt("et_cosvar1")) + NTSCDec(oRsEt("et_cosvar2")) + NTSCDec(oRsEt("et_cosvar3"))

			lngTotMerce = NTSCDec(oRsEt("et_totmerce"))
			If NTSCInt(oRsEt("et_valuta")) <> 0 Then
				lngTotMercev = NTSCDec(oRsEt("et_totmercev"))
			End If

			' For tipork "T", the header total is replaced by the sum of ec_valore (and
			' ec_valorev) over all dttEC rows.
			If oRsEt("et_tipork").ToString = "T" Then
				'*** in caso di DDT, recupero il totale corretto dalla somma di EC ******
				If Not oGroupby.NTSGroupBy(dttEC, dttAcc, "Sum(ec_valore) AS Valore, Sum(ec_valorev) AS Valorev", "", "") Then
					Return False
				End If

				If dttAcc.Rows.Count > 0 Then
					'*** se "T" calcolare con somma EC
					lngTotMerce = NTSCDec(dttAcc.Rows(0)("Valore"))
					If NTSCInt(oRsEt("et_valuta")) <> 0 Then
						lngTotMercev = NTSCDec(dttAcc.Rows(0)("Valorev"))
					End If
				End If
				dttAcc.Clear()
			End If


			'*** recupero la somma degli acconti solo x eventuali acconti su clieni tipo ap.c.
			If Not oGroupby.NTSGroupBy(dttEC, dttAcc, " Sum(ec_valore) AS Acconti, Sum(ec_valorev) AS Accontiv", "ec_acnum <> 0", "") Then
				Return False
			End If

			' Values on rows with ec_acnum <> 0 are subtracted from the base. Those rows are also
			' excluded from the spread below.
			If dttAcc.Rows.Count > 0 Then
				'*** recupero la somma degli acconti degli clienti
				lngAcconto = NTSCDec(dttAcc.Rows(0)("Acconti"))
				If NTSCInt(oRsEt("et_valuta")) <> 0 Then
					lngAccontev = NTSCDec(dttAcc.Rows(0)("Accontiv"))
				End If
			End If
			dttAcc.Clear()

			' Rounded to the decimals that TrovaNdec returns for code 0, or for the document's
			' et_valuta on the "v" total.
			lngTotMerce = ArrDbl(lngTotMerce - lngAcconto, oCldBoll.TrovaNdec(0))
			If NTSCInt(oRsEt("et_valuta")) <> 0 Then
				lngTotMercev = ArrDbl(lngTotMercev - lngAccontev, oCldBoll.TrovaNdec(NTSCInt(oRsEt("et_valuta"))))
			End If

			' With nothing to spread, every row's three share columns are reset to zero. If the
			' charges are nonzero, rows that fail the filter below keep their previous values.
			If lngSpeaccImp = 0 And lngSpeaccRigaImp = 0 Then
				'*** se non devo considerare le spese , rimuovo i valori precedentemente inseriti
				For Each oRsEc As DataRow In dttEC.Rows
					oRsEc.Item("ec_numpac") = 0
					oRsEc.Item("ec_numpex") = 0
					oRsEc.Item("ec_numpacv") = 0
				Next
			Else

				rsEC = dttEC.Select("ec_acnum = 0 AND ec_valore <> 0", "ec_riga")

				' Running remainders, each reduced by every share handed out: lngSpeaccv for
				' ec_numpac, lngCosDog for ec_numpex, and lngSpeinc for ec_numpacv.
				lngSpeaccv = lngSpeaccImp
				lngCosDog = lngSpeaccRigaImp
				lngSpeinc = lngSpeaccerev

				For nRiga = 0 To rsEC.Length - 1

					' A zero base gives every row a zero share, so the whole amount lands on the
					' last row through the residue step.
					If lngTotMerce <> 0 Then
						lngSpeaccdif = ArrDbl((NTSCDec(rsEC(nRiga)("ec_valore")) * lngSpeaccImp) / lngTotMerce, oCldBoll.TrovaNdec(0))
						lngCosvar1 = ArrDbl((NTSCDec(rsEC(nRiga)("ec_valore")) * lngSpeaccRigaImp) / lngTotMerce, oCldBoll.TrovaNdec(0))
					Else
						lngSpeaccdif = 0
						lngCosvar1 = 0
					End If

					If NTSCInt(oRsEt("et_valuta")) <> 0 Then
						If lngTotMercev <> 0 Then
							lngSpeaccvdif = ArrDbl((NTSCDec(rsEC(nRiga)("ec_valorev")) * lngSpeaccerev) / lngTotMercev, oCldBoll.TrovaNdec(NTSCInt(oRsEt("et_valuta"))))
						Else
							lngSpeaccvdif = 0
						End If
					End If
					rsEC(nRiga)("ec_numpac") = lngSpeaccdif
					rsEC(nRiga)("ec_numpex") = lngCosvar1
					' When enabled, ec_valstat is rebuilt as (ec_valore + ec_numpac) * ec_percvst
					' / 100, rounded.
					If strRipartiSpeaccSuValstat = "S" Then
						rsEC(nRiga)("ec_valstat") = ArrDbl((NTSCDec(rsEC(nRiga)("ec_valore")) + NTSCDec(rsEC(nRiga)("ec_numpac"))) * NTSCDec(rsEC(nRiga)("ec_percvst")) / 100, oCldBoll.TrovaNdec(0))
					End If
					If NTSCInt(oRsEt("et_valuta")) <> 0 Then
						rsEC(nRiga)("ec_numpacv") = lngSpeaccvdif
					End If
					lngSpeaccv = ArrDbl(lngSpeaccv - lngSpeaccdif, oCldBoll.TrovaNdec(0))
					lngCosDog = ArrDbl(lngCosDog - lngCosvar1, oCldBoll.TrovaNdec(0))
					If NTSCInt(oRsEt("et_valuta")) <> 0 Then
						lngSpeinc = ArrDbl(lngSpeinc - lngSpeaccvdif, oCldBoll.TrovaNdec(NTSCInt(oRsEt("et_valuta"))))
					End If

					' The last row absorbs the rounding residue, so the shares add up exactly to
					' the totals. Example: 10.00 over three rows worth 1 each gives 3.33 per row,
					' and the last row ends at 3.34.
					If nRiga = rsEC.Length - 1 Then
						If lngSpeaccv <> 0 Or lngCosDog <> 0 Or lngSpeinc <> 0 Then
							' aggiorno last row con resto di spese acc
							rsEC(nRiga)("ec_numpac") = NTSCDec(rsEC(nRiga)("ec_numpac")) + lngSpeaccv
							rsEC(nRiga)("ec_numpex") = NTSCDec(rsEC(nRiga)("ec_numpex")) + lngCosDog
							If strRipartiSpeaccSuValstat = "S" Then
								rsEC(nRiga)("ec_valstat") = ArrDbl((NTSCDec(rsEC(nRiga)("ec_valore")) + NTSCDec(rsEC(nRiga)("ec_numpac"))) * NTSCDec(rsEC(nRiga)("ec_percvst")) / 100, oCldBoll.TrovaNdec(0))
							End If
							If NTSCInt(oRsEt("et_valuta")) <> 0 Then
								rsEC(nRiga)("ec_numpacv") = NTSCDec(rsEC(nRiga)("ec_numpacv")) + lngSpeinc
							End If
						End If
					End If
				Next
			End If
			oRsEt = Nothing
			Return True
		Catch ex As Exception
			If GestErrorCallThrow() Then Throw (New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False)))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
		Finally
			' Also runs after the early returns, leaving dttAcc empty.
			dttAcc.Clear()
		End Try

	End Function

#End Region
End Class
