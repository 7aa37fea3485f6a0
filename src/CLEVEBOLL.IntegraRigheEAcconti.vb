' Merges incoming article rows into the document's row table dttEC and adds a negative-priced
' reference row for an acconto document, using the header row dttET for currency, VAT mode and
' totals. IntegraRighe adds each incoming quantity to the existing row with the same article code
' and the lowest ec_riga, or appends a new row and validates it through RecordSalva; it then
' removes rows whose quantity is zero. GetWhereHltmAcconti builds the filter used to pick acconto
' documents, and ImportaAcconti turns the first picked one into a single row with article "D".
' Both import methods set bInImportKit or bInIncollaRiga only while they add rows, and both clear
' the table they were given.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
  Inherits CLEMGDOCU
#Region " Dichiarazione variabili "

#End Region
#Region " Funzioni base derivate "




#End Region

#Region " Integrazione righe fatture "

  ''' <summary>
  ''' Returns True when there is nothing to merge or the merge completes. On an exception it returns
  ''' the default False after reporting the error.
  ''' </summary>
  Public Overridable Function IntegraRighe(ByRef dttAdrg As DataTable) As Boolean
    Dim nPrezzo As Decimal, nPrezVal As Decimal, nPreziva As Decimal
    Dim nScont1 As Decimal, nScont2 As Decimal, nScont3 As Decimal
    Dim nScont4 As Decimal, nScont5 As Decimal, nScont6 As Decimal
    Dim nProvv As Decimal, nProLIst As Decimal, nProvv2 As Decimal

    Dim dttGBy As New DataTable
    Dim oGroupBy As New CLEGROUPBY
    Dim IntegraPrz As Boolean = False
    Dim IntegraSconti As Boolean = False
    Dim RicalcolaProvv As Boolean = False
    Dim bAggiunto As Boolean = False


    Try

      ' With no rows, the Finally block still runs: it resets bInImportKit, accepts changes on
      ' dttEC and clears dttGBy.
      If CInt(dttAdrg.Rows.Count) = 0 Then
        IntegraRighe = True
        Exit Function
      End If

      ' Each company setting defaults to "0", which converts to False. False keeps the row's
      ' existing prices, discounts or commissions instead of recalculating them.
      IntegraPrz = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsvebolx", "Opzioni", ".", "RicalcolaPrezzi", "0", " ", "0"))
      IntegraSconti = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsvebolx", "Opzioni", ".", "RicalcolaSconti", "0", " ", "0"))
      RicalcolaProvv = CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsvebolx", "Opzioni", ".", "RicalcolaProvv", "0", " ", "0"))

      ' Stays True for the whole loop and is reset in Finally, whether the loop ends normally or
      ' by an exception.
      bInImportKit = True
      For Each dRow As DataRow In dttAdrg.Rows
        bAggiunto = False
        ' Counts the dttEC rows with the same article code and finds their smallest ec_riga. Only
        ' that one row receives the added quantity, even when several rows share the code.
        oGroupBy.NTSGroupBy(dttEC, dttGBy, "count(ec_codart) as NRIGHE, MIN(ec_riga) as RIGA", "ec_codart = " & CStrSQL(dRow("ak_codart")), "ec_codart")
        If CInt(dttGBy.Rows.Count) > 0 Then
          'STO USANDO UNA UNICA RIGA DI VEBOLL_BOLLE DI RIFERIMENTO PER LA RIGA DELLA FATTURA...
          Dim rows() As DataRow = dttEC.Select("ec_riga = " & dttGBy.Rows(0)("RIGA").ToString)
          ' The current values are saved before SettaCondCommerciali so the ones the settings
          ' exclude from recalculation can be written back afterwards.
          nPrezzo = NTSCDec(rows(0)("ec_prezzo"))
          nPrezVal = NTSCDec(rows(0)("ec_prezvalc"))
          nPreziva = NTSCDec(rows(0)("ec_preziva"))
          nProLIst = NTSCDec(rows(0)("ec_prelist"))
          nScont1 = NTSCDec(rows(0)("ec_scont1"))
          nScont2 = NTSCDec(rows(0)("ec_scont2"))
          nScont3 = NTSCDec(rows(0)("ec_scont3"))
          nScont4 = NTSCDec(rows(0)("ec_scont4"))
          nScont5 = NTSCDec(rows(0)("ec_scont5"))
          nScont6 = NTSCDec(rows(0)("ec_scont6"))
          nProvv = NTSCDec(rows(0)("ec_provv"))
          nProvv2 = NTSCDec(rows(0)("ec_provv2"))

          ' The sum is rounded to 3 decimals, e.g. 2.5 + 1.25 = 3.75. A negative incoming quantity
          ' can bring the row to 0, and such rows are removed after the loop.
          rows(0)("ec_quant") = ArrDbl(NTSCDec(rows(0)("ec_quant")) + NTSCDec(dRow("ak_quant")), 3)
          Dim bIntegraSconto As Boolean = False
          ' Because of AndAlso, GetMemDttArti is called only when discount recalculation is
          ' enabled. Discounts are recalculated only if that call returns at least one row.
          If IntegraSconti AndAlso GetMemDttArti(rows(0)("ec_codart").ToString).Rows.Count() > 0 Then
            bIntegraSconto = True
          End If
          SettaCondCommerciali(IntegraPrz, bIntegraSconto, RicalcolaProvv, rows(0), NTSCInt(dttArti.Rows(0)("ar_clascon")), nClscan, True)

          ' The values are restored after the call, so a disabled setting leaves the row as it
          ' was, whatever SettaCondCommerciali changed.
          If Not IntegraPrz Then
            rows(0)("ec_prezvalc") = nPrezVal
            rows(0)("ec_preziva") = nPreziva
            rows(0)("ec_prezzo") = nPrezzo
            rows(0)("ec_prelist") = nProLIst
          End If
          If Not IntegraSconti Then
            rows(0)("ec_scont1") = nScont1
            rows(0)("ec_scont2") = nScont2
            rows(0)("ec_scont3") = nScont3
            rows(0)("ec_scont4") = nScont4
            rows(0)("ec_scont5") = nScont5
            rows(0)("ec_scont6") = nScont6
          End If
          If Not RicalcolaProvv Then
            rows(0)("ec_provv") = nProvv
            rows(0)("ec_provv2") = nProvv2
          End If

          ' Marks the merged row unchanged, so dttEC no longer reports it as modified.
          rows(0).AcceptChanges()

        Else
          ' bAggiunto tells the Catch block to delete this row if an exception occurs before
          ' RecordSalva finishes.
          dttEC.Rows.Add(dttEC.NewRow)
          bAggiunto = True
          With dttEC.Rows(dttEC.Rows.Count - 1)
            .Item("codditt") = "."
            .Item("codditt") = strDittaCorrente
            .Item("ec_codart") = dRow("ak_codart")
            .Item("ec_unmis") = dRow("ak_unmis")
            .Item("ec_colli") = dRow("ak_colli")
            .Item("ec_quant") = dRow("ak_quant")
          End With

          ' RecordSalva validates the new row. If it refuses, the row is deleted and the loop
          ' continues with the next incoming row.
          If Not RecordSalva(dttEC.Rows.Count - 1, False, Nothing) Then
            dttEC.Rows(dttEC.Rows.Count - 1).Delete()
          End If
          ' Reset here so an exception in a later iteration does not delete a row that has already
          ' been validated.
          bAggiunto = False

        End If
      Next

      ' The table is passed ByRef and is emptied only on the success path, so the caller sees it
      ' empty after a complete merge.
      dttAdrg.Clear()

      ' Deletes every row whose quantity ended at exactly 0 after the merges.
      For Each rigaSeTroppo As DataRow In dttEC.Select("ec_quant = 0")
        rigaSeTroppo.Delete()
      Next

      dttEC.AcceptChanges()

      ' Reports completion as an information event, not a return value.
      ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 128705278484531250, "Elaborazione completata")))
      IntegraRighe = True
    Catch ex As Exception
      ' Only a row appended in this iteration and not yet validated is removed.
      If bAggiunto Then
        dttEC.Rows(dttEC.Rows.Count - 1).Delete()
      End If
      ' Depending on GestErrorCallThrow, the error is either rethrown as an NTSException or sent
      ' as an event.
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    Finally
      bInImportKit = False
      dttEC.AcceptChanges()
      dttGBy.Clear()

    End Try
  End Function

#End Region

#Region " Acconti "

  ''' <summary>
  ''' Builds the acconto selection filter from values in the first dttET row: currency, account, VAT
  ''' mode, the field passed as et_commeca and the document date as a short date string. Returns ""
  ''' if any step fails.
  ''' </summary>
  Public Overridable Function GetWhereHltmAcconti() As String
    Try
      GetWhereHltmAcconti = oCldBoll.GetWhereHltmAcconti(strDittaCorrente, bDocEmesso, _
                              NTSCInt(dttET.Rows(0)("et_valuta")), NTSCInt(dttET.Rows(0)("et_conto")), _
                              dttET.Rows(0)("et_scorpo").ToString, NTSCInt(dttET.Rows(0)("et_commeca")), _
                              NTSCDate(dttET.Rows(0)("et_datdoc")).ToShortDateString)
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Uses only the first row of dttAcconti. Returns False if that acconto is already in dttEC, if
  ''' article "D" does not exist, if the source row cannot be read or has been deleted, or if
  ''' RecordSalva refuses the row.
  ''' </summary>
  Public Overridable Function ImportaAcconti(ByRef dttAcconti As DataTable) As Boolean
    Dim bAggiunto As Boolean = False
    Dim nTotPrezzoIvaM As Decimal, nTotPrezzoM As Decimal
    Dim nTotPrezzoCIvaM As Decimal, nPrezzoM As Decimal, nPrezzoCIvaM As Decimal
    Dim nPrezzoIva As Decimal, nTotPrezzoIva As Decimal, nTotPrezzoCIva As Decimal
    Dim nIvaM As Decimal, nTotApag As Decimal, nTotApagV As Decimal, nTotApagM As Decimal
    Dim myd_testm As New DataTable
    Dim nProvv As Decimal, nProvv2 As Decimal
    Dim dttDatiAc As DataTable, nImportoMax As Decimal, nImportoMaxV As Decimal
    Dim ev As NTSEventArgs, sOpzione As String
    Dim TestoRif As String = "", TestoRif2 As String = "", nPos As Integer = 0, sMM_TIPORK As String
    Dim sMM_SERIE As String = "", nMM_NUMDOC As Integer, dMM_DATDOC As Date

    Try

      If dttAcconti.Rows.Count = 0 Then Return True

      Dim dAcc As DataRow = dttAcconti.Rows(0)
      sMM_SERIE = dAcc("tm_serie").ToString
      nMM_NUMDOC = NTSCInt(dAcc("tm_numdoc"))
      dMM_DATDOC = NTSCDate(dAcc("tm_datdoc"))

      ' LeggiOpzioneRifAcc may supply both description lines. The default text below is built only
      ' when the first line comes back blank.
      LeggiOpzioneRifAcc(sMM_SERIE, nMM_NUMDOC, dMM_DATDOC, nTabling, TestoRif, TestoRif2)

      ' Example: et_tipork "A", empty series, number 12 gives "Rif. Fattura acc. 12 del " followed
      ' by the date. Any other type code leaves the middle word empty.
      If TestoRif.Trim = "" Then
        sMM_TIPORK = dttET.Rows(0)("et_tipork").ToString
        If sMM_TIPORK = "A" OrElse sMM_TIPORK = "L" Then
          TestoRif = "Fattura"
        ElseIf sMM_TIPORK = "F" Then
          TestoRif = "Ric. fisc."
        ElseIf sMM_TIPORK = "S" Then
          TestoRif = "Fat/Ric.fisc."
        End If
        If sMM_SERIE.Trim = "" Then
          TestoRif = "Rif. " & TestoRif & " acc. " & nMM_NUMDOC & " del " & dMM_DATDOC
        Else
          TestoRif = "Rif. " & TestoRif & " acc. " & nMM_NUMDOC & "/" & sMM_SERIE & " del " & dMM_DATDOC
        End If
        ' If the text is longer than 40 characters, it is cut before " del ", " del " is appended
        ' again, and the date moves to the second description line ec_desint.
        If Len(TestoRif) > 40 Then
          nPos = InStr(1, TestoRif, " del ")
          TestoRif = Mid(TestoRif, 1, nPos) & " del "
          TestoRif2 = CStr(dMM_DATDOC)
        Else
          TestoRif2 = ""
        End If
      End If

      ' The two residual amounts are net values. CalcolaIva adds VAT using the acconto's first VAT
      ' code to give gross amounts; the second call is passed the acconto's currency.
      nTotPrezzoIvaM = NTSCDec(dAcc("xx_accresiduo"))
      nTotPrezzoCIvaM = NTSCDec(dAcc("xx_accresiduov"))
      nTotPrezzoIva = nTotPrezzoIvaM + oCldBoll.CalcolaIva(nTotPrezzoIvaM, NTSCInt(dAcc("tm_codiva_1")), 2)
      nTotPrezzoCIva = nTotPrezzoCIvaM + oCldBoll.CalcolaIva(nTotPrezzoCIvaM, NTSCInt(dAcc("tm_codiva_1")), NTSCInt(dAcc("tm_valuta")))

      ' An acconto counts as already inserted when a row has the same type, year, series and
      ' number.
      If dttEC.Select("ec_actipo = " & CStrSQL(dAcc("tm_tipork")) & " AND ec_acanno = " & dAcc("tm_anno").ToString & " AND ec_acserie = " & CStrSQL(dAcc("tm_serie")) & " AND ec_acnum = " & dAcc("tm_numdoc").ToString).Length > 0 Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128704591964531250, "Documento di acconto già inserito.")))
        Return False
      End If

      If Not oCldBoll.ValCodiceDb("D", strDittaCorrente, "ARTICO", "S", "", Nothing, "", "", "") Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734887811563839, "Attenzione! non è codificato l'articolo 'D' utilizzato per i riferimenti ai documenti di acconto.")))
        Return False
      End If

      ' Totals are recalculated first, so the balance below reflects the current rows.
      CalcolaTotali()

      ' Balance still due = total − paid − abbuono − et_totomag. The v-suffixed fields hold the
      ' same figures in the document's currency.
      nTotApag = NTSCDec(dttET.Rows(0)("et_totdoc")) - NTSCDec(dttET.Rows(0)("et_pagato")) - NTSCDec(dttET.Rows(0)("et_abbuono")) - NTSCDec(dttET.Rows(0)("et_totomag"))
      nTotApagV = NTSCDec(dttET.Rows(0)("et_totdocv")) - NTSCDec(dttET.Rows(0)("et_pagatov")) - NTSCDec(dttET.Rows(0)("et_abbuonov")) - NTSCDec(dttET.Rows(0)("et_totomagv"))

      'cTR: 26-02-2008
      sOpzione = oApp.Tr(Me, 128704595122656250, "Considerare, del documento di acconto selezionato, solo la parte occorrente per chiudere questo documento?")
      ' The user is asked only when a balance remains and it is smaller than the acconto's gross
      ' amount. On "YES" the acconto is capped to that balance and split back into net and VAT
      ' with Scorporo. In currency, the base gross is scaled by the same ratio: balance 100,
      ' currency gross 200 and base gross 180 give 90.
      If NTSCInt(dttET.Rows(0)("et_valuta")) <> 0 Then
        If nTotApagV <> 0 Then
          If nTotApagV < nTotPrezzoCIva Then
            ev = New NTSEventArgs("MSG_YESNO", sOpzione)
            ThrowRemoteEvent(ev)
            If ev.RetValue = "YES" Then
              nTotPrezzoIva = ArrDbl(nTotApagV * nTotPrezzoIva / nTotPrezzoCIva, oCldBoll.TrovaNdec(0))
              nTotPrezzoCIva = nTotApagV
              oCldBoll.Scorporo(nTotPrezzoCIva, NTSCInt(dttAcconti.Rows(0)("tm_codiva_1")), nTotPrezzoCIvaM, nIvaM, oCldBoll.TrovaNdecSuPrzUn(NTSCInt(dttET.Rows(0)("et_valuta"))))
              oCldBoll.Scorporo(nTotPrezzoIva, NTSCInt(dttAcconti.Rows(0)("tm_codiva_1")), nTotPrezzoIvaM, nIvaM, oCldBoll.TrovaNdecSuPrzUn(0))
            End If
          End If
        End If
      Else
        If nTotApag <> 0 Then
          If nTotApag < nTotPrezzoIva Then
            ev = New NTSEventArgs("MSG_YESNO", sOpzione)
            ThrowRemoteEvent(ev)
            If ev.RetValue = "YES" Then
              nTotPrezzoIva = nTotApag
              oCldBoll.Scorporo(nTotPrezzoIva, NTSCInt(dttAcconti.Rows(0)("tm_codiva_1")), nTotPrezzoIvaM, nIvaM, oCldBoll.TrovaNdecSuPrzUn(0))
            End If
          End If
        End If
      End If
      'fine cTR: 26-02-2008
      If dttET.Rows(0)("et_scorpo").ToString = "S" Then
        nPrezzoM = nTotPrezzoIva
        nPrezzoCIvaM = nTotPrezzoIvaM
        nPrezzoIva = 0
      ElseIf NTSCInt(dttET.Rows(0)("et_valuta")) <> 0 Then
        nPrezzoM = 0
        nPrezzoCIvaM = nTotPrezzoIvaM
        nPrezzoIva = nTotPrezzoCIvaM
      Else
        nPrezzoM = 0
        nPrezzoCIvaM = nTotPrezzoIvaM
        nPrezzoIva = 0
      End If

      With dttAcconti.Rows(0)
        ' Reads the acconto's first row (account, cost centre, commissions and agents) into
        ' myd_testm.
        If Not oCldBoll.GetContropAccontiPrimaRiga(strDittaCorrente, .Item("tm_tipork").ToString, NTSCInt(.Item("tm_anno")), .Item("tm_serie").ToString, NTSCInt(.Item("tm_numdoc")), myd_testm) Then Return False
      End With

      If myd_testm.Rows.Count = 0 Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128704602605624722, "Il documento d'acconto selezionato è stato eliminato. Impossibile continuare.")))
        Return False
      End If

      nProvv = 0 : nProvv2 = 0
      ' Commissions are carried over only when mm_flstat is "N" and bStornaProvvAcconti is set.
      ' Each of the two agents is checked separately against the header's agent.
      If myd_testm.Rows(0)("mm_flstat").ToString = "N" And bStornaProvvAcconti Then
        If NTSCInt(myd_testm.Rows(0)("tm_codagen")) = NTSCInt(dttET.Rows(0)("et_codagen")) Then
          nProvv = NTSCDec(myd_testm.Rows(0)("mm_provv"))
          nImportoMax = ArrDbl(nPrezzoCIvaM * -1 * nProvv / 100, oCldBoll.TrovaNdec(0))
        End If
        If NTSCInt(myd_testm.Rows(0)("tm_codagen2")) = NTSCInt(dttET.Rows(0)("et_codagen2")) Then
          nProvv2 = NTSCDec(myd_testm.Rows(0)("mm_provv2"))
          nImportoMaxV = ArrDbl(nPrezzoCIvaM * -1 * nProvv2 / 100, oCldBoll.TrovaNdec(0))
        End If
      End If

      dttEC.Rows.Add(dttEC.NewRow)
      bAggiunto = True
      With dttEC.Rows(dttEC.Rows.Count - 1)
        .Item("codditt") = "."
        .Item("codditt") = strDittaCorrente
        .Item("ec_codart") = "D"
        .Item("ec_descr") = TestoRif
        .Item("ec_desint") = TestoRif2
        .Item("ec_actipo") = dttAcconti.Rows(0)("tm_tipork")
        .Item("ec_acanno") = dttAcconti.Rows(0)("tm_anno")
        .Item("ec_acserie") = dttAcconti.Rows(0)("tm_serie")
        .Item("ec_acnum") = dttAcconti.Rows(0)("tm_numdoc")
        ' With quantity 1, the negative price equals the row amount, so the row reduces the
        ' document total by the acconto amount.
        .Item("ec_colli") = 1
        .Item("ec_quant") = 1
        .Item("ec_prezvalc") = nPrezzoIva * -1
        .Item("ec_preziva") = nPrezzoM * -1
        .Item("ec_prezzo") = nPrezzoCIvaM * -1
        .Item("ec_scont1") = 0
        .Item("ec_scont2") = 0
        .Item("ec_scont3") = 0
        .Item("ec_scont4") = 0
        .Item("ec_scont5") = 0
        .Item("ec_scont6") = 0
        .Item("ec_scontp") = 0
        .Item("ec_scontv") = 0
        .Item("ec_codiva") = NTSCInt(dttAcconti.Rows(0)("tm_codiva_1"))
        .Item("ec_controp") = myd_testm.Rows(0)("mm_controp")
        .Item("ec_provv") = nProvv
        .Item("ec_provv2") = nProvv2
        .Item("ec_codcfam") = myd_testm.Rows(0)("mm_codcfam")
        .Item("ec_commeca") = myd_testm.Rows(0)("mm_commeca")
        .Item("ec_subcommeca") = myd_testm.Rows(0)("mm_subcommeca")
        .Item("ec_codcena") = myd_testm.Rows(0)("mm_codcena")
      End With

      ' bInIncollaRiga is True only while RecordSalva runs. It is reset on both outcomes and again
      ' in Finally.
      bInIncollaRiga = True
      If Not RecordSalva(dttEC.Rows.Count - 1, False, Nothing) Then
        bInIncollaRiga = False
        dttEC.Rows(dttEC.Rows.Count - 1).Delete()
        Return False
      Else
        bInIncollaRiga = False
      End If

      ' Totals are recalculated again so the header includes the new negative row.
      CalcolaTotali()

      Return True

    Catch ex As Exception
      ' Removes the "D" row if it was appended before the exception. The function then returns the
      ' default False.
      If bAggiunto Then
        dttEC.Rows(dttEC.Rows.Count - 1).Delete()
      End If
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    Finally
      ' Runs on every exit, including the early Returns, so the caller's dttAcconti is always left
      ' empty.
      bInIncollaRiga = False
      dttAcconti.Clear()
      myd_testm.Clear()
    End Try

  End Function

#End Region

 
End Class
