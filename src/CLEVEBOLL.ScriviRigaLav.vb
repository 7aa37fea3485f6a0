' Turns the evasion of a production-order phase into work-centre rows in the in-memory table
' dttLAVCENT, for one line of the document being built. ScriviRigaLav works in two steps. For
' documents that are not for a subcontractor, it first splits the quantity to evade across the
' lavorato rows already recorded against the order phase, which come from
' oCldBoll.GetLavcentFromOrd, and writes one row for each source row it uses. Then, unless that
' step used up the quantity, it writes one more row taken from the phase row itself, with times
' scaled by dRapporto or taken as the whole residual. Rows added are committed with AcceptChanges,
' or removed again if an exception is raised.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports System.Data.SqlClient
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region " Metodi e Function per la gestione dei dati "

#Region " Metodi PRIVATI per la gestione dei DATI"

#Region " Metodi PROTECTED per la gestione dei DATI"
    '------------------------------------------------------------
    Public Overridable Function ScriviRigaLav(ByRef dtrCorpT As DataRow, ByRef dtrAt As DataRow, ByVal lRigaT As Integer, _
                                      ByVal dQuaDaEva As Decimal, ByVal strFlevasDaeva As String, _
                                      ByVal bTuttoIlResiduo As Boolean, _
                                      ByVal dRapporto As Decimal) As Boolean
        '--------------------------------------------------------------------------------
        '   Funzione interna
        '       per scrivere le righe che provengono dall' evasione delle fasi.
        '--------------------------------------------------------------------------------
        ' Passo:
        '   - La riga del padre
        '   - La riga di at
        '   - Il numero di riga del padre
        '   - la quantità ancora da evadere
        '   - flag di evasione 
        '           "C" = Con evasione parziale    "S" = senza evasione parziale
        '   - flag per evadere tutto il residuo

        Dim NoInsRigaTempEvas As Boolean
        ' dCostoUnit and dCostoUnitc are filled only for subcontractor lines when
        ' bRiportaCostiLavOPT is set. They are read from ec_prezzo and ec_prezvalc and written
        ' back to the same parent columns after the phase row is built.
        Dim dCostoUnit As Decimal
        Dim dCostoUnitc As Decimal
        Dim dValoreRigaEstrMagg As Decimal
        Dim dValoreRigaDBMagg As Decimal

        Dim dValoreRigaEstrMaggApp As Decimal
        ' Receives the lavorato rows linked to the order phase; it is cleared in Finally on every
        ' exit.
        Dim dtLavoratoEK As New DataTable
        ' Running remaining quantity: each lavorato row used in the loop subtracts its share, and
        ' in partial mode whatever is left becomes the quantity of the phase-derived row.
        Dim dQuaDaEvaApp As Decimal = 0
        Dim dTempAtteEvaApp As Decimal
        Dim dTempeseEvaApp As Decimal
        Dim dQuaEvaIn As Decimal
        Dim dScartoEvaApp As Decimal
        Dim dPercRappCompEk As Decimal = 0
        Dim sFlevas As String = "C"

        Dim sErrore As String = "", dQuanTemp As Decimal
        ' Row count of dttLAVCENT at entry, so the rollback in Catch deletes only the rows this
        ' call added.
        Dim nRigheIniz As Integer = 0
        ' Becomes True as soon as a row is added and goes back to False only after the final
        ' AcceptChanges, so Catch knows whether there is anything to remove.
        NoInsRigaTempEvas = False

        Try

            dQuaDaEvaApp = dQuaDaEva
            nRigheIniz = dttLAVCENT.Rows.Count

            ' The class field dtrHT points at the parent line only while this call runs; Finally
            ' resets it to Nothing whatever the outcome.
            dtrHT = dtrCorpT
            ' Subcontractor documents skip the lavorato split entirely, so the whole dQuaDaEva
            ' goes to the phase-derived row.
            If Not bTerzista Then
                'lettura del lavorato con chiave anagrafica composta dall' ordine di at
                If Not oCldBoll.GetLavcentFromOrd(strDittaCorrente, _
                            dtrAt("at_tipork").ToString, NTSCInt(dtrAt("at_anno")), _
                            dtrAt("at_serie").ToString, NTSCInt(dtrAt("at_numord")), _
                            NTSCInt(dtrAt("at_riga")), NTSCInt(dtrAt("at_fase")), _
                            dtLavoratoEK) Then

                    ' A failed lookup returns False before any row is added.
                    Return False
                End If

                For Each oRowLav As DataRow In dtLavoratoEK.Rows
                    'ciclo i lavorati con chiave composta dagli originali
                    With oRowLav
                        'Estrazione di QuaEvaIn: 
                        If bTuttoIlResiduo Or (dQuaDaEvaApp >= (NTSCDec(.Item("lce_qtaes")) - NTSCDec(.Item("lce_grqtaeva")))) Then
                            'se va a zero deve essere tutto il resto
                            'caso 1
                            'Estrazione di QuaEvaIn: evaso grezzi = a qta grezza
                            dQuaEvaIn = (NTSCDec(.Item("lce_qtaes")) - NTSCDec(.Item("lce_grqtaeva")))
                            ' With bTuttoIlResiduo the remainder can fall below zero; the loop
                            ' then never stops early, so every lavorato row is taken in full.
                            dQuaDaEvaApp = dQuaDaEvaApp - dQuaEvaIn

                            'evasione scarto tempo attrezzaggio e tempo esecuzione
                            dScartoEvaApp = (NTSCDec(.Item("lce_qtascart")) - NTSCDec(.Item("lce_grqtaevasca")))
                            dTempAtteEvaApp = (NTSCDec(.Item("lce_tempatte")) - NTSCDec(.Item("lce_grtatteva")))
                            ' The set-up time is floored at 0, but in this branch the execution
                            ' time below is used as computed, with no floor.
                            If dTempAtteEvaApp < 0 Then dTempAtteEvaApp = 0

                            dTempeseEvaApp = (NTSCDec(.Item("lce_tempese")) - NTSCDec(.Item("lce_grteseeva")))

                            'calcolo i valori evasi di questo lavorato relativo a tutta la quantità 
                            dValoreRigaDBMagg = ArrDbl(((dTempAtteEvaApp * NTSCDec(.Item("lce_cmacoratt"))) + _
                                        (dTempeseEvaApp * NTSCDec(.Item("lce_cmacora")))), oCldBoll.TrovaNdec(0))
                            dValoreRigaEstrMagg = ArrDbl(((dTempAtteEvaApp * NTSCDec(.Item("lce_pagaoratt"))) + _
                                        (dTempeseEvaApp * NTSCDec(.Item("lce_pagaora")))), oCldBoll.TrovaNdec(0))

                            ' "S" means this source row was used in full, so the new row keeps the
                            ' source's own lce_flevas instead of being forced to "C".
                            sFlevas = "S"

                        Else
                            dQuaEvaIn = dQuaDaEvaApp
                            dQuaDaEvaApp = 0
                            'da qui calcolo la quantità evasa di questo lavorato
                            'e anche i valori relativi
                            'Per cui:
                            'caso 2
                            If (NTSCDec(.Item("lce_qtaes")) - NTSCDec(.Item("lce_grqtaeva"))) <> 0 Then
                                ' Share of the source residual being taken, e.g. 4 / 8 = 0.5;
                                ' scrap and times below are scaled by it, so an execution residual
                                ' of 3 h becomes 1.5 h.
                                dPercRappCompEk = (dQuaEvaIn) / ((NTSCDec(.Item("lce_qtaes")) - NTSCDec(.Item("lce_grqtaeva"))))
                            Else
                                ' A source row with no residual left gets ratio 0, so scrap, times
                                ' and values come out as 0.
                                dPercRappCompEk = 0
                            End If

                            'estraggo le quantità evase
                            dScartoEvaApp = ArrDbl(dPercRappCompEk * (NTSCDec(.Item("lce_qtascart")) - NTSCDec(.Item("lce_grqtaevasca"))), 3)
                            ' Scrap is rounded to 3 decimals, times to 4.
                            dTempAtteEvaApp = ArrDbl(dPercRappCompEk * (NTSCDec(.Item("lce_tempatte")) - NTSCDec(.Item("lce_grtatteva"))), 4)
                            If dTempAtteEvaApp < 0 Then dTempAtteEvaApp = 0
                            dTempeseEvaApp = ArrDbl(dPercRappCompEk * (NTSCDec(.Item("lce_tempese")) - NTSCDec(.Item("lce_grteseeva"))), 4)

                            'e i valori
                            dValoreRigaDBMagg = ArrDbl(((dTempAtteEvaApp * NTSCDec(.Item("lce_cmacoratt"))) + (dTempeseEvaApp * NTSCDec(.Item("lce_cmacora")))), oCldBoll.TrovaNdec(0))
                            dValoreRigaEstrMagg = ArrDbl(((dTempAtteEvaApp * NTSCDec(.Item("lce_pagaoratt"))) + (dTempeseEvaApp * NTSCDec(.Item("lce_pagaora")))), oCldBoll.TrovaNdec(0))
                            sFlevas = "C"
                        End If

                        ' Unless bConsMultiEvasRigheOrdNote is set, a row already present for the
                        ' same order phase and the same source G document line stops the call with
                        ' False. Rows added earlier in this loop are not removed here: Catch rolls
                        ' back only on exceptions, and Finally commits them.
                        If Not bConsMultiEvasRigheOrdNote AndAlso (dttLAVCENT.Select("lce_ortipo = '" & dtrAt("at_tipork").ToString & _
                                    "' AND lce_oranno = " & dtrAt("at_anno").ToString & _
                                    " AND lce_orserie = '" & dtrAt("at_serie").ToString & _
                                    "' AND lce_ornum = " & dtrAt("at_numord").ToString & _
                                    " AND lce_orriga = " & dtrAt("at_riga").ToString & _
                                    " AND lce_orfase = " & dtrAt("at_fase").ToString & _
                                    " AND lce_gtipork = 'G" & _
                                    "' AND lce_ganno = " & .Item("lce_anno").ToString & _
                                    " AND lce_gserie = '" & .Item("lce_serie").ToString & _
                                    "' AND lce_gnumdoc = " & .Item("lce_numdoc").ToString & _
                                    " AND lce_griga = " & .Item("lce_riga").ToString & _
                                    " AND lce_grigaa = " & .Item("lce_rigaa").ToString).Length > 0) Then
                            Return False

                        End If
                    End With

                    'in dPercRappCompEk ho la percentuale della quantità padre eseguita sul figlio
                    dttLAVCENT.Rows.Add(dttLAVCENT.NewRow)
                    ' Set right after the Add so that an exception while filling the row removes
                    ' it again.
                    NoInsRigaTempEvas = True
                    With dttLAVCENT.Rows(dttLAVCENT.Rows.Count - 1)
                        .Item("codditt") = "."  'per fare lo save solo dopo 
                        .Item("codditt") = strDittaCorrente
                        .Item("lce_riga") = lRigaT
                        .Item("lce_codart") = dtrCorpT("ec_codart")
                        .Item("lce_codlavo") = oRowLav("lce_codlavo")
                        ' Quantity is this source row's share. The evasion flag below is forced to
                        ' "C" when only part was taken, and is otherwise copied from the source
                        ' row.
                        .Item("lce_qtaes") = dQuaEvaIn
                        .Item("lce_qtascart") = dScartoEvaApp
                        .Item("lce_tempatte") = dTempAtteEvaApp
                        .Item("lce_tempese") = dTempeseEvaApp
                        ' The executed-time columns get the same figures as the planned-time
                        ' columns.
                        .Item("lce_tempattees") = dTempAtteEvaApp
                        .Item("lce_tempesees") = dTempeseEvaApp
                        'modifica flevas:
                        .Item("lce_flevas") = IIf(sFlevas = "C", "C", oRowLav.Item("lce_flevas")).ToString
                        .Item("lce_codcent") = oRowLav.Item("lce_codcent")
                        .Item("lce_controp") = oRowLav.Item("lce_controp")
                        .Item("lce_codcena") = oRowLav.Item("lce_codcena")
                        .Item("lce_start") = oRowLav.Item("lce_start")
                        .Item("lce_stop") = oRowLav.Item("lce_stop")
                        .Item("lce_cmacora") = oRowLav.Item("lce_cmacora")
                        .Item("lce_pagaora") = oRowLav.Item("lce_pagaora")
                        .Item("lce_cmacoratt") = oRowLav.Item("lce_cmacoratt")
                        .Item("lce_pagaoratt") = oRowLav.Item("lce_pagaoratt")
                        ' Both values were computed above from the source row's own rates;
                        ' lce_valorev is copied unchanged.
                        .Item("lce_valore") = dValoreRigaDBMagg 'viene messo dentro
                        .Item("lce_valmo") = dValoreRigaEstrMagg 'viene messo dentro
                        'MARZO 2005 trasporto valore evasione Z (al momento su Ek è 0)
                        .Item("lce_valorev") = oRowLav.Item("lce_valorev")

                        .Item("lce_commeca") = dtrCorpT("ec_commeca")
                        .Item("lce_subcommeca") = dtrCorpT("ec_subcommeca")
                        .Item("lce_codcfam") = dtrCorpT("ec_codcfam")
                        .Item("lce_note") = oRowLav.Item("lce_note")
                        .Item("lce_flelab") = oRowLav.Item("lce_flelab") 'eventuale flgelabu
                        .Item("lce_flcom") = oRowLav.Item("lce_flcom")

                        .Item("lce_unlav") = oRowLav.Item("lce_unlav")
                        .Item("lce_codcope") = oRowLav.Item("lce_codcope")

                        .Item("lce_ortipo") = oRowLav.Item("lce_ortipo")
                        .Item("lce_oranno") = oRowLav.Item("lce_oranno")
                        .Item("lce_orserie") = oRowLav.Item("lce_orserie")
                        .Item("lce_ornum") = oRowLav.Item("lce_ornum")
                        .Item("lce_orriga") = oRowLav.Item("lce_orriga")
                        .Item("lce_orfase") = oRowLav.Item("lce_orfase")
                        ' The g* columns point back at the source lavorato document with type
                        ' fixed to "G"; these are the fields the duplicate guard above matches on.
                        .Item("lce_gtipork") = "G"
                        .Item("lce_ganno") = oRowLav.Item("lce_anno")
                        .Item("lce_gserie") = oRowLav.Item("lce_serie")
                        .Item("lce_gnumdoc") = oRowLav.Item("lce_numdoc")
                        .Item("lce_griga") = oRowLav.Item("lce_riga")
                        .Item("lce_grigaa") = oRowLav.Item("lce_rigaa")

                    End With

                    'verifica quantità inserita nel temporaneo
                    If (dQuaDaEvaApp <= 0) And Not bTuttoIlResiduo Then
                        ' Once the quantity is used up the remaining lavorato rows are skipped,
                        ' except in all-residual mode.
                        Exit For
                    End If
                Next

                ' Nothing is left for the phase row, so it is not written. With dQuaDaEva = 0 and
                ' not all-residual, this returns True without adding any row.
                If (dQuaDaEvaApp <= 0) And Not bTuttoIlResiduo Then
                    'esco
                    'tutto evaso
                    Return True
                End If
            End If

            With dtrAt

                ' A phase already flagged as fully evaded adds no phase-derived row; any lavorato
                ' rows written above stay.
                If .Item("at_flevas").ToString = "S" Then
                    Return True
                End If

                ' All-residual mode: quantity and times are the phase's planned minus executed
                ' figures, each floored at 0.
                If bTuttoIlResiduo Then
                    'evadere tutto il residuo 

                    dQuaEvaIn = NTSCDec(.Item("at_qtapr")) - NTSCDec(.Item("at_qtaes"))
                    ' Example: planned 100, already evaded 120 gives -20, which becomes 0.
                    If dQuaEvaIn < 0 Then dQuaEvaIn = 0

                    ' When ec_umprz is "S", oCleComm.ConvQuantUM is called between ec_ump and
                    ' ec_unmis with the result in dQuanTemp. On failure any message is raised
                    ' through ThrowRemoteEvent and the call returns False.
                    If dtrCorpT("ec_umprz").ToString = "S" Then
                        'se c'è il check devo convertire la quantità
                        '-------------------------------------------
                        If Not oCleComm.ConvQuantUM(strDittaCorrente, dtrCorpT("ec_codart").ToString, dtrCorpT("ec_ump").ToString, dQuaEvaIn, 0, 0, 0, dtrCorpT("ec_unmis").ToString, dQuanTemp, sErrore, 3, ".", ".", -1D, ".", -1D, ".", ".") Then

                            If sErrore <> "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", sErrore))

                            End If
                            Return False
                        End If
                    End If

                    dTempAtteEvaApp = NTSCDec(.Item("at_tempattpr")) - NTSCDec(.Item("at_tempattees"))
                    If dTempAtteEvaApp < 0 Then dTempAtteEvaApp = 0

                    dTempeseEvaApp = NTSCDec(.Item("at_tempesepr")) - NTSCDec(.Item("at_tempesees"))
                    If dTempeseEvaApp < 0 Then dTempeseEvaApp = 0

                    ' Phase values use the as_ rates from the phase row, rounded as in the
                    ' lavorato loop.
                    dValoreRigaDBMagg = ArrDbl((dTempAtteEvaApp * NTSCDec(.Item("as_cmacoratt")) + _
                            dTempeseEvaApp * NTSCDec(.Item("as_cmacora"))), oCldBoll.TrovaNdec(0))
                    dValoreRigaEstrMagg = ArrDbl((dTempAtteEvaApp * NTSCDec(.Item("as_pagaoratt")) + _
                            dTempeseEvaApp * NTSCDec(.Item("as_pagaora"))), oCldBoll.TrovaNdec(0))

                    dValoreRigaEstrMaggApp = 0
                    dCostoUnitc = 0
                    ' For a subcontractor with bRiportaCostiLavOPT, the parent line's current
                    ' prices are kept so they can be written back after the row is built.
                    If bTerzista Then
                        If bRiportaCostiLavOPT = True Then
                            dCostoUnit = CLN__STD.NTSCDec(dtrCorpT.Item("ec_prezzo"))
                            dCostoUnitc = CLN__STD.NTSCDec(dtrCorpT.Item("ec_prezvalc"))
                        End If
                    End If
                    sFlevas = "S"
                Else
                    'Estrazione di QuaEvaIn
                    dQuaEvaIn = dQuaDaEvaApp
                    ' Partial mode: the quantity is whatever the lavorato loop left, or all of
                    ' dQuaDaEva for a subcontractor; the same unit conversion check applies.
                    If dtrCorpT("ec_umprz").ToString = "S" Then
                        'devo convertire quasempre la quantità
                        '-------------------------------------
                        If Not oCleComm.ConvQuantUM(strDittaCorrente, dtrCorpT("ec_codart").ToString, dtrCorpT("ec_ump").ToString, dQuaEvaIn, 0, 0, 0, dtrCorpT("ec_unmis").ToString, dQuanTemp, sErrore, 3, ".", ".", -1D, ".", -1D, ".", ".") Then

                            If sErrore <> "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", sErrore))

                            End If
                            Return False
                        End If
                    End If

                    'calcolo parziale
                    'per cui:
                    dScartoEvaApp = 0
                    ' Example: set-up planned 4 minus executed 1 leaves 3; with dRapporto 0.25
                    ' this gives 0.75, and with dRapporto 2 it gives 6, capped back to 3. The
                    ' execution time below is only floored at 0, not capped.
                    dTempAtteEvaApp = (NTSCDec(.Item("at_tempattpr")) - NTSCDec(.Item("at_tempattees"))) * dRapporto
                    If dTempAtteEvaApp < 0 Then dTempAtteEvaApp = 0

                    If (dTempAtteEvaApp > (NTSCDec(.Item("at_tempattpr")) - NTSCDec(.Item("at_tempattees")))) Then
                        dTempAtteEvaApp = NTSCDec(.Item("at_tempattpr")) - NTSCDec(.Item("at_tempattees"))
                    End If
                    If dTempAtteEvaApp < 0 Then dTempAtteEvaApp = 0

                    dTempeseEvaApp = (NTSCDec(.Item("at_tempesepr")) - NTSCDec(.Item("at_tempesees"))) * dRapporto
                    If dTempeseEvaApp < 0 Then dTempeseEvaApp = 0
                    dValoreRigaDBMagg = ArrDbl((dTempAtteEvaApp * NTSCDec(.Item("as_cmacoratt")) + _
                            dTempeseEvaApp * NTSCDec(.Item("as_cmacora"))), oCldBoll.TrovaNdec(0))
                    dValoreRigaEstrMagg = ArrDbl((dTempAtteEvaApp * NTSCDec(.Item("as_pagaoratt")) + _
                        dTempeseEvaApp * NTSCDec(.Item("as_pagaora"))), oCldBoll.TrovaNdec(0))

                    dValoreRigaEstrMaggApp = 0
                    dCostoUnitc = 0
                    If bTerzista Then
                        If bRiportaCostiLavOPT = True Then
                            dCostoUnit = CLN__STD.NTSCDec(dtrCorpT.Item("ec_prezzo"))
                            dCostoUnitc = CLN__STD.NTSCDec(dtrCorpT.Item("ec_prezvalc"))
                        End If
                    End If
                    ' In partial mode the evasion flag is whatever the caller passed, "C" or "S".
                    sFlevas = strFlevasDaeva

                End If

            End With


            ' Guard for the phase-derived row: it matches an earlier row of the same order phase
            ' whose lce_gnumdoc is 0. Loop rows do not match, because they carry the source
            ' document number instead.
            If Not bConsMultiEvasRigheOrdNote AndAlso (dttLAVCENT.Select("lce_ortipo = '" & dtrAt("at_tipork").ToString & _
                                "' AND lce_oranno = " & dtrAt("at_anno").ToString & _
                                " AND lce_orserie = '" & dtrAt("at_serie").ToString & _
                                "' AND lce_ornum = " & dtrAt("at_numord").ToString & _
                                " AND lce_orriga = " & dtrAt("at_riga").ToString & _
                                " AND lce_orfase = " & dtrAt("at_fase").ToString & _
                                " AND lce_gnumdoc = 0").Length > 0) Then
                Return False

            End If

            ' From here the new row is the last one in dttLAVCENT and is filled through that
            ' index.
            dttLAVCENT.Rows.Add(dttLAVCENT.NewRow)
            NoInsRigaTempEvas = True

            With dttLAVCENT.Rows(dttLAVCENT.Rows.Count - 1)
                .Item("codditt") = "."  'per fare lo save solo dopo 
                .Item("codditt") = strDittaCorrente

                .Item("lce_riga") = lRigaT
                .Item("lce_codart") = dtrCorpT("ec_codart")
                .Item("lce_codlavo") = dtrAt.Item("at_codlavo")
                .Item("lce_tempatte") = dTempAtteEvaApp
                .Item("lce_tempese") = dTempeseEvaApp
                .Item("lce_tempattees") = dTempAtteEvaApp
                .Item("lce_tempesees") = dTempeseEvaApp
                .Item("lce_flevas") = sFlevas
                .Item("lce_codcent") = NTSCInt(dtrAt.Item("as_codcent"))
                ' Both the evaded quantity and lce_qtadisimp get the same figure; scrap is always
                ' 0 on the phase-derived row.
                .Item("lce_qtaes") = dQuaEvaIn
                .Item("lce_qtascart") = 0
                .Item("lce_qtadisimp") = dQuaEvaIn

                ' Writes back the prices captured earlier, so the parent line's ec_prezvalc and
                ' ec_prezzo end up with those values.
                If bTerzista And bRiportaCostiLavOPT = True Then
                    dtrCorpT("ec_prezvalc") = dCostoUnitc
                    dtrCorpT("ec_prezzo") = dCostoUnit
                End If

                ' With no work centre (as_codcent 0) every rate, value, contropartita and
                ' lce_codcena is zeroed, whatever was computed above.
                If NTSCInt(dtrAt.Item("as_codcent")) = 0 Then
                    .Item("lce_cmacora") = 0
                    .Item("lce_pagaora") = 0
                    .Item("lce_cmacoratt") = 0
                    .Item("lce_pagaoratt") = 0
                    .Item("lce_valore") = 0
                    .Item("lce_valmo") = 0
                    .Item("lce_controp") = 0
                    .Item("lce_codcena") = 0
                Else
                    .Item("lce_cmacora") = dtrAt.Item("as_cmacora")
                    .Item("lce_pagaora") = dtrAt.Item("as_pagaora")
                    .Item("lce_cmacoratt") = dtrAt.Item("as_cmacoratt")
                    .Item("lce_pagaoratt") = dtrAt.Item("as_pagaoratt")
                    .Item("lce_valore") = dValoreRigaDBMagg
                    .Item("lce_valmo") = dValoreRigaEstrMagg
                    .Item("lce_controp") = dtrAt.Item("as_controp")
                    .Item("lce_codcena") = dtrAt.Item("as_codcena")

                End If

                ' dValoreRigaEstrMaggApp is set to 0 in both branches, so lce_valorev is 0 on this
                ' row.
                .Item("lce_valorev") = dValoreRigaEstrMaggApp

                .Item("lce_commeca") = dtrCorpT("ec_commeca")
                .Item("lce_subcommeca") = dtrCorpT("ec_subcommeca")
                .Item("lce_codcfam") = dtrCorpT("ec_codcfam")
                .Item("lce_note") = dtrAt.Item("at_note")

                ' Order-phase key columns; these are what both duplicate guards match on.
                .Item("lce_ortipo") = dtrAt.Item("at_tipork")
                .Item("lce_oranno") = dtrAt.Item("at_anno")
                .Item("lce_orserie") = dtrAt.Item("at_serie")
                .Item("lce_ornum") = dtrAt.Item("at_numord")
                .Item("lce_orriga") = dtrAt.Item("at_riga")
                .Item("lce_orfase") = dtrAt.Item("at_fase")

            End With
            ' Commits the added rows; a later call's rollback starts from its own nRigheIniz and
            ' cannot remove them.
            dttLAVCENT.AcceptChanges()
            NoInsRigaTempEvas = False
            Return True
        Catch ex As Exception
            ' Rows still in the Added state are removed outright by Delete. The AcceptChanges in
            ' Finally then commits what remains.
            If NoInsRigaTempEvas Then
                ' Walks back from the last row down to the count at entry, so deleting rows does
                ' not shift the indices still to be visited.
                For i As Integer = dttLAVCENT.Rows.Count - 1 To nRigheIniz Step -1
                    dttLAVCENT.Rows(i).Delete()
                Next
            End If
            ' GestErrorCallThrow decides whether the error is rethrown as NTSException or raised
            ' as a remote event with False returned.
            If GestErrorCallThrow() Then
                Throw (New NTSException(GestError(ex, Me, , oApp.InfoError)))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
                Return False
            End If

        Finally
            ' Runs on every exit, including the early Return False and Return True paths. Its
            ' AcceptChanges commits any rows added before such an early return.
            dtrHT = Nothing
            dtLavoratoEK.Clear()
            dttLAVCENT.AcceptChanges()
        End Try

        Return False

    End Function
#End Region


#End Region

#End Region


#Region " Eventi "


#End Region

End Class
