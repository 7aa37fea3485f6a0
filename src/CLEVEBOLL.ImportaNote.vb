' Imports the notes listed in dttNote into the current document, whose header is the single row of
' dttET and whose rows are in dttEC. The first note handled while dttEC is still empty overwrites
' most header fields. Each later note is instead compared field by field with the header, and the
' user decides through MSG_YESNO remote events whether to keep it; CIG, CUP or P.A. reference
' mismatches skip a note outright. For each accepted note, GetMovprb loads its lines into dttNaz
' and dttCMI, and ScriviRigaNota appends them to dttEC, using work-phase values computed once per
' call. Locks on the notes are checked before any change and added after the import, and the
' Finally block accepts changes and empties dttNote on every path.
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU


    ''' <summary>
    ''' Importa nel documento corrente le note di prelievo indicate: la prima nota imposta i dati di testata,
    ''' per le successive vengono segnalati i dati di testata che differiscono dal documento corrente.
    ''' </summary>
    Public Overridable Function ImportaNote(ByRef dttNote As DataTable) As Boolean

        Dim dttMsg As New DataTable
        Dim dttNaz As New DataTable
        Dim dttCMI As New DataTable
        Dim sErr As String = ""
        Dim sMsg As String = ""
        Dim i As Integer = 0
        Dim drNote() As DataRow = Nothing
        Dim drPrelav() As DataRow = Nothing
        Dim miNumPrelav As Integer = -1
        Dim bScaricoLavoraz As Boolean = False
        Dim bRepartoEvadibile As Boolean = False
        Dim lGesfasiInRow As Integer = 0
        Dim bCalcLavInRow As Boolean = False
        Dim durDiv As Date = Nothing
        Dim sLockMessage As String = ""
        Dim bRaiseRiferimentiChiamata As Boolean = False
        Try

            Me.bKitDaOrdini = False

            'Gestione autoimpostazione 1° riga
            If CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_conto")) = 0 And dttNote.Rows.Count > 1 Then
                For i = 1 To dttNote.Rows.Count - 1
                    If CLN__STD.NTSCInt(dttNote.Rows(i - 1).Item("tm_conto")) <> _
                        CLN__STD.NTSCInt(dttNote.Rows(i).Item("tm_conto")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", _
                        Me.oApp.Tr(Me, 129584719128984375, "Gli ordini selezionati non sono intestati tutti allo stesso cliente/fornitore. Operazione interrotta.")))
                        Return False
                    End If
                Next i
            End If
            If CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_conto")) = 0 And dttNote.Rows.Count > 0 Then
                'Autoimpostazione 1° riga
                Me.dttET.Rows(0).Item("et_conto") = CLN__STD.NTSCInt(dttNote.Rows(0).Item("tm_conto"))
                Me.dttET.Rows(0).Item("et_tipobf") = CLN__STD.NTSCInt(dttNote.Rows(0).Item("tm_tipobf"))
                If OkTestata() = False Then
                    Return False
                End If
            End If
            'Ciclo di controllo se sto valutando un documento già in modifica.
            Dim drEvading As DataRow
            Dim drEvadingArray() As DataRow
            Dim iIdx As Integer
            For Each drEvading In dttNote.Rows()
                DocumentLockCheck(drEvading.Item("tm_tipork").ToString, CLN__STD.NTSCInt(drEvading.Item("tm_anno")), drEvading.Item("tm_serie").ToString, CLN__STD.NTSCInt(drEvading.Item("tm_numdoc")), 0, sLockMessage)
                If sLockMessage.Trim <> "" Then
                    If Me.nControllaConcorrenzaOggetti = -1 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", sLockMessage & vbNewLine & _
                            Me.oApp.Tr(Me, 129179706622578125, "Potrebbe non essere possibile salvare il documento in apertura se il primo operatore apporterà delle modifiche." & vbNewLine & _
                                                               "Diversamente se modifichiamo il documento sarà il primo operatore a perdere il lavoro svolto.")))
                    End If
                    If nControllaConcorrenzaOggetti = 1 Then
                        bDocumentLockNoSave = True
                        Me.ThrowRemoteEvent(New NTSEventArgs("", sLockMessage & vbNewLine & _
                            Me.oApp.Tr(Me, 129179706605458984, "Importazione note di prelievo annullata.")))
                        Return False
                    End If
                End If
            Next

            'Gestione eredità riferimenti di chiamata
            If oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "EreditaRiferimentiChiamata", "0", " ", "0") Then
                'Preliminarmente determino se riproporre o meno i riferimenti per singola serie numero
                Dim iCiclo As Integer = 0
                Dim arrOrdBaseForRif As DataRow()
                'Prelevo i dati delle singole reference
                arrOrdBaseForRif = dttNote.Select("", "tm_tipork, tm_anno, tm_serie, tm_numdoc")
                bRaiseRiferimentiChiamata = True
                If arrOrdBaseForRif.Length > 1 Then
                    For iCiclo = 1 To arrOrdBaseForRif.Length - 1
                        If arrOrdBaseForRif(iCiclo).Item("tm_tipork").ToString.ToUpper <> arrOrdBaseForRif(0).Item("tm_tipork").ToString.ToUpper _
                            Or arrOrdBaseForRif(iCiclo).Item("tm_anno").ToString <> arrOrdBaseForRif(0).Item("tm_anno").ToString _
                            Or arrOrdBaseForRif(iCiclo).Item("tm_serie").ToString.ToUpper <> arrOrdBaseForRif(0).Item("tm_serie").ToString.ToUpper _
                            Or arrOrdBaseForRif(iCiclo).Item("tm_numdoc").ToString <> arrOrdBaseForRif(0).Item("tm_numdoc").ToString Then
                            'Caso di più ordini/dan come origine dell'evasione
                            bRaiseRiferimentiChiamata = False
                            Exit For
                        End If
                    Next

                End If
            End If
            drEvadingArray = dttNote.Select("", "tm_tipork, tm_anno, tm_serie, tm_numdoc")
            For iIdx = 0 To drEvadingArray.Length - 1
                drEvading = drEvadingArray(iIdx)
                If Me.dttEC.Rows.Count = 0 Then
                    'Per ogni 1° elemento
                    Dim drOrigin As DataRow = drEvading
                    sErr = Me.oApp.Tr(Me, 128734888842433839, "Attenzione! I seguenti campi della NOTA DI PRELIEVO serie '|" & drOrigin.Item("tm_serie").ToString & _
                        "|' numero |" & drOrigin.Item("tm_numdoc").ToString & "| differiscono dal documento corrente:" & vbNewLine & vbNewLine)
                    sMsg = ""
                    If Not bRiportaCodeseInEvasione Then
                        If CLN__STD.NTSCInt(drOrigin.Item("tm_codese")) <> CLN__STD.NTSCInt(dttET.Rows(0).Item("et_codese")) Then
                            sMsg &= Me.oApp.Tr(Me, 128734888923553839, "- Codice esenzione |" & CLN__STD.NTSCInt(drOrigin.Item("tm_codese")).ToString & "|" & vbNewLine)
                        End If
                        If sMsg <> "" Then
                            sMsg = sErr & sMsg & vbNewLine & _
                                Me.oApp.Tr(Me, 128734889013565839, "Forzare l'inserimento della NOTA DI PRELIEVO?")
                            Dim ev As New NTSEventArgs("MSG_YESNO", sMsg)
                            Me.ThrowRemoteEvent(ev)
                            If ev.RetValue = "NO" Then
                                sMsg = ""
                                GoTo NextRowEvaded
                            End If
                        End If
                    End If
                    sMsg = ""
                    If bRiportaCambio1Nota Then
                        Me.dttET.Rows(0).Item("et_cambio") = drOrigin.Item("tm_cambio")
                    End If
                    Me.dttET.Rows(0).Item("et_tipobf") = drOrigin.Item("tm_tipobf")
                    Me.dttET.Rows(0).Item("et_scorpo") = drOrigin.Item("tm_scorpo")
                    Me.dttET.Rows(0).Item("et_flspinc") = drOrigin.Item("tm_flspinc")
                    If CLN__STD.NTSCInt(drOrigin.Item("tm_codpaga")) > 0 And CLN__STD.NTSCInt(drOrigin.Item("tm_conto")) = CLN__STD.NTSCInt(dttET.Rows(0).Item("et_conto")) Then
                        Me.dttET.Rows(0).Item("et_codpaga") = drOrigin.Item("tm_codpaga")
                        Me.dttET.Rows(0).Item("et_datapag") = Me.CalcolaDataScadenza(CLN__STD.NTSCStr(dttET.Rows(0).Item("et_tipork")), CLN__STD.NTSCStr(dttET.Rows(0).Item("et_datpar")), CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString())
                        'Gestione BT2Mesi
                        Me.oCldBoll.ValCodiceDb(CLN__STD.NTSCStr(dttET.Rows(0).Item("et_codpaga")), strDittaCorrente, "TABPAGA", "N", "", dttMsg, "", "", "")
                        If dttMsg.Rows.Count > 0 Then
                            If CLN__STD.NTSCInt(dttMsg.Rows(0).Item("tb_decpaga")) = 4 Then
                                Me.dttET.Rows(0).Item("et_datapag") = drOrigin.Item("tm_datapag")
                            End If
                        End If
                    End If
                    Me.dttET.Rows(0).Item("et_coddest") = drOrigin.Item("tm_coddest")
                    If bNew Or ((Not bNew) And (Not bBloccaAgente1)) Then
                        Me.dttET.Rows(0).Item("et_codagen") = drOrigin.Item("tm_codagen")
                    End If
                    Me.dttET.Rows(0).Item("et_listino") = drOrigin.Item("tm_listino")
                    Me.dttET.Rows(0).Item("et_controp") = drOrigin.Item("tm_controp")
                    Me.dttET.Rows(0).Item("et_scont1") = drOrigin.Item("tm_scont1")
                    Me.dttET.Rows(0).Item("et_scont2") = drOrigin.Item("tm_scont2")
                    Me.dttET.Rows(0).Item("et_scopag") = drOrigin.Item("tm_scopag")
                    If bRiportaCodeseInEvasione Then
                        Me.dttET.Rows(0).Item("et_codese") = drOrigin.Item("tm_codese")
                    End If
                    If bMantieniCausaliTestata1Nota Then
                        Me.dttET.Rows(0).Item("et_causale") = drOrigin.Item("tm_causale")
                    End If

                    If Not bIgnoraMagTestata1Ordine Then
                        Me.dttET.Rows(0).Item("et_magaz") = drOrigin.Item("tm_magaz")
                        Me.dttET.Rows(0).Item("et_magaz2") = drOrigin.Item("tm_magaz2")
                    End If
                    Me.dttET.Rows(0).Item("et_magimp") = drOrigin.Item("tm_magimp")
                    Me.dttET.Rows(0).Item("et_speaccv") = drOrigin.Item("tm_speaccv")
                    If CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_valuta")) = 0 Or CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_speaccv")) = 0 Then
                        Me.dttET.Rows(0).Item("et_speacc") = drOrigin.Item("tm_speacc")
                    End If
                    Me.dttET.Rows(0).Item("et_speimbv") = drOrigin.Item("tm_speimbv")
                    If CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_valuta")) = 0 Or CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_speimbv")) = 0 Then
                        Me.dttET.Rows(0).Item("et_speimb") = drOrigin.Item("tm_speimb")
                    End If
                    Me.dttET.Rows(0).Item("et_pagatov") = CLN__STD.NTSCDec(IIf(bRiportaIncassato1Nota, drOrigin.Item("tm_pagatov"), 0))
                    Me.dttET.Rows(0).Item("et_pagato") = CLN__STD.NTSCDec(IIf(bRiportaIncassato1Nota, drOrigin.Item("tm_pagato"), 0))
                    Me.dttET.Rows(0).Item("et_abbuonov") = CLN__STD.NTSCDec(IIf(bRiportaAbbuono1Nota, drOrigin.Item("tm_abbuonov"), 0))
                    Me.dttET.Rows(0).Item("et_abbuono") = CLN__STD.NTSCDec(IIf(bRiportaAbbuono1Nota, drOrigin.Item("tm_abbuono"), 0))
                    Me.dttET.Rows(0).Item("et_vettor") = drOrigin.Item("tm_vettor")
                    Me.dttET.Rows(0).Item("et_vettor2") = drOrigin.Item("tm_vettor2")
                    Me.dttET.Rows(0).Item("et_acuradi") = drOrigin.Item("tm_acuradi")
                    Me.dttET.Rows(0).Item("et_porto") = drOrigin.Item("tm_porto")
                    Me.dttET.Rows(0).Item("et_annotco") = drOrigin.Item("tm_annotco")
                    Me.dttET.Rows(0).Item("et_codstag") = drOrigin.Item("tm_codstag")
                    Me.dttET.Rows(0).Item("et_codcfam") = drOrigin.Item("tm_codcfam")
                    Me.dttET.Rows(0).Item("et_coddest2") = drOrigin.Item("tm_coddest2")
                    Me.dttET.Rows(0).Item("et_codagen2") = drOrigin.Item("tm_codagen2")
                    If CLN__STD.NTSCStr(dttET.Rows(0).Item("et_riferim")).Trim = "" Then
                        Me.dttET.Rows(0).Item("et_riferim") = CLN__STD.NTSCStr(drOrigin.Item("tm_riferim"))
                    End If
                    If CLN__STD.NTSCStr(dttET.Rows(0).Item("et_note")).Trim = "" Then
                        Me.dttET.Rows(0).Item("et_note") = CLN__STD.NTSCStr(drOrigin.Item("tm_note"))
                    End If
                    Me.dttET.Rows(0).Item("et_commeca") = drOrigin.Item("tm_commeca")
                    Me.dttET.Rows(0).Item("et_subcommeca") = drOrigin.Item("tm_subcommeca")
                    Me.dttET.Rows(0).Item("et_codaspe") = drOrigin.Item("tm_codaspe")
                    Me.dttET.Rows(0).Item("et_aspetto") = drOrigin.Item("tm_aspetto")
                    Me.dttET.Rows(0).Item("et_caustra") = drOrigin.Item("tm_caustra")
                    Me.dttET.Rows(0).Item("et_codcena") = drOrigin.Item("tm_codcena")
                    Me.dttET.Rows(0).Item("et_coddivi") = drOrigin.Item("tm_coddivi")
                    Me.dttET.Rows(0).Item("et_codcli") = drOrigin.Item("tm_codcli")
                    If Not bNonRiportareAbiCabBancaInEvasione Then
                        Me.dttET.Rows(0).Item("et_abi") = drOrigin.Item("tm_abi")
                        Me.dttET.Rows(0).Item("et_cab") = drOrigin.Item("tm_cab")
                        Me.dttET.Rows(0).Item("et_banc1") = CLN__STD.NTSCStr(drOrigin.Item("tm_banc1"))
                        Me.dttET.Rows(0).Item("et_banc2") = CLN__STD.NTSCStr(drOrigin.Item("tm_banc2"))
                        Me.dttET.Rows(0).Item("et_codbanc") = drOrigin.Item("tm_codbanc")
                    End If
                    If bRiportaPesoColliNota Then
                        Me.dttET.Rows(0).Item("et_totcoll") = CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_totcoll")) + CLN__STD.NTSCDec(drOrigin.Item("tm_totcoll"))
                        Me.dttET.Rows(0).Item("et_peso") = CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_peso")) + CLN__STD.NTSCDec(drOrigin.Item("tm_peso"))
                        Me.dttET.Rows(0).Item("et_pesonetto") = CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_pesonetto")) + CLN__STD.NTSCDec(drOrigin.Item("tm_pesonetto"))
                        bCalcolaColli = False
                        bCalcolaPesoLordo = False
                        bCalcolaPesoNetto = False
                    End If
                    Me.dttET.Rows(0).Item("et_contfatt") = drOrigin.Item("tm_contfatt")
                    If bRaiseRiferimentiChiamata Then Me.dttET.Rows(0).Item("et_codchia") = drOrigin.Item("tm_codchia")
                    'cig&cup
                    Me.dttET.Rows(0).Item("et_cup") = drOrigin.Item("tm_cup")
                    Me.dttET.Rows(0).Item("et_cig") = drOrigin.Item("tm_cig")
                    Me.dttET.Rows(0).Item("et_riferimpa") = drOrigin.Item("tm_riferimpa")

                    drOrigin = Nothing


                    If OkTestata() = False Then
                        Return False
                    End If
                Else
                    'Questi controlli li faccio solo se nel documento sono già presenti delle righe
                    Dim drTestaChecked As DataRow
                    drTestaChecked = drEvading
                    sErr = Me.oApp.Tr(Me, 128581069784687500, "Attenzione! I seguenti campi della NOTA DI PRELIEVO serie '|" & drTestaChecked.Item("tm_serie").ToString & _
                        "|' numero |" & drTestaChecked.Item("tm_numdoc").ToString & "|, differiscono dal documento corrente:" & vbNewLine & vbNewLine)
                    sMsg = ""
                    'Confronto le testate!
                    If CLN__STD.NTSCDec(drTestaChecked.Item("tm_scont1")) <> CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_scont1")) Then
                        sMsg &= Me.oApp.Tr(Me, 128734889140257839, "- Sconto 1 di testata |" & CLN__STD.NTSCDec(drTestaChecked.Item("tm_scont1")).ToString(oApp.FormatSconti) & "%|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCDec(drTestaChecked.Item("tm_scont2")) <> CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_scont2")) Then
                        sMsg &= Me.oApp.Tr(Me, 128734889207025839, "- Sconto 2 di testata |" & CLN__STD.NTSCDec(drTestaChecked.Item("tm_scont2")).ToString((oApp.FormatSconti)) & "%|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_codpaga")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_codpaga")) Then
                        If CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_codpaga")) = 0 And CLN__STD.NTSCInt(drTestaChecked.Item("tm_codpaga")) <> 0 Then
                            Me.dttET.Rows(0).Item("et_codpaga") = CLN__STD.NTSCInt(drTestaChecked.Item("tm_codpaga"))
                        ElseIf CLN__STD.NTSCInt(drTestaChecked.Item("tm_codpaga")) <> 0 Then
                            sMsg &= Me.oApp.Tr(Me, 128581681255000000, "- Codice pagamento |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_codpaga")).ToString & "|" & vbNewLine)
                        End If
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_tipobf")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_tipobf")) Then
                        sMsg &= Me.oApp.Tr(Me, 128581681603750000, "- Codice tipo Bolla/Fattura |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_tipobf")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_scopag")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_scopag")) Then
                        sMsg &= Me.oApp.Tr(Me, 128581682388593750, "- Sconto pagamento |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_scopag")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_codagen")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_codagen")) Then
                        sMsg &= Me.oApp.Tr(Me, 128581682617187500, "- Codice agente |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_codagen")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_codagen2")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_codagen2")) Then
                        sMsg &= Me.oApp.Tr(Me, 128581682814843750, "- Codice subagente |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_codagen2")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_codese")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_codese")) Then
                        sMsg &= Me.oApp.Tr(Me, 128581685275781250, "- Codice esenzione |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_codese")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_magaz")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_magaz")) Then
                        sMsg &= Me.oApp.Tr(Me, 128700017497187500, "- Codice 1° magazzino |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_magaz")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_magaz2")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_magaz2")) Then
                        sMsg &= Me.oApp.Tr(Me, 128734889903877839, "- Codice 2° magazzino |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_magaz2")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_magimp")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_magimp")) Then
                        sMsg &= Me.oApp.Tr(Me, 128734889924781839, "- Codice magazzino impegni |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_magimp")).ToString & "|" & vbNewLine)
                    End If
                    If bNoMsgCommessaDiversa Then
                        If CLN__STD.NTSCInt(drTestaChecked.Item("tm_commeca")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_commeca")) Then
                            sMsg &= Me.oApp.Tr(Me, 128734889990683839, "- Codice commessa |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_commeca")).ToString & "|" & vbNewLine)
                        End If
                        If CLN__STD.NTSCStr(drTestaChecked.Item("tm_subcommeca")) <> CLN__STD.NTSCStr(Me.dttET.Rows(0).Item("et_subcommeca")) Then
                            sMsg &= Me.oApp.Tr(Me, 128734890108415839, "- Codice sub-commessa |" & CLN__STD.NTSCStr(drTestaChecked.Item("tm_subcommeca")) & "|" & vbNewLine)
                        End If
                    End If
                    If bEvadendoRiportaSempreDatiTrasp = 0 Then
                        If CLN__STD.NTSCInt(drTestaChecked.Item("tm_coddest")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_coddest")) Then
                            sMsg &= Me.oApp.Tr(Me, 128734888178787839, "- Codice 1° destinazione |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_coddest")).ToString & "|" & vbNewLine)
                        End If
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_coddest2")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_coddest2")) Then
                        sMsg &= Me.oApp.Tr(Me, 128734888164903839, "- Codice 2° destinazione |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_coddest2")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_codcena")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_codcena")) Then
                        sMsg &= Me.oApp.Tr(Me, 128734888087995839, "-  Codice centro C.A. |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_codcena")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_coddivi")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_coddivi")) Then
                        sMsg &= Me.oApp.Tr(Me, 129446832315458984, "-  Codice divisione C.A. |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_coddivi")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCInt(drTestaChecked.Item("tm_codcli")) <> CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_codcli")) Then
                        sMsg &= Me.oApp.Tr(Me, 129446832394335937, "-  Codice cliente C.A. |" & CLN__STD.NTSCInt(drTestaChecked.Item("tm_codcli")).ToString & "|" & vbNewLine)
                    End If

                    If sMsg <> "" Then
                        sMsg = sErr & sMsg & vbNewLine & _
                            Me.oApp.Tr(Me, 128581071598593750, "Forzare l'inserimento della NOTA DI PRELIEVO mantenendo i dati di testata presenti nel documento?")
                        Dim ev As New NTSEventArgs("MSG_YESNO", sMsg)
                        Me.ThrowRemoteEvent(ev)
                        If ev.RetValue = "NO" Then
                            sMsg = ""
                            GoTo NextRowEvaded
                        End If
                    End If
                    sMsg = ""
                    'CIG/CUP
                    If CLN__STD.NTSCStr(drTestaChecked.Item("tm_cup")) <> CLN__STD.NTSCStr(Me.dttET.Rows(0).Item("et_cup")) Then
                        sMsg &= Me.oApp.Tr(Me, 130471243829204623, "- Codice CUP |" & _
                            CLN__STD.NTSCStr(drTestaChecked.Item("tm_cup")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCStr(drTestaChecked.Item("tm_cig")) <> CLN__STD.NTSCStr(Me.dttET.Rows(0).Item("et_cig")) Then
                        sMsg &= Me.oApp.Tr(Me, 130471243846153249, "- Codice CIG |" & _
                            CLN__STD.NTSCStr(drTestaChecked.Item("tm_cig")).ToString & "|" & vbNewLine)
                    End If
                    If CLN__STD.NTSCStr(drTestaChecked.Item("tm_riferimpa")) <> CLN__STD.NTSCStr(Me.dttET.Rows(0).Item("et_riferimpa")) Then
                        sMsg &= Me.oApp.Tr(Me, 130471243860803789, "- Riferimento ordine P.A. |" & _
                            CLN__STD.NTSCStr(drTestaChecked.Item("tm_riferimpa")).ToString & "|" & vbNewLine)
                    End If
                    If sMsg <> "" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", sErr & sMsg & vbNewLine & Me.oApp.Tr(Me, 130471265540085576, "La riga non verra acquisita")))
                        GoTo NextRowEvaded
                    Else
                        sMsg = ""
                    End If
                    'FINE CONTROLLI SU CIG E CUP
                    If bEvadendoRiportaSempreDatiTrasp <> 0 Then
                        Me.dttET.Rows(0).Item("et_caustra") = drTestaChecked.Item("tm_caustra")
                        Me.dttET.Rows(0).Item("et_codaspe") = drTestaChecked.Item("tm_codaspe")
                        Me.dttET.Rows(0).Item("et_aspetto") = drTestaChecked.Item("tm_aspetto")
                        Me.dttET.Rows(0).Item("et_vettor") = drTestaChecked.Item("tm_vettor")
                        Me.dttET.Rows(0).Item("et_acuradi") = drTestaChecked.Item("tm_acuradi")
                        Me.dttET.Rows(0).Item("et_porto") = drTestaChecked.Item("tm_porto")
                        Me.dttET.Rows(0).Item("et_coddest") = drTestaChecked.Item("tm_coddest")
                    End If
                    If bRiportaPesoColliNota Then
                        Me.dttET.Rows(0).Item("et_totcoll") = CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_totcoll")) + CLN__STD.NTSCDec(drTestaChecked.Item("tm_totcoll"))
                        Me.dttET.Rows(0).Item("et_peso") = CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_peso")) + CLN__STD.NTSCDec(drTestaChecked.Item("tm_peso"))
                        Me.dttET.Rows(0).Item("et_pesonetto") = CLN__STD.NTSCDec(Me.dttET.Rows(0).Item("et_pesonetto")) + CLN__STD.NTSCDec(drTestaChecked.Item("tm_pesonetto"))
                        bCalcolaColli = False
                        bCalcolaPesoLordo = False
                        bCalcolaPesoNetto = False
                    End If
                    drTestaChecked = Nothing
                End If

                If miNumPrelav = -1 Then
                    If Me.bNoAttribRifCLav Then
                        miNumPrelav = 0
                    Else
                        miNumPrelav = Me.CheckScaricoLavorazione(bRepartoEvadibile)
                        If miNumPrelav = 0 Then
                            miNumPrelav = Me.CheckScaricoCLavAttivo()
                            If miNumPrelav <> 0 Then
                                bScaricoLavoraz = True
                            End If
                        End If
                    End If
                End If

                If Not oCldBoll.GetMovprb(strDittaCorrente, False, drEvading.Item("tm_tipork").ToString, CLN__STD.NTSCInt(drEvading.Item("tm_anno")), drEvading.Item("tm_serie").ToString, CLN__STD.NTSCInt(drEvading.Item("tm_numdoc")), 0, dttNaz, dttCMI) Then
                    'Il precedente metodo in ritorno mi ha Falso solo in caso di errori.
                ElseIf dttNaz.Rows.Count <> 0 Then

                    Dim drEvaded1 As DataRow
                    For Each drEvaded1 In dttNaz.Rows
                        'Calcolo variabili su riga
                        lGesfasiInRow = miNumPrelav
                        bCalcLavInRow = bScaricoLavoraz
                        If (drEvaded1.Item("ar_gesfasi").ToString = "S" And bScaricoLavoraz) Then
                            lGesfasiInRow = 0
                            bCalcLavInRow = False
                        End If
                        If miNumPrelav <> 0 And (drEvaded1.Item("ar_gesfasi").ToString = "S") And bRepartoEvadibile Then
                            lGesfasiInRow = 0
                        End If

                        If CLN__STD.NTSCStr(drEvaded1.Item("mo_ultagg")) = "" Then
                            durDiv = CLN__STD.NTSCDate(CLN__STD.IntSetDate("01/01/1900"))
                        Else
                            durDiv = CLN__STD.NTSCDate(drEvaded1.Item("mo_ultagg"))
                        End If
                        Me.ScriviRigaNota(Me.dttEC, drEvaded1, dttCMI.Select("mm_riga = " & drEvaded1.Item("mm_riga").ToString), CLN__STD.NTSCDec(drEvading.Item("tm_scont1")), CLN__STD.NTSCDec(drEvading.Item("tm_scont2")), CLN__STD.NTSCDec(drEvading.Item("tm_scopag")), CLN__STD.NTSCInt(IIf(Me.dttET.Rows(0).Item("et_tipork").ToString = "T", 0, lGesfasiInRow)), bCalcLavInRow, 0, "S", "S", True, durDiv, CLN__STD.NTSCInt(drEvading.Item("tm_codese")), Nothing, False, 0)
                    Next
                    dttNaz.Clear()
                    dttCMI.Clear()
                End If
NextRowEvaded:
            Next


            If Me.bKitDaOrdini Then
                Me.AggRifKit(Me.dttET.Rows(0).Item("et_tipork").ToString)
                Me.bKitDaOrdini = False
            End If

            If dttEC.Rows.Count > 0 Then
                If Not ApriDocumentoAggUnicaEvasioneSaldo(dttEC.Rows(0).Item("ec_tipork").ToString, CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_numdoc"))) Then
                    Return False
                End If
                If dttEC.Rows(0).Item("ec_tipork").ToString = "T" Then
                    If Not ApriDocumentoAggUnicaEvasioneSaldo("U", CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, CLN__STD.NTSCInt(Me.dttET.Rows(0).Item("et_numdoc"))) Then
                        Return False
                    End If
                End If
            End If

            If Me.nControllaConcorrenzaOggetti <> 0 Then
                'Documento in modifica/inserimento
                Dim drCheckedEvaded As DataRow
                For Each drCheckedEvaded In dttNote.Rows
                    DocumentLockAdd(drCheckedEvaded.Item("tm_tipork").ToString, CLN__STD.NTSCInt(drCheckedEvaded.Item("tm_anno")), drCheckedEvaded.Item("tm_serie").ToString, CLN__STD.NTSCInt(drCheckedEvaded.Item("tm_numdoc")), 0, False)
                Next drCheckedEvaded

            End If

            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw (New NTSException(CLN__STD.GestError(ex, Me, "", Me.oApp.InfoError, "", False)))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", Me.oApp.InfoError, "", False)))
            End If
        Finally
            Me.dttET.AcceptChanges()
            Me.dttEC.AcceptChanges()
            If Not dttECTC Is Nothing Then Me.dttECTC.AcceptChanges()
            dttMsg.Clear()
            dttNaz.Clear()
            dttCMI.Clear()
            dttNote.Clear()
        End Try
        Return False

    End Function

End Class
