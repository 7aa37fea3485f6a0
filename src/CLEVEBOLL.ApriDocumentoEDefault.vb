' Prepares a loaded document for reuse and sets column defaults for its tables. It clears
' back-references on body rows and on the header row of dttET so the document no longer points to
' earlier documents. It keeps the settle flag 'S' on only one row for each referenced source line,
' in the body and in LAVCENT, and sets the rest to 'C'. It loads each table's database defaults
' through oCldBoll and then overrides selected columns, using strDittaCorrente as the company
' code. Every method handles errors the same way: GestErrorCallThrow decides whether to throw
' SOLNONEXException or raise a remote event and return.
Option Strict Off
Option Explicit On

Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU
	
	'################################################################
	'################################################################
	'############ METODI PUBBLICI ######################
	'################################################################
	'################################################################
 
	Public Overridable Function ApriDocumentoSvuotaRiferimenti(ByRef ds As DataSet, ByVal strTipoDoc As String, ByVal bProformaTmp As Boolean) As Boolean
        ' Works on the CORPO rows of ds but on the header row of the class field dttET, so dttET
        ' must already hold at least one row. Text reference fields become DBNull, numeric ones 0,
        ' and settle flags "C". When bProformaTmp is True, the order reference and its residual
        ' quantities stay as loaded.
        Try
            Dim mR As DataRow
            Dim mTC As DataRow
            Dim i As Integer
            Dim intPos As Integer = 0

            For Each mR In ds.Tables("CORPO").Rows
                'SVUOTO VALORI
                If Not bProformaTmp Then
                    ' Order link and its residual quantity, packages and value are reset only for
                    ' a non-proforma copy. Blank " " and zero are used here rather than DBNull.
                    mR("ec_ortipo") = " "
                    mR("ec_oranno") = 0
                    mR("ec_orserie") = " "
                    mR("ec_ornum") = 0
                    mR("ec_orriga") = 0
                    mR("ec_salcon") = "C"
                    mR("ec_qtadisimp") = 0
                    mR("ec_coldisimp") = 0
                    mR("ec_valdisimp") = 0
                Else
                    'Tanto sono già != DBNull
                End If

                ' The remaining link groups are cleared whatever bProformaTmp is. In each group
                ' the type and series become DBNull while year, number and row become 0.
                mR("ec_cltipo") = DBNull.Value
                mR("ec_clanno") = 0
                mR("ec_clserie") = DBNull.Value
                mR("ec_clnum") = 0
                mR("ec_clriga") = 0

                mR("ec_nptipo") = DBNull.Value
                mR("ec_npanno") = 0
                mR("ec_npserie") = DBNull.Value
                mR("ec_npnum") = 0
                mR("ec_npriga") = 0

                ' Residuals and settle flags for the ec_np link are reset with the link itself, so
                ' a stale 'S' cannot survive without a reference.
                mR("ec_npqtadis") = 0
                mR("ec_npcoldis") = 0
                mR("ec_npvaldis") = 0
                mR("ec_npsalcon") = "C"

                mR("ec_nprcoleva") = 0
                mR("ec_nprquaeva") = 0
                mR("ec_nprflevas") = "C"
                mR("ec_nprvalore") = 0

                ' Columns ending in v are the value counterparts of the residuals above and are
                ' zeroed together with them.
                mR("ec_valdisimpv") = 0
                mR("ec_npvaldisv") = 0
                mR("ec_nprvalorev") = 0

                'INTRA
                mR("ec_actipo") = DBNull.Value
                mR("ec_acanno") = 0
                mR("ec_acserie") = DBNull.Value
                mR("ec_acnum") = 0

                'CONTROVALORE
                mR("ec_cctipo") = DBNull.Value
                mR("ec_ccanno") = 0
                mR("ec_ccserie") = DBNull.Value
                mR("ec_ccnum") = 0
                mR("ec_ccriga") = 0

                'PROGETTI COMMESSA
                mR("ec_pmtaskid") = 0
                mR("ec_pmsalcon") = "C"
                mR("ec_pmqtadis") = 0
                mR("ec_pmvaldis") = 0
                ' Project residual and remaining amounts in the xxo_ columns are zeroed. The three
                ' text flags below get fixed neutral values.
                mR("xxo_pmqtadisda") = 0
                mR("xxo_pmvaldisda") = 0

                mR("xxo_pmqtares") = 0
                mR("xxo_pmvalres") = 0
                mR("xxo_pmqtarim") = 0
                mR("xxo_pmvalrim") = 0

                mR("xxo_darave") = ""
                mR("xxo_prevgrup") = "N"
                mR("xxo_gestcost") = "1"

                'CHIUSURA COMMESSA
                mR("ec_cvtipo") = DBNull.Value
                mR("ec_cvanno") = 0
                mR("ec_cvserie") = DBNull.Value
                mR("ec_cvnum") = 0
                mR("ec_cvriga") = 0

            Next


            ' CORPOTC is touched only when bModTCO is set. Otherwise that table need not exist in
            ' ds.
            If bModTCO Then
                For Each mTC In ds.Tables("CORPOTC").Rows

                    'SVUOTO VALORI
                    For i = 1 To 24
                        ' The "00" format pads the counter to two digits. For example, i = 7 gives
                        ' column ec_qtadis07, so this loop covers suffixes 01 through 24 for each
                        ' of the three column families.
                        mTC("ec_qtadis" & i.ToString("00")) = 0
                        mTC("ec_npqtadis" & i.ToString("00")) = 0
                        mTC("ec_nprquae" & i.ToString("00")) = 0
                    Next

                Next
            End If

            'Testata movimenti
            With dttET.Rows(0)
                ' Invoicing, accounting, registration, commission and picking state on the header
                ' is reset. Flags become "N", numbers 0 and dates DBNull, so the copy starts as
                ' not invoiced and not posted.
                .Item("et_flfatt") = "N"
                .Item("et_alffat") = " "
                .Item("et_numfat") = 0
                .Item("et_datfat") = DBNull.Value
                .Item("et_annfat") = 0
                .Item("et_tiporkfat") = " "
                .Item("et_flcont") = "N"
                .Item("et_datregef") = DBNull.Value
                .Item("et_numregef") = 0
                .Item("et_numprot") = 0
                .Item("et_nregiva") = 0
                .Item("et_flprov") = "N"
                .Item("et_impprov") = 0
                .Item("et_totprov") = 0
                .Item("et_totprov2") = 0
                .Item("et_datregin") = DBNull.Value
                .Item("et_numrgin") = 0
                .Item("et_datregom") = DBNull.Value
                .Item("et_numregom") = 0
                .Item("et_vistato") = "N"
                .Item("et_idpick") = 0
                .Item("et_flevas") = "N"
                .Item("et_ccambiati") = 0
                .Item("et_salacceva") = "N"
                .Item("et_totacceva") = 0
                .Item("et_totaccevav") = 0
                .Item("et_salriemrf") = "N"
                .Item("et_totriemrf") = 0
                .Item("et_totriemrfv") = 0
                ' et_proforma is set to "N" even when bProformaTmp is True.
                .Item("et_proforma") = "N"
                .Item("et_cup") = ""
                .Item("et_cig") = ""
                .Item("et_riferimpa") = ""
            End With

            ' True is returned only when every row and the header were reset without an exception.
            Return True

        Catch Err As Exception
            ' GestErrorCallThrow selects between rethrowing as SOLNONEXException and reporting
            ' through a remote event.
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))

            Else
                ' After the event is raised the function reaches its end without a Return, so the
                ' caller receives False.
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
	''' <summary>
	''' Applies a keep-last rule to referenced source lines. Suppose body rows 10, 20 and 30 all
	''' point to the same order line with ec_salcon 'S'. The select sorts them 30, 20, 10, and the
	''' inner loop starts at index 1, so 20 and 10 become 'C' while row 30 keeps 'S'. The same rule
	''' covers ec_np links, except for type "W", and the LAVCENT work rows for type "T".
	''' </summary>
	Public Overridable Function ApriDocumentoAggUnicaEvasioneSaldo(ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
		
		Dim mRowR() As DataRow
		Dim mRowW() As DataRow
		Dim mRowT() As DataRow
		Dim tbDocOrd As New DataTable
		Dim tbDocSuc As New DataTable
		Dim tbDocSucLavcent As New DataTable
		Dim mRigaReale As Integer
		Dim strStm() As String
		Dim cDoc As DataTable
		
		
		Try
			' Type "U" checks the order links in dttECIMP. The ec_npnum test below always reads
			' dttEC.
			If strTipoDoc = "U" Then
                cDoc = dttECIMP
            Else
                cDoc = dttEC
            End If


            ' If no row carries an order link or an np link, there is nothing to reconcile and no
            ' database read is made.
            If cDoc.Select("ec_ornum <> 0").Length = 0 And dttEC.Select("ec_npnum <> 0").Length = 0 Then
                Return True
            End If

            ' Fills the three tables for the given document key. A False result is passed straight
            ' to the caller before any flag is changed.
            If Not oCldBoll.ApriDocumentoGetOrdSalcon(strDittaCorrente, strTipoDoc, nAnno, strSerie, lNumdoc, tbDocOrd, tbDocSuc, tbDocSucLavcent) Then
                Return False
			End If
			
            ' mRowR is taken once, before any change. A row turned to 'C' in an earlier pass can
            ' still be visited, but its re-query finds the same 'S' group already reduced to one
            ' row, so the result does not change.
            mRowR = cDoc.Select("ec_ornum <> 0 AND ec_salcon = 'S'")
            For r As Integer = 0 To mRowR.Length - 1
                ' CStrSQL turns the string key parts into filter literals, while numeric parts are
                ' inserted with ToString. The filter matches every row that shares the five-part
                ' order key and still has 'S'.
                mRowW = cDoc.Select("ec_ortipo = " & CLN__STD.CStrSQL(mRowR(r).Item("ec_ortipo")) & " AND " & _
                        "ec_oranno = " & mRowR(r).Item("ec_oranno").ToString() & " AND " & _
                        "ec_orserie = " & CLN__STD.CStrSQL(mRowR(r).Item("ec_orserie")) & " AND " & _
                        "ec_ornum = " & mRowR(r).Item("ec_ornum").ToString() & " AND " & _
                        "ec_orriga = " & mRowR(r).Item("ec_orriga").ToString() & " AND " & _
                        "ec_salcon = 'S'", "ec_riga DESC")
                ' With a single matching row the loop does not run, and that row keeps 'S'.
                For i As Integer = 1 To mRowW.Length - 1
                    mRowW(i).Item("ec_salcon") = "C"
                Next
            Next

            ' Type "W" leaves the np settle flags as loaded.
            If strTipoDoc <> "W" Then

                mRowR = cDoc.Select("ec_npnum <> 0 AND ec_npsalcon = 'S'")
                For r As Integer = 0 To mRowR.Length - 1
                    mRowW = cDoc.Select("ec_nptipo = " & CLN__STD.CStrSQL(mRowR(r).Item("ec_nptipo")) & " AND " & _
                            "ec_npanno = " & mRowR(r).Item("ec_npanno").ToString() & " AND " & _
                            "ec_npserie = " & CLN__STD.CStrSQL(mRowR(r).Item("ec_npserie")) & " AND " & _
                            "ec_npnum = " & mRowR(r).Item("ec_npnum").ToString() & " AND " & _
                            "ec_npriga = " & mRowR(r).Item("ec_npriga").ToString() & " AND " & _
                            "ec_npsalcon = 'S'", "ec_riga DESC")
                    For i As Integer = 1 To mRowW.Length - 1
                        mRowW(i).Item("ec_npsalcon") = "C"
                    Next
                Next
            End If

            If strTipoDoc = "T" Then
                ' Before reconciling, each LAVCENT row gets its lce_flevas from at_flevas in
                ' tbDocSucLavcent, matched on lce_riga plus lce_rigaa. Rows without a match in
                ' dttLAVCENT are skipped.
                For r As Integer = 0 To tbDocSucLavcent.Rows.Count - 1
                    ' Aggiorno la riga attuale del documento
                    mRowW = dttLAVCENT.Select("lce_riga = " & CLN__STD.NTSCInt(tbDocSucLavcent.Rows(r).Item("lce_riga")).ToString() & _
                            " AND lce_rigaa = " & CLN__STD.NTSCInt(tbDocSucLavcent.Rows(r).Item("lce_rigaa")).ToString())
                    If mRowW.Length > 0 Then
                        mRowW(0).Item("lce_flevas") = CLN__STD.NTSCStr(tbDocSucLavcent.Rows(r).Item("at_flevas"))
                    End If
                Next

                ' The key also includes lce_orfase, so each phase of an order line is reconciled
                ' separately.
                mRowT = dttLAVCENT.Select("lce_ornum <> 0 AND lce_flevas = 'S'")
                For r As Integer = 0 To mRowT.Length - 1
                    mRowW = dttLAVCENT.Select("lce_ortipo = " & CLN__STD.CStrSQL(mRowT(r).Item("lce_ortipo")) & " AND " & _
                            "lce_oranno = " & mRowT(r).Item("lce_oranno").ToString() & " AND " & _
                            "lce_orserie = " & CLN__STD.CStrSQL(mRowT(r).Item("lce_orserie")) & " AND " & _
                            "lce_ornum = " & mRowT(r).Item("lce_ornum").ToString() & " AND " & _
                            "lce_orriga = " & mRowT(r).Item("lce_orriga").ToString() & " AND " & _
                            "lce_orfase = " & mRowT(r).Item("lce_orfase").ToString() & " AND " & _
                            "lce_flevas = 'S'", "lce_riga DESC, lce_rigaa DESC")
                    ' Staccheremo di qui a breve seguendo il loop lavoro per lavoro in modo tale che se ci sono 
                    ' fasi o lavori successivi in stato S venga staccato anche quello per la fattura successiva.
                    For i As Integer = 1 To mRowW.Length - 1
                        ' The row sorted first, with the highest lce_riga and then the highest
                        ' lce_rigaa, keeps 'S'.
                        mRowW(i).Item("lce_flevas") = "C"
                    Next
                Next
            End If
            ' True means any flag changes have been applied to the in-memory tables.
            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))

            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
	
	'*************************************************************
	' CLASSI X LA GESTIONE DEI DEFAULT
	'*************************************************************
	Public Overridable Sub SetDefaultValueTestmag(ByRef ds As DataSet)
		
		' Database defaults are loaded first and the assignments after them override chosen
		' columns. Reversing the order would lose these overrides. Each DefaultValue affects only
		' rows added after this call.
		Try
			oCldBoll.SetTableDefaultValueFromDB("TESTMAG", ds)
			With ds.Tables("TESTMAG")
				.Columns("codditt").DefaultValue = strDittaCorrente
				.Columns("tm_serie").DefaultValue = " "
				' Now is read once here, so every new row gets the time of this call, not of its
				' own creation, formatted by the current culture.
				.Columns("tm_datdoc").DefaultValue = Now.ToString()
				.Columns("tm_datapag").DefaultValue = Now.ToString()
				.Columns("tm_acuradi").DefaultValue = " "
				.Columns("tm_alfpar").DefaultValue = " "
				.Columns("tm_subcommeca").DefaultValue = " "
                .Columns("tm_ultagg").DefaultValue = CLN__STD.IntSetDate("01/01/1900")
                ' New rows carry the name of the current application user as operator.
                .Columns("tm_opnome").DefaultValue = oApp.User.Nome
				.Columns("tm_codcfam").DefaultValue = " "
				.Columns("tm_flscdb").DefaultValue = "N"
                .Columns("tm_codport").DefaultValue = " "
            End With
            ' The companion table TESTMAGC gets its DB defaults plus the same company and series
            ' overrides.
            oCldBoll.SetTableDefaultValueFromDB("TESTMAGC", ds)
            With ds.Tables("TESTMAGC")
                .Columns("codditt").DefaultValue = strDittaCorrente
                .Columns("tm_serie").DefaultValue = " "
            End With

            Exit Sub
		Catch Err As Exception 
			If GestErrorCallThrow() Then
				Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
				
			Else
				ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub
	
	Public Overridable Sub SetDefaultValueMovmag(ByRef ds As DataSet, ByVal bMovmagIMP As Boolean)
		
		Try
			' DB defaults always come from the MOVMAG definition and are applied to the table
			' chosen by bMovmagIMP. IIf returns Object, hence the ToString call to get the table
			' name.
			oCldBoll.SetTableDefaultValueFromDB("MOVMAG", IIf(Not bMovmagIMP, "MOVMAG", "MOVMAGIMP").ToString(), ds)
			With ds.Tables(IIf(Not bMovmagIMP, "MOVMAG", "MOVMAGIMP").ToString)
				.Columns("codditt").DefaultValue = strDittaCorrente
				.Columns("mm_tipork").DefaultValue = "R"
				.Columns("mm_serie").DefaultValue = " "
				.Columns("mm_codart").DefaultValue = " "
				.Columns("mm_stasino").DefaultValue = "S"
				.Columns("mm_codcfam").DefaultValue = " "
                .Columns("mm_subcommeca").DefaultValue = " "
                .Columns("mm_ultagg").DefaultValue = CLN__STD.IntSetDate("01/01/1900")
                ' mm_perqta defaults to 1 rather than 0.
                .Columns("mm_perqta").DefaultValue = 1
                .Columns("mm_flkit").DefaultValue = " "
                .Columns("mm_matric").DefaultValue = " "
                .Columns("mm_umprz").DefaultValue = " "
                .Columns("mm_ubicaz").DefaultValue = " "
                ' Start and end dates default to today's date without time, fixed at the moment
                ' this runs.
                .Columns("mm_datini").DefaultValue = Now.ToShortDateString()
                .Columns("mm_datfin").DefaultValue = Now.ToShortDateString()


                ' Order type and series default to a blank instead of DBNull.
                .Columns("mm_ortipo").DefaultValue = " "
                .Columns("mm_orserie").DefaultValue = " "

                .Columns("xxo_pmqtadisda").DefaultValue = 0
                .Columns("xxo_pmvaldisda").DefaultValue = 0

                .Columns("xxo_pmqtares").DefaultValue = 0
                .Columns("xxo_pmvalres").DefaultValue = 0
                .Columns("xxo_pmqtarim").DefaultValue = 0
                .Columns("xxo_pmvalrim").DefaultValue = 0

                ' Project task and flag columns default to empty or blank strings, while the
                ' amounts above default to 0.
                .Columns("xxo_pmtaskid").DefaultValue = ""
                .Columns("xxo_darave").DefaultValue = " "
                .Columns("xxo_prevgrup").DefaultValue = ""
                .Columns("xxo_gestcost").DefaultValue = ""
            End With

            Exit Sub
		Catch Err As Exception 
			If GestErrorCallThrow() Then
				Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
				
			Else
				ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub
	
    Public Overridable Sub SetDefaultValueLavcent(ByRef ds As DataSet)
        Try
            ' LAVCENT gets the company code, and its four time columns default to 0.
            oCldBoll.SetTableDefaultValueFromDB("LAVCENT", ds)
            With ds.Tables("LAVCENT")
                .Columns("codditt").DefaultValue = strDittaCorrente
                .Columns("xx_tempatte").DefaultValue = 0
                .Columns("xx_tempese").DefaultValue = 0
                .Columns("xx_tempattem").DefaultValue = 0
                .Columns("xx_tempesem").DefaultValue = 0

            End With
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
	
	Public Overridable Sub SetDefaultValueMovmagTC(ByRef ds As DataSet)
		Try
			' Only the company code is overridden after the DB defaults for MOVMAGTC.
			oCldBoll.SetTableDefaultValueFromDB("MOVMAGTC", ds)
			With ds.Tables("MOVMAGTC")
				.Columns("codditt").DefaultValue = strDittaCorrente
			End With
			
			Exit Sub
		Catch Err As Exception 
			If GestErrorCallThrow() Then
				Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
				
			Else
				ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub
	
	Public Overridable Sub SetDefaultValueMovmagIMPTC(ByRef ds As DataSet)
		Try
			' Like the MOVMAGIMP case above, the MOVMAGTC definition supplies defaults for the
			' MOVMAGIMPTC table.
			oCldBoll.SetTableDefaultValueFromDB("MOVMAGTC", "MOVMAGIMPTC", ds)
			With ds.Tables("MOVMAGIMPTC")
				.Columns("codditt").DefaultValue = strDittaCorrente
			End With
			
			Exit Sub
		Catch Err As Exception 
			If GestErrorCallThrow() Then
				Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
				
			Else
				ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub
	
	Public Overridable Sub SetDefaultValueProesec(ByRef ds As DataSet)
		Try
			' PROESEC takes its DB defaults and only the company code is overridden.
			oCldBoll.SetTableDefaultValueFromDB("PROESEC", ds)
			With ds.Tables("PROESEC")
				.Columns("codditt").DefaultValue = strDittaCorrente
			End With
			
			Exit Sub
		Catch Err As Exception 
			If GestErrorCallThrow() Then
				Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
				
			Else
				ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub
	
End Class
