Imports System.Data.SqlClient
Partial Public Class CLEVEBOLL

	Inherits CLEMGDOCU

	Public Overridable Function ScriviRigaOrd_SalvaRiga(ByVal strTipo As String, _
														ByVal bDocumentoU As Boolean, _
														ByVal dtrMovord As DataRow, _
														ByRef dttCorp As DataTable, _
														ByRef dtrMovordTc() As DataRow, _
														ByRef bAddedTc As Boolean, _
														ByVal bTuttoIlResiduo As Boolean, _
														ByRef dtrSelord As DataRow) As Boolean
		'-------------------------------------------------------------
		Dim nCont As Integer = 0
		Dim dtrEctcUltimaRigaInserita As DataRow
		Dim dtrCorpUltimaRigaInserita As DataRow
		Try

			'	Gestione Eventuale inserimento riga in riga impegnato quantita pre:
			If bModTCO And Not bDocumentoU And _
				dtrMovordTc.Length > 0 Then

				bAddedTc = True

				'	Legge la UltimRigaInserita Della EcTC
				dtrEctcUltimaRigaInserita = dttECTC.Rows(dttECTC.Rows.Count - 1)

				'	Scrittura quantita' per taglia
				'----------------------------------------------------------------
				For nCont = 1 To 24

					'	Metto la quantita' pari all'evaso per tutto il dest. altrimenti
					'	il FLAG_MOD_ORD_TCO mi rimane ON
					'----------------------------------------------------------
					If Not dtrSelord Is Nothing And _
						strTipo <> "T" Then

						'	la quantita' e la quantita distribuita me l'aspetto pari all'evaso
						'	senza tenere conto di quello che e' in sonda e senza tenere conto
						'	dell'evaso manuale.
						dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_quant" & nCont.ToString("00")) = dtrSelord("tt_quadaeva" & nCont.ToString("00"))
						dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_qtadis" & nCont.ToString("00")) = dtrSelord("tt_quadaeva" & nCont.ToString("00"))

						'	Non mi serve distribuire i pezzi presenti in sonda:
						'	L'ho gia' fatto con il primo giro con solo sonda
						dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_npqtadis" & nCont.ToString("00")) = 0

						'	Non mi serve distribuire i pezzi evasi manualmente:
						'	L'ho gia' fatto con il primo giro con solo sonda
						dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_nprquae" & nCont.ToString("00")) = 0
					Else
						'	la quantita' e la quantita distribuita vanno poste pari al pre-evaso
						'	tenendo conto che non posso allocare piu' di quanto e' presente in sonda
						dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_quant" & nCont.ToString("00")) = CLN__STD.ArrDbl((CLN__STD.NTSCDec(dtrMovordTc(0)("mo_quant" & nCont.ToString("00"))) - CLN__STD.NTSCDec(dtrMovordTc(0)("mo_quaeva" & nCont.ToString("00"))) - CLN__STD.NTSCDec(dtrMovordTc(0)("mo_quapre" & nCont.ToString("00")))), 3)
						dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_qtadis" & nCont.ToString("00")) = CLN__STD.NTSCDec(dtrMovordTc(0)("mo_quant" & nCont.ToString("00"))) - CLN__STD.NTSCDec(dtrMovordTc(0)("mo_quaeva" & nCont.ToString("00")))

						'	Non mi serve distribuire i pezzi presenti in sonda:
						'	L'ho gia' fatto con il primo giro con solo sonda
						dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_npqtadis" & nCont.ToString("00")) = 0

						'	Non mi serve distribuire i pezzi evasi manualmente:
						'	L'ho gia' fatto con il primo giro con solo sonda
						dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_nprquae" & nCont.ToString("00")) = 0
					End If
				Next nCont
				dtrEctcUltimaRigaInserita = Nothing
			End If


			'	Scrittura di MOVORD E CORPDOC:
			If Not ScriviRigaOrd_Pers(dttCorp.Rows(dttCorp.Rows.Count - 1), dtrMovord) Then
				dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
				Return False
			End If

			If bDocumentoU Then
				'	Prima scrittura Documento SDF Multiordine:
				'-------------------------------------------------------------
				If Not CorpoImpRecordSalva(dttCorp.Rows.Count - 1, False, Nothing) Then
					dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
					Return False
				End If
			Else

				'	Scrittura Normale dell'ordine:
				'- - - - - - - - - - - - - - - - - - - - - - - - - - - - -
				If Not RecordSalva(dttCorp.Rows.Count - 1, False, Nothing) Then
					dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
					Return False
				End If
			End If

			'	Torno OK
			Return True

		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
		End Try

	End Function

End Class
