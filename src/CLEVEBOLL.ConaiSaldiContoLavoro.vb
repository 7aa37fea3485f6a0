' Builds the CONAI contribution rows and the subcontracting balance lists that the zoom shows for
' one line of a delivery document. ScriviRigheConai checks that the line's article uses "P" CONAI
' management and reads its component articles. It then calls ScriviRigaConai once per component,
' and each call prices the component, picks its percentage and appends one row to dttMOVCONA.
' CreaSalClPerZoom and CreaSalCPPerZoom first check the line's warehouse, causal and phase flags.
' They then load balance rows, add display columns and fill them from each row's originating
' document. Every method reads the document header from dttET.Rows(0) and company code
' strDittaCorrente. When GestErrorCallThrow is false an error only raises a remote event, and the
' function returns False, the default Boolean value.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLDVEBOLL
Imports System.Data.OleDb.OleDbCommand
Imports System.Data.OleDb.OleDbDataAdapter
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Partial Public Class CLEVEBOLL
  Inherits CLEMGDOCU

#Region "Proprieta' della Classe"

#End Region

#Region " Partial 4: Particolarita a livello di riga carichi di produzione"

  ''' <summary>
  ''' Returns True both when there is nothing to write and when every component row was written;
  ''' False means a component lookup or row write failed.
  ''' </summary>
  Public Overridable Function ScriviRigheConai(ByRef dtrEC As DataRow) As Boolean

    Dim dttTmp As New DataTable
    Dim nContaRdm As Integer = 0

    Try
      ' Any management type other than "P" skips CONAI entirely and counts as success. The article
      ' must be in the memory table, since Rows(0) is read directly.
      If GetMemDttArti(dtrEC("ec_codart").ToString).Rows(0)("ar_gescon").ToString <> "P" Then
        Return True
      End If

      'Estraggo i componenti 'S' da CONAI
      If oCldBoll.GetArticoFigliconai(strDittaCorrente _
        , dtrEC("ec_codart").ToString _
        , dttTmp) = False Then
        ' A failing data-layer lookup stops the save path with False.
        Return False
      End If

      If dttTmp.Rows.Count = 0 Then
        ' A "P" article without components is only reported to the user and still returns True, so
        ' the document is not blocked.
        ThrowRemoteEvent(New NTSEventArgs("", _
                    oApp.Tr(Me, 128680368700972454, "Per l'articolo '|" & dtrEC("ec_codart").ToString & _
                    "|' non sono stati trovati articoli componenti CONAI, pur possedendo una gestione CONAI di tipo 'Prima cessione'.")))
        Return True
      End If

      ' Stays True only while the component loop runs, because the Finally block sets it back to
      ' False on every exit, early returns included.
      bInImportConai = True
      For nContaRdm = 0 To dttTmp.Rows.Count - 1
        ' The first failing component stops the loop, and rows already appended for earlier
        ' components stay in dttMOVCONA.
        If ScriviRigaConai(dttTmp.Rows(nContaRdm), dtrEC) = False Then
          Return False
        End If
      Next
      dttTmp.Clear()
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
      End If
    Finally
      bInImportConai = False
    End Try

  End Function

  ''' <summary>
  ''' dtrCona is one component row (ak_* fields) and dtrPadre is the document line (ec_* fields).
  ''' Exactly one dttMOVCONA row is appended on success and none on error.
  ''' </summary>
  Public Overridable Function ScriviRigaConai(ByRef dtrCona As DataRow _
              , ByRef dtrPadre As DataRow) As Boolean


    Dim dRiferimento As Decimal
    Dim nPrezzo As Decimal = 0
    Dim dServizio As Decimal = 0

    Dim dttAna1, dttAna2 As New DataTable

    Dim dPercForfScon As Decimal = 0
    Dim dtrNuova As DataRow = Nothing

    Try


      'Setto unna proprietà della classe perchè sarà la classe di esposizione 'interna' che 'sfora' in una proprietà di 
      'classe di business.
      SettaCondCommerciali_IstanziaNTSCondCommerciali()

      ' Asks CercaCondCommerciali to compute the price as well as load the conditions, so
      ' OutputPrezzo is filled when it returns.
      oCondCommerciali.bCalcolaPrezzo = True
      With oCondCommerciali
        'Input
        .Input.strDitta = strDittaCorrente
        ' Looks up the component's price in the configured CONAI contribution list, valued at the
        ' document date, with promotions included and quantity zero.
        .Input.strCodart = dtrCona("ak_codfigli").ToString
        .Input.nListino = nConaiListinoContributo
        .Input.strTipoval = "P"
        .Input.bConspromo = True
        .Input.dtDatdoc = NTSCDate(dttET.Rows(0)("et_datdoc"))
        .Input.dQuant = 0

        'qest funzione carica le condizioni commerciali e calcola anchr il prezzo
        'consp.bimpprz

        oCleComm.CercaCondCommerciali(oCondCommerciali)
        nPrezzo = oCondCommerciali.OutputPrezzo.dPrezzo

        ' dServizio is filled only for a document with a non-zero currency, converted with the
        ' header's currency, date and exchange rate. Otherwise it stays 0 and mma_prezval is
        ' written as 0.
        If NTSCInt(dttET.Rows(0)("et_valuta")) <> 0 Then
          dServizio = oCldDocu.ConvImpEur(True, nPrezzo, NTSCInt(dttET.Rows(0)("et_valuta")), NTSCDate(dttET.Rows(0)("et_datdoc")), NTSCDec(dttET.Rows(0)("et_cambio")))
        End If

      End With

      ' Loads the component's article record. Later steps read dttAna1.Rows(0), so the component
      ' code must exist in ARTICO.
      oCldBoll.ValCodiceDb(dtrCona("ak_codfigli").ToString _
                        , strDittaCorrente _
                        , "ARTICO" _
                        , "S" _
                        , "" _
                        , dttAna1 _
                        , "" _
                        , "" _
                        , "")

      'Ok prezzo ora percentuale di sconto:
      dPercForfScon = NTSCDec(dttEt_conto.Rows(0)("an_perescon"))

      ' The default percentage comes from the customer account (an_perescon). A record for the
      ' article's subgroup overrides it.
      dttAna2.Clear()
      ' Example: the account gives 20 and GetAnaCona returns a record with 50 for this customer
      ' and subgroup, so 50 is used. With subgroup 0, or with no record found, 20 stays.
      If NTSCInt(dttAna1.Rows(0)("ar_sotgru")) > 0 Then
        'Verifico il modificatore %
        oCldBoll.GetAnaCona(strDittaCorrente, NTSCInt(dttET.Rows(0)("et_conto")), NTSCInt(dttAna1.Rows(0)("ar_sotgru")), dttAna2)
        If dttAna2.Rows.Count > 0 Then
          dPercForfScon = NTSCDec(dttAna2.Rows(0)("acn_perescon"))
        End If
        dttAna2.Clear()
      End If

      ' The row is added before it is filled, so the Catch block can remove it through dtrNuova if
      ' any assignment fails.
      dtrNuova = dttMOVCONA.NewRow
      dttMOVCONA.Rows.Add(dtrNuova)
      With dttMOVCONA.Rows(dttMOVCONA.Rows.Count - 1)
        .Item("codditt") = strDittaCorrente
        'riferimento al documento
        .Item("mma_tipork") = dttET.Rows(0)("et_tipork")
        .Item("mma_anno") = dttET.Rows(0)("et_anno")
        .Item("mma_serie") = dttET.Rows(0)("et_serie")
        .Item("mma_numdoc") = dttET.Rows(0)("et_numdoc")
        ' mma_riga ties the CONAI row to the parent document line, and mma_rigaa ties it to the
        ' component's own row.
        .Item("mma_riga") = dtrPadre("ec_riga") 'riferimento alla cmpo corrente
        .Item("mma_rigaa") = dtrCona("ak_riga")  'riga del cmp conai
        'Riferimento articolo conai
        .Item("mma_codart") = dtrCona("ak_codfigli").ToString
        ' Component quantity per parent unit times the parent line quantity, passed to ArrDbl with
        ' 3. Example: 0.125 per unit on a line of 8 gives 1.
        .Item("mma_quant") = ArrDbl(NTSCDec(dtrCona("ak_quant")) * NTSCDec(dtrPadre("ec_quant")), 3) 'Activity->ElCldVEBOLL.dTotqta
        .Item("mma_prezzo") = nPrezzo
        .Item("mma_prezval") = dServizio
        .Item("mma_perescon") = dPercForfScon 'Percentuale di AZZERAMENTO CONAI
        .Item("mma_note") = DBNull.Value
        '============================
        'Passo le informazioni per la GESDOCU
        .Item("mma_perqta") = dttAna1.Rows(0)("ar_perqta")
        .Item("mma_composiz") = dtrCona("ak_composiz")
        ' xx_codart receives the article description, not the code, for display in the document.
        .Item("xx_codart") = dttAna1.Rows(0)("ar_descr").ToString
        .Item("xx_unmis") = dttAna1.Rows(0)("ar_unmis").ToString

      End With

      dttAna1.Clear()
      Return True
    Catch ex As Exception
      ' Deleting a row still in Added state removes it from the table, so a failed component
      ' leaves no partial row behind.
      If Not dtrNuova Is Nothing Then dtrNuova.Delete()
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
      End If
    Finally
      ' Runs on success and on failure alike, marking every dttMOVCONA row Unchanged. Row states
      ' therefore cannot later tell newly written CONAI rows apart.
      dttMOVCONA.AcceptChanges()
    End Try
  End Function


  ''' <summary>
  ''' Fills dttMcla with the open subcontracting balances for the line's article. nMagaz returns the
  ''' warehouse actually used, which starts as the line's own warehouse.
  ''' </summary>
  Public Overridable Function CreaSalClPerZoom(ByRef dtrEc As DataRow, ByRef dttMcla As DataTable, ByRef nMagaz As Integer) As Boolean

    Dim dttTmp As New DataTable
    Dim bFaseAltrui As Boolean = False
    Dim bFasito As Boolean = False
    Dim drEcPadri() As DataRow = Nothing
    Dim drRigaTmp As DataRow

    Try
      bFaseAltrui = False
      'inizialmente prendo il magazzino dell'articolo padre
      nMagaz = NTSCInt(dtrEc("ec_magaz"))
      ' "C" or "X" on the source warehouse marks the goods as belonging to others.
      If dtrEc("xxo_flclavo").ToString = "C" Or dtrEc("xxo_flclavo").ToString = "X" Then ' "X" ver 1.0.117
        'clavorazioni attesa?/terzismo a locazione (?)
        bFaseAltrui = True
      End If

      'considero anche l'eventuale magazzino doc esterno:
      If NTSCInt(dtrEc("ec_magaz2")) <> 0 Then
        'il mag destino non è squalificante x le clavo ma è diverso da quello sorgente?
        If dtrEc("xxo_flclavo2").ToString = "C" Or dtrEc("xxo_flclavo2").ToString = "F" Or dtrEc("xxo_flclavo2").ToString = "X" Then ' "X" ver 1.0.117
          'atteso da clavorazione?
          If dtrEc("xxo_flclavo2").ToString = "C" Or dtrEc("xxo_flclavo2").ToString = "X" Then  ' "X" ver 1.0.117
            'si devo usare il mag esterno
            bFaseAltrui = True
          Else
            'no fornitore esterno , lo escludo in ogni caso, squalificandolo, cioè forzo x escluderlo anche se internamente
            'risulti altrui. In tutta sosstanza x il carico di produzione escludo la mercea affidata ai terzisti (?)
            bFaseAltrui = False
          End If
          ' Only inside the C/F/X branch does xxo_esist2 = -1 switch to the destination warehouse.
          ' Example: flclavo "C", magaz2 5, flclavo2 "F", esist2 -1 gives bFaseAltrui False and
          ' nMagaz 5, because "F" overrides the source flag.
          If NTSCInt(dtrEc("xxo_esist2")) = -1 Then
            'la merce è, internamente, altrui: carico, in questo caso, il saldo dei lavorati in conto/lavoro dal magazzino destino
            nMagaz = NTSCInt(dtrEc("ec_magaz2"))
          End If
        End If
      End If


      ' Phase-managed articles are refused when the goods belong to others.
      If NTSCInt(dtrEc("ec_fase")) <> 0 And bFaseAltrui = True Then
        'non gestisco a fase + clavorazioni ...
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128798556640804000, "Impossibile attivare questa funzione per articoli gestiti a fase, in magazzini di tipo merce altrui.")))
        Return False
      End If

      ' For "U" lines, when bAttribRifCLavAttSuScarProdArtFasi is off, the parent line is looked
      ' up in dttEC through its ec_pr* reference. A phase-managed parent blocks the function the
      ' same way.
      If Not bAttribRifCLavAttSuScarProdArtFasi And NTSCStr(dtrEc("ec_tipork")) = "U" Then
        drEcPadri = dttEC.Select("ec_tipork = " & CStrSQL(dtrEc("ec_prtipo")) & " AND ec_anno = " & NTSCInt(dtrEc("ec_pranno")).ToString & " AND ec_serie = " & CStrSQL(dtrEc("ec_prserie")) & " AND ec_numdoc = " & NTSCInt(dtrEc("ec_prnum")).ToString & " AND ec_riga = " & NTSCInt(dtrEc("ec_prriga")).ToString)
        If drEcPadri.Length > 0 Then
          If NTSCInt(drEcPadri(0)("ec_fase")) <> 0 And bFaseAltrui = True Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129077028827900390, "Impossibile attivare questa funzione quando l'articolo padre è gestiti a fase, in magazzini di tipo merce altrui (conto/lavoro attivo).")))
            Return False
          End If
        End If
      End If

      ' Loads the article only to read ar_gescomm. dttTmp is reused below for the per-row lookups.
      oCldBoll.ValCodiceDb(NTSCStr(dtrEc("ec_codart")) _
                               , strDittaCorrente _
                               , "ARTICO" _
                               , "S" _
                               , "" _
                               , dttTmp _
                               , "" _
                               , "" _
                               , "")

      ' The job-order code is passed only for articles with ar_gescomm "S" and is 0 otherwise.
      ' bTMclav and lTmNumIT are class fields shared with ApriSaldiClav.
      If ApriSaldiClav(dttET.Rows(0) _
        , NTSCStr(dtrEc("ec_codart")) _
        , NTSCInt(dtrEc("ec_fase")) _
        , nMagaz _
        , dttMcla _
        , NTSCInt(IIf(NTSCStr(dttTmp.Rows(0)("ar_gescomm")) = "S", NTSCInt(dtrEc("ec_commeca")), 0)) _
        , bTMclav, lTmNumIT) = False Then
        Return False
      End If

      ' ApriSaldiClav must return a table without these columns, since Columns.Add throws on a
      ' duplicate name.
      dttMcla.Columns.Add("xx_riferim", GetType(String))
      dttMcla.Columns.Add("xx_annpar", GetType(Integer))
      dttMcla.Columns.Add("xx_alfpar", GetType(String))
      dttMcla.Columns.Add("xx_numpar", GetType(Integer))
      dttMcla.Columns.Add("xx_datpar", GetType(Date))
      dttMcla.Columns.Add("xx_prznet", GetType(Decimal))
      dttMcla.Columns.Add("mm_commeca", GetType(Integer))
      dttMcla.Columns.Add("xx_commeca", GetType(String))
      dttMcla.Columns.Add("mm_subcommeca", GetType(String))
      dttMcla.Columns.Add("xx_lottox", GetType(String))
      dttMcla.Columns.Add("xx_conto", GetType(Integer))
      dttMcla.Columns.Add("xx_desconto", GetType(String))
      dttMcla.Columns.Add("mm_descr", GetType(String))
      dttMcla.Columns.Add("mm_desint", GetType(String))
      dttMcla.Columns.Add("mm_note", GetType(String))
      ' The loaded table must contain Saldo and Datdoc columns. They are renamed to the xx_ names
      ' the zoom uses.
      dttMcla.Columns("Saldo").ColumnName = "xx_saldo"
      dttMcla.Columns("Datdoc").ColumnName = "xx_datdoc"

      For Each drRigaTmp In dttMcla.Rows

        ' Reads the originating subcontracting document for this balance row by its full key
        ' including the line number. Rows with no match keep these columns empty.
        oCldBoll.ClavGetTmDatdoc(strDittaCorrente, drRigaTmp("mm_cltipo").ToString, NTSCInt(drRigaTmp("mm_clanno")), drRigaTmp("mm_clserie").ToString, NTSCInt(drRigaTmp("mm_clnum")), NTSCInt(drRigaTmp("mm_clriga")), dttTmp)

        If dttTmp.Rows.Count > 0 Then
          drRigaTmp("mm_commeca") = dttTmp.Rows(0)("mm_commeca")
          drRigaTmp("xx_commeca") = dttTmp.Rows(0)("xx_commeca")
          drRigaTmp("mm_subcommeca") = dttTmp.Rows(0)("mm_subcommeca")
          drRigaTmp("xx_lottox") = dttTmp.Rows(0)("xx_lottox")
          drRigaTmp("xx_riferim") = dttTmp.Rows(0)("tm_riferim")
          drRigaTmp("xx_annpar") = dttTmp.Rows(0)("tm_annpar")
          drRigaTmp("xx_alfpar") = dttTmp.Rows(0)("tm_alfpar")
          drRigaTmp("xx_numpar") = dttTmp.Rows(0)("tm_numpar")
          drRigaTmp("xx_datpar") = dttTmp.Rows(0)("tm_datpar")
          drRigaTmp("xx_conto") = dttTmp.Rows(0)("tm_conto")
          drRigaTmp("xx_desconto") = dttTmp.Rows(0)("xx_desconto")
          drRigaTmp("mm_descr") = dttTmp.Rows(0)("mm_descr")
          drRigaTmp("mm_desint") = dttTmp.Rows(0)("mm_desint")
          drRigaTmp("mm_note") = dttTmp.Rows(0)("mm_note")
        End If
        ' Cleared every pass so a row never inherits the previous row's lookup result.
        dttTmp.Clear()

        ' The net price is always set, even when the document lookup above found nothing.
        drRigaTmp("xx_prznet") = oCldBoll.GetPrezzoNetto(strDittaCorrente, drRigaTmp("mm_cltipo").ToString, NTSCInt(drRigaTmp("mm_clanno")), drRigaTmp("mm_clserie").ToString, NTSCInt(drRigaTmp("mm_clnum")), NTSCInt(drRigaTmp("mm_clriga")))

      Next

      ' The filled values are accepted so they do not show up as pending edits on the zoom table.
      dttMcla.AcceptChanges()
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
      End If
    Finally
      dttTmp.Clear()
    End Try

  End Function

  ''' <summary>
  ''' Serves production loads in active subcontracting. Only the line's own warehouse is used:
  ''' unlike CreaSalClPerZoom, there is no destination-warehouse or "X" handling.
  ''' </summary>
  Public Overridable Function CreaSalCPPerZoom(ByRef dtrEc As DataRow, ByRef dttMcla As DataTable, ByRef nMagaz As Integer) As Boolean

    Dim dttTmp As New DataTable
    Try

      ' The three checks run in order and the first failure returns False with its message:
      ' warehouse "C", causal "E", and no phase.
      If dtrEc("xxo_flclavo").ToString <> "C" Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128699410970468750, "Il magazzino deve essere di tipo 'Merce altrui' per selezionare carichi di produzione (conto lavoro attivo).")))
        Return False
      End If

      If dtrEc("xxo_tipcaum").ToString <> "E" Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128699411727031250, "La causale di magazzino deve essere di tipo 'E' (Reso lavorato con trasf. su conto lavoro attivo) per selezionare carichi di produzione.")))
        Return False
      End If

      If NTSCInt(dtrEc("ec_fase")) <> 0 Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128699412109375000, "Impossibile attivare questa funzione per articoli gestiti a fase.")))
        Return False
      End If

      nMagaz = NTSCInt(dtrEc("ec_magaz"))
      'Carico le storiche di tutti gli articoli dello stesso codice
      If ApriSaldiClavProd(dttET.Rows(0) _
                           , NTSCStr(dtrEc("ec_codart")) _
                           , NTSCInt(dtrEc("ec_fase")) _
                           , NTSCInt(dtrEc("ec_magaz")) _
                           , dttMcla) = False Then
        Return False
      End If

      dttMcla.Columns.Add("xx_riferim", GetType(String))
      dttMcla.Columns.Add("xx_annpar", GetType(Integer))
      dttMcla.Columns.Add("xx_alfpar", GetType(String))
      dttMcla.Columns.Add("xx_numpar", GetType(Integer))
      dttMcla.Columns.Add("xx_datpar", GetType(Date))
      dttMcla.Columns.Add("xx_prznet", GetType(Decimal))
      dttMcla.Columns.Add("mm_commeca", GetType(Integer))
      dttMcla.Columns.Add("xx_commeca", GetType(String))
      dttMcla.Columns.Add("mm_subcommeca", GetType(String))
      dttMcla.Columns.Add("xx_lottox", GetType(String))
      dttMcla.Columns("Saldo").ColumnName = "xx_saldo"
      dttMcla.Columns("Datdoc").ColumnName = "xx_datdoc"

      For Each drRigaTmp As DataRow In dttMcla.Rows
        ' This lookup takes no line number, so it reads the document header only. Per-line
        ' job-order and lot data come later from ClavGetDatiRiga.
        oCldBoll.ClavGetTmDatdoc(strDittaCorrente, drRigaTmp("mm_cltipo").ToString, NTSCInt(drRigaTmp("mm_clanno")), drRigaTmp("mm_clserie").ToString, NTSCInt(drRigaTmp("mm_clnum")), dttTmp)


        If dttTmp.Rows.Count > 0 Then
          drRigaTmp("xx_riferim") = dttTmp.Rows(0)("tm_riferim")
          drRigaTmp("xx_annpar") = dttTmp.Rows(0)("tm_annpar")
          drRigaTmp("xx_alfpar") = dttTmp.Rows(0)("tm_alfpar")
          drRigaTmp("xx_numpar") = dttTmp.Rows(0)("tm_numpar")
          drRigaTmp("xx_datpar") = dttTmp.Rows(0)("tm_datpar")
        End If

        dttTmp.Clear()

        drRigaTmp("xx_prznet") = oCldBoll.GetPrezzoNetto(strDittaCorrente, drRigaTmp("mm_cltipo").ToString, NTSCInt(drRigaTmp("mm_clanno")), drRigaTmp("mm_clserie").ToString, NTSCInt(drRigaTmp("mm_clnum")), NTSCInt(drRigaTmp("mm_clriga")))

        ' The job-order and lot columns are filled only when ClavGetDatiRiga returns True. dttTmp
        ' is cleared again so the next row starts empty.
        If oCldBoll.ClavGetDatiRiga(strDittaCorrente, drRigaTmp("mm_cltipo").ToString, NTSCInt(drRigaTmp("mm_clanno")), drRigaTmp("mm_clserie").ToString, NTSCInt(drRigaTmp("mm_clnum")), NTSCInt(drRigaTmp("mm_clriga")), dttTmp) = True Then
          drRigaTmp("mm_commeca") = dttTmp.Rows(0)("mm_commeca")
          drRigaTmp("xx_commeca") = dttTmp.Rows(0)("xx_commeca")
          drRigaTmp("mm_subcommeca") = dttTmp.Rows(0)("mm_subcommeca")
          drRigaTmp("xx_lottox") = dttTmp.Rows(0)("xx_lottox")
        End If
        dttTmp.Clear()

      Next

      ' Accepted for the same reason as in CreaSalClPerZoom.
      dttMcla.AcceptChanges()

      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
      End If
    Finally
      dttTmp.Clear()
    End Try

  End Function

#End Region

End Class
