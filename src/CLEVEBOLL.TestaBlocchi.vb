' Decides, when a delivery document is opened, whether it may still be edited. It runs a fixed
' series of checks on the header row dttET.Rows(0): the accounting posting, the linked invoice,
' receipt re-issue, Intrastat extraction, the warehouse update date and picking. Each check raises
' remote events for warnings or password prompts and sets shared fields such as
' bDocNonModificabile and bNonModificabileperPicking. Callers must read those fields after the
' call, because the Boolean result only reports whether the checks completed. CheckCrm runs last
' and can still turn the result into False.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLI
Imports SytaVan.CLDDBDOC
Imports SytaVan.CLN__APP
Imports SytaVan.CLDDBDOC.CLDDBDOCRIG
Imports System.Data.Common
Imports SytaVan.CLDUTSOC
Imports SytaVan.CLDMGDOCU
Imports SytaVan.CLEMGDOCU
Imports SytaVan.CLDPLANR


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU
#Region " Variabili Locali "
#End Region ' Variabili Locali

#Region " EasyLook Client "

#Region " Gestione dello Stato delle Pagine "

    ''' <summary>
    ''' Returns True without any check for a new document, an empty header table or a call flagged
    ''' by bCallFromFdin. Otherwise True means the checks ran, even if the document ended up locked.
    ''' False means a GetTabduri lookup failed, CheckCrm refused, or an exception was reported
    ''' without being rethrown.
    ''' </summary>
    Public Overridable Function TestaBlocchi(ByVal bNew As Boolean) As Boolean
        Dim bAllFatt As Boolean
        Dim dtrServ As System.Data.DataTable
        Dim EventReturn As NTSEventArgs
        Dim nNotePick As Integer = 0
        Dim EscComp As Integer
        Dim strMsg As String = ""
        Dim Pass As String
        Dim PassFatt As String
        Dim ArrayPick() As String
        Dim AllContabili As String
        Dim strRigaPicking As String = ""
        Dim srFilePicking As System.IO.StreamReader

        ' Both passwords are read per company from settings, with "nts" as the default, and
        ' upper-cased. Typed input is also upper-cased, so the comparisons ignore case. Pass
        ' guards the accounting checks and PassFatt guards the deferred-invoice check.
        Pass = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "PwdDocContab", "nts", " ", "nts").ToUpper
        PassFatt = oCldBoll.GetSettingBusDitt(strDittaCorrente, "Bsveboll", "Opzioni", ".", "PwdDocFatt", "nts", " ", "nts").ToUpper
        ArrayPick = Nothing
        EventReturn = Nothing
        dtrServ = New System.Data.DataTable()
        EscComp = 0
        ' The defaults assume the "S" setting and a fully posted document. The lookups below can
        ' lower bAllFatt to False.
        AllContabili = "S"
        bAllFatt = True
        Try
            ' Both flags are reset on every call, even for new documents, because this happens
            ' before any early return. The picking status check may later clear bNuovoDocDaPrec
            ' again.
            bNuovoDocDaPrec = True
            bRipristinaDocumento = False
            If bNew Then Return True
            If dttET.Rows.Count = 0 Then Return True

            ' bCallFromFdin is a one-shot flag. It is cleared here so that the next call runs the
            ' full checks.
            If bCallFromFdin Then
                bCallFromFdin = False
                Return True
            End If

            With dttET.Rows(0)
                ' Any et_flcont value other than "N" counts as posted. When BORDINI is set, the
                ' journal lookups are skipped but the bAllFatt message further down still runs,
                ' since bAllFatt stays True.
                If .Item("et_flcont").ToString <> "N" Then
                    If Not BORDINI Then
                        ' EscompFromDate fills EscComp by reference from the registration date. A
                        ' zero result skips the ANADITAC/TABANAZ comparison and leaves bAllFatt
                        ' True for the GetTabduri check.
                        oCldDocu.EscompFromDate(strDittaCorrente, NTSCDate(dttET.Rows(0).Item("et_datregef")), EscComp, Nothing)
                        If EscComp <> 0 Then
                            Call oCldDocu.ValCodiceDb(strDittaCorrente, strDittaCorrente, "ANADITAC", "S", "", dtrServ, "", "", "")
                            ' This assumes ValCodiceDb returned at least one row; an empty table
                            ' throws and ends in the Catch. dtrServ is cleared after each lookup
                            ' so the same table can be reused.
                            AllContabili = dtrServ.Rows(0).Item("ac_flgiobol").ToString
                            dtrServ.Clear()
                            Call oCldDocu.ValCodiceDb(strDittaCorrente, strDittaCorrente, "TABANAZ", "S", "", dtrServ, "", "", "")
                            With dtrServ.Rows(0)
                                ' If ac_flgiobol is not "S" and EscComp differs from tb_escomp,
                                ' the limit is the tb_dtullgp/tb_rgullgp pair; otherwise it is
                                ' tb_dtullg/tb_rgullg. And and Or are not short-circuit here, so
                                ' every operand is evaluated.
                                If AllContabili <> "S" And EscComp <> NTSCInt(dtrServ.Rows(0).Item("tb_escomp")) Then
                                    ' The registration counts as already printed when its date is
                                    ' before the limit date, or on the same date with a number not
                                    ' above the limit number. Example: with a limit of 31/03
                                    ' number 20, a document of 31/03 number 15 sets bAllFatt
                                    ' False. Number 21 keeps it True, and any number on 30/03 sets
                                    ' it False.
                                    If NTSCDate(dttET.Rows(0).Item("et_datregef")) < NTSCDate(dtrServ.Rows(0).Item("tb_dtullgp")) Or (NTSCDate(dttET.Rows(0).Item("et_datregef")) = NTSCDate(dtrServ.Rows(0).Item("tb_dtullgp")) And NTSCInt(dttET.Rows(0).Item("et_numregef")) <= NTSCInt(dtrServ.Rows(0).Item("tb_rgullgp"))) Then
                                        bAllFatt = False
                                    End If
                                Else
                                    If NTSCDate(dttET.Rows(0).Item("et_datregef")) < NTSCDate(dtrServ.Rows(0).Item("tb_dtullg")) Or (NTSCDate(dttET.Rows(0).Item("et_datregef")) = NTSCDate(dtrServ.Rows(0).Item("tb_dtullg")) And NTSCInt(dttET.Rows(0).Item("et_numregef")) <= NTSCInt(dtrServ.Rows(0).Item("tb_rgullg"))) Then
                                        bAllFatt = False
                                    End If
                                End If
                            End With
                            dtrServ.Clear()
                        End If
                        If bAllFatt Then
                            ' This runs only if bAllFatt is still True. Any row returned for that
                            ' date and number also marks the registration as printed. A failed
                            ' GetTabduri call aborts everything with False.
                            If Not oCldBoll.GetTabduri(strDittaCorrente, NTSCDate(dttET.Rows(0).Item("et_datregef")).ToShortDateString, NTSCInt(dttET.Rows(0).Item("et_numregef")), dtrServ) Then Return False
                            If dtrServ.Rows.Count > 0 Then bAllFatt = False
                        End If
                        dtrServ.Clear()
                        ' At this point the registration is treated as printed. With
                        ' bProteggiDocContab off there is no prompt: the document is locked and
                        ' the method returns at once, skipping every later check.
                        If Not bAllFatt Then
                            ' Verifica se il Documento Aperto è stato contabilizzato
                            ' se è stato contabilizzato e stampato su Libro Giornale
                            ' questo non è più modificabile, ma solo consultabile
                            If Not bProteggiDocContab Then
                                Me.ThrowRemoteEvent(New NTSEventArgs("",
                                            oApp.Tr(Me, 130415926494411213,
                                                    "Il documento è collegato ad una registrazione di contabilità già stampata su Libro Giornale e/o registri IVA. Il documento non potrà essere salvato o cancellato.")))
                                bDocNonModificabile = True
                                Return True
                            Else
                                ' The prompt repeats while a non-blank entry doesn't match Pass. A
                                ' blank entry locks the document and returns True. A match reaches
                                ' Exit Do, and the remaining checks continue.
                                Do
                                    strMsg = oApp.Tr(Me, 130485975647490754,
                                            "Attenzione!" & vbNewLine &
                                            "Il documento è collegato ad una registrazione di contabilità già stampata su Libro Giornale e/o registri IVA")
                                    strMsg &= oApp.Tr(Me, 130485984148454380,
                                                    vbNewLine & "Inserire la Password per sbloccare l'apertura:")

                                    EventReturn = New NTSEventArgs("INPUTPWD", strMsg)
                                    Me.ThrowRemoteEvent(EventReturn)
                                    If EventReturn.RetValue.Trim <> "" Then
                                        If EventReturn.RetValue.ToUpper <> Pass Then Continue Do
                                    Else
                                        Me.ThrowRemoteEvent(New NTSEventArgs("",
                                                oApp.Tr(Me, 130485984222779850,
                                                        "Non è stata digitata (o non è valida) la password per lo sblocco documenti. Il documento non potrà essere salvato o cancellato.")))
                                        bDocNonModificabile = True
                                        Return True
                                    End If
                                    Exit Do
                                Loop
                            End If
                        End If
                    End If
                    ' bAllFatt still True means posted but not printed, or lookups skipped by
                    ' BORDINI. Without bProteggiDocContab only an informative message is sent.
                    If bAllFatt Then
                        If Not bProteggiDocContab Then
                            strMsg = oApp.Tr(Me, 129738611422509473,
                                                "Attenzione!" & vbNewLine &
                                                "Il documento aperto è già contabilizzato con la registrazione n° |" & .Item("et_numregef").ToString & "| del |" & NTSCDate(.Item("et_datregef")).ToShortDateString & "|")
                            ' The collection/payment part of the message is added only when
                            ' et_numrgin is positive.
                            If NTSCInt(.Item("et_numrgin")) > 0 Then
                                strMsg &= oApp.Tr(Me, 129738611448887439,
                                                    vbNewLine & "e relativo incasso/pagamento" & vbNewLine & "con la registrazione n° |" & .Item("et_numrgin").ToString & "| del |" & NTSCDate(.Item("et_datregin")).ToShortDateString & "|")
                            End If
                            Me.ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                        Else
                            ' The password loop works as above, but a blank entry locks without
                            ' returning, so the later checks still run.
                            Do
                                strMsg = oApp.Tr(Me, 129738611478683505,
                                                    "Attenzione!" & vbNewLine &
                                                    "Il documento aperto è già contabilizzato con la registrazione n° |" & .Item("et_numregef").ToString & "| del |" & NTSCDate(.Item("et_datregef")).ToShortDateString & "|")
                                If NTSCInt(.Item("et_numrgin")) > 0 Then
                                    strMsg &= oApp.Tr(Me, 129738611509085063,
                                                        vbNewLine & "e relativo incasso/pagamento" & vbNewLine & "con la registrazione n° |" & .Item("et_numrgin").ToString & "| del |" & NTSCDate(.Item("et_datregin")).ToShortDateString & "|")
                                End If
                                strMsg &= oApp.Tr(Me, 129738611535033325,
                                         vbNewLine & "Inserire la Password per sbloccare l'apertura:")
                                EventReturn = New NTSEventArgs("INPUTPWD", strMsg)
                                Me.ThrowRemoteEvent(EventReturn)
                                If EventReturn.RetValue.Trim <> "" Then
                                    If EventReturn.RetValue.ToUpper <> Pass Then Continue Do
                                Else
                                    Me.ThrowRemoteEvent(New NTSEventArgs("",
                                                    oApp.Tr(Me, 129738611578931495,
                                                            "Non è stata digitata (o non è valida) la password per lo sblocco documenti contabilizzati. Il documento non potrà essere salvato o cancellato.")))
                                    bDocNonModificabile = True
                                End If
                                Exit Do
                            Loop
                        End If
                    End If
                End If
                ' This applies only when et_flfatt isn't "N" and an invoice number exists. The
                ' invoice label is the number alone, or number/et_alffat when the suffix is
                ' non-blank; for example, 125 with "B" gives "125/B".
                If .Item("et_flfatt").ToString <> "N" And NTSCInt(.Item("et_numfat")) <> 0 Then
                    ' Type "A" always locks with no password option. Other types only warn, unless
                    ' bProteggiDocFatt requires PassFatt.
                    If NTSCStr(.Item("et_tiporkfat")) = "A" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("",
                                            oApp.Tr(Me, 130628698730567597,
                                                    "Attenzione!" & vbNewLine &
                                                    "Il documento aperto è collegato alla Fattura Figurativa n° |" & IIf(.Item("et_alffat").ToString.Trim = "", .Item("et_numfat").ToString, .Item("et_numfat").ToString & "/" & .Item("et_alffat").ToString.Trim).ToString & "| del |" & NTSCDate(.Item("et_datfat")).ToShortDateString & "|." & vbNewLine & "Pertanto non sarà possibile apportare modifiche al documento.")))
                        bDocNonModificabile = True
                    Else
                        If Not bProteggiDocFatt Then
                            ' bFlagRielabFattDiffSuVariazioneDDT selects the longer warning, which
                            ' also requires reprocessing the invoice before posting. Neither
                            ' message locks the document.
                            If Not bFlagRielabFattDiffSuVariazioneDDT Then
                                Me.ThrowRemoteEvent(New NTSEventArgs("",
                                                oApp.Tr(Me, 129738616781709399,
                                                        "Attenzione!" & vbNewLine &
                                                        "Il documento aperto è già collegato alla Fattura differita n° |" & IIf(.Item("et_alffat").ToString.Trim = "", .Item("et_numfat").ToString, .Item("et_numfat").ToString & "/" & .Item("et_alffat").ToString.Trim).ToString & "| del |" & NTSCDate(.Item("et_datfat")).ToShortDateString & "|." & vbNewLine & "Ricordarsi di rielaborarla per mantenerla allineata al D.D.T.")))

                            Else
                                Me.ThrowRemoteEvent(New NTSEventArgs("",
                                                oApp.Tr(Me, 130159275161715521,
                                                        "Attenzione!" & vbNewLine &
                                                        "Il documento aperto è già collegato alla Fattura differita n° |" & IIf(.Item("et_alffat").ToString.Trim = "", .Item("et_numfat").ToString, .Item("et_numfat").ToString & "/" & .Item("et_alffat").ToString.Trim).ToString & "| del |" & NTSCDate(.Item("et_datfat")).ToShortDateString & "|." & vbNewLine &
                                                        "Se si modifica questo documento è obbligatorio rielaborare la Fattura Differita, prima di procedere alla contabilizzazione/estrazione provvigioni." & vbNewLine &
                                                        "Se la Fattura Differita è stata contabilizzata rimuovere, prima, il saldo scadenze quindi la registrazione contabile della fattura." & vbNewLine & "Ricordarsi di rielaborarla per mantenerla allineata al D.D.T.")))
                            End If
                        Else
                            ' Each iteration sends the warning and the prompt as two separate
                            ' events. A wrong non-blank entry repeats both; a blank entry locks
                            ' but does not leave the method.
                            Do
                                If Not bFlagRielabFattDiffSuVariazioneDDT Then
                                    strMsg = oApp.Tr(Me, 129738617841308975,
                                                        "Attenzione!" & vbNewLine &
                                                        "Il documento aperto è già collegato alla Fattura differita n° |" & IIf(.Item("et_alffat").ToString.Trim = "", .Item("et_numfat").ToString, .Item("et_numfat").ToString & "/" & .Item("et_alffat").ToString.Trim).ToString & "| del |" & NTSCDate(.Item("et_datfat")).ToShortDateString & "|." & vbNewLine & "(Ricordarsi di rielaborarla per mantenerla allineata al D.D.T.)")
                                Else
                                    strMsg = oApp.Tr(Me, 130159277346359955,
                                                        "Attenzione!" & vbNewLine &
                                                        "Il documento aperto è già collegato alla Fattura differita n° |" & IIf(.Item("et_alffat").ToString.Trim = "", .Item("et_numfat").ToString, .Item("et_numfat").ToString & "/" & .Item("et_alffat").ToString.Trim).ToString & "| del |" & NTSCDate(.Item("et_datfat")).ToShortDateString & "|." & vbNewLine &
                                                        "Se si modifica questo documento è obbligatorio rielaborare la Fattura Differita, prima di procedere alla contabilizzazione/estrazione provvigioni." & vbNewLine &
                                                        "Se la Fattura Differita è stata contabilizzata rimuovere, prima, il saldo scadenze quindi la registrazione contabile della fattura." & vbNewLine & "(Ricordarsi di rielaborarla per mantenerla allineata al D.D.T.)")
                                End If
                                Me.ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                                EventReturn = New NTSEventArgs("INPUTPWD",
                                                            oApp.Tr(Me, 130187184591659714,
                                                                    "Inserire la Password per sbloccare l'apertura:"))
                                Me.ThrowRemoteEvent(EventReturn)
                                If EventReturn.RetValue.Trim <> "" Then
                                    If EventReturn.RetValue.ToUpper <> PassFatt Then Continue Do
                                Else
                                    Me.ThrowRemoteEvent(New NTSEventArgs("",
                                                    oApp.Tr(Me, 129738619155191871,
                                                            "Non è stata digitata (o non è valida) la password per lo sblocco documenti fatturati. Il documento non potrà essere salvato o cancellato.")))
                                    bDocNonModificabile = True
                                End If
                                Exit Do
                            Loop
                        End If
                    End If
                End If

                ' For "F" documents IsRFsalvabile decides, and a False result locks the document
                ' regardless of any password entered earlier.
                If .Item("et_tipork").ToString = "F" And Not IsRFsalvabile() Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("",
                                        oApp.Tr(Me, 129738614969452311,
                                                "Attenzione!" & vbNewLine & "La Ricevuta fiscale non può essere aggiornata in quanto è stata parzialmente o totalmente riemessa." & vbNewLine & "E' possibile solo ripristinare.")))
                    bDocNonModificabile = True
                End If

                '-- VERIFICA SE, NELLE NUOVE NORMATIVE, IL DOCUMENTO E' GIA' STATO
                '   ESTRATTO NEI MOVIMENTI INTRASTAT
                If Not BORDINI Then
                    ' This check runs only for types other than "W", with the 262144 flag set in
                    ' ModuliDittaDitt and et_intra not "N". A hit from CheckDatiIntra only warns;
                    ' it does not lock.
                    If .Item("et_tipork").ToString <> "W" And
                        (ModuliDittaDitt(strDittaCorrente) And 262144) <> 0 And
                        NTSCStr(.Item("et_intra")) <> "N" Then
                        If oCldBoll.CheckDatiIntra(strDittaCorrente,
                                                   .Item("et_tipork").ToString,
                                                   NTSCInt(.Item("et_anno")),
                                                   .Item("et_serie").ToString,
                                                   NTSCInt(.Item("et_numdoc"))) Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("",
                                                                 oApp.Tr(Me, 130415257900235232,
                                                                         "Il documento risulta già essere stato estratto nei movimenti intrastat." & vbNewLine & "In caso di modifica/cancellazione sarà necessario riesegure l'estrazione dei dati con l'apposito programma.")))
                        End If
                    End If
                End If

                ' The Then branch is empty on purpose: "W" documents skip the date check when
                ' bConsModifNoteAnteChiusuraMag is set. Otherwise a document date on or before
                ' dtUlap locks the document, and equality locks too.
                If .Item("et_tipork").ToString = "W" And bConsModifNoteAnteChiusuraMag Then
                Else
                    If NTSCDate(.Item("et_datdoc")) <= dtUlap Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("",
                                            oApp.Tr(Me, 129738620158949957,
                                                   "Attenzione!" & vbNewLine & "La data del documento è precedente o uguale alla data ultimo aggiornamento progressivi di magazzino; non è consentito apportare modifiche a questo documento.")))
                        bDocNonModificabile = True
                    End If
                End If

                ' When the caller is one of these four programs, the file picking check, the
                ' picking status check and the bInEvasioneDaFattFigurativa setting are all
                ' skipped.
                If strProgChiamante <> "BEPKPICK" And
                    strProgChiamante <> "BERMPICK" And
                    strProgChiamante <> "BERMRICM" And
                    strProgChiamante <> "BERMMOVI" Then

                    'CTRLPICK
                    If .Item("et_tipork").ToString = "W" And NTSCInt(.Item("et_idpick")) <> 0 Then
                        If oCleComm.GetAscServDir() <> "" Then
                            ' This runs only when GetAscServDir is non-empty. The pattern pads
                            ' et_idpick to nine digits; for example, id 42 gives
                            ' PIK000000042*.PIK. No match means no lock.
                            ArrayPick = System.IO.Directory.GetFiles(oCleComm.GetPikDir(), "PIK" & NTSCInt(.Item("et_idpick")).ToString("000000000") & "*.PIK")
                            If ArrayPick.Length > 0 Then
                                ' Only the first match is examined. An exact PIK<id>.PIK name has
                                ' its note lines counted. Any other name matching the pattern
                                ' locks the document with the terminal message.
                                If ArrayPick(0).ToUpper = (oCleComm.GetPikDir().TrimEnd("\"c) & "\PIK" & NTSCInt(.Item("et_idpick")).ToString("000000000") & ".PIK").ToUpper Then
                                    srFilePicking = New System.IO.StreamReader(ArrayPick(0))
                                    Try
                                        ' Lines starting with "1" are counted, and the Finally
                                        ' closes the reader even if reading fails. More than one
                                        ' such line locks the document.
                                        Do Until srFilePicking.EndOfStream
                                            strRigaPicking = srFilePicking.ReadLine()
                                            If strRigaPicking.StartsWith("1", StringComparison.Ordinal) Then
                                                nNotePick += 1
                                            End If
                                        Loop
                                    Finally
                                        srFilePicking.Close()
                                    End Try
                                    If nNotePick > 1 Then
                                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129738624729038312, "Attenzione!" & vbNewLine & "Il documento selezionato risulta essere collegato ad un file di picking contenente diverse note di prelievo. Il documento non sarà modificabile/cancellabile.")))
                                        bDocNonModificabile = True
                                        bNonModificabileperPicking = True
                                    End If
                                Else
                                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129738625010992922, "Attenzione!" & vbNewLine & "Per il documento selezionato è stato generato un picking ed il file risulta essere stato preso in carico da un terminale. Non sarà possibile salvare o cancellare il documento.")))
                                    bDocNonModificabile = True
                                    bNonModificabileperPicking = True
                                End If

                            End If
                        End If
                    End If

                    ' When the 4 flag is set in ModuliSupDittaDitt, ControlloStatoPicking decides.
                    ' True locks the document and also clears bNuovoDocDaPrec.
                    If (ModuliSupDittaDitt(strDittaCorrente) And 4) <> 0 Then
                        If ControlloStatoPicking(NTSCInt(.Item("et_idpick"))) Then
                            bDocNonModificabile = True
                            bNonModificabileperPicking = True
                            Me.bNuovoDocDaPrec = False
                        End If
                    End If

                    ' Because of AndAlso, VerificaInEvasioneFattFigurativa runs only for documents
                    ' that IsFatturaFigurativa accepts. The flag is only ever set here, never
                    ' cleared.
                    If IsFatturaFigurativa(NTSCStr(.Item("et_tipork")), NTSCInt(.Item("et_anno")), NTSCStr(.Item("et_serie"))) AndAlso oCldBoll.VerificaInEvasioneFattFigurativa(NTSCStr(.Item("codditt")), NTSCStr(.Item("et_tipork")), NTSCInt(.Item("et_anno")), NTSCStr(.Item("et_serie")), NTSCInt(.Item("et_numdoc"))) Then
                        bInEvasioneDaFattFigurativa = True
                    End If

                End If

            End With

            ' CheckCrm receives bRipristinaDocumento, which this method only ever sets to False. A
            ' failure there returns False even after every check has passed.
            If Not Me.CheckCrm(bRipristinaDocumento) Then Return False
            Return True


        Catch Err As Exception
            ' GestErrorCallThrow chooses between rethrowing the error as an NTSException and
            ' reporting it through a remote event and returning False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
                Return False
            End If
        End Try

    End Function

#End Region ' GESTIONE PAGINE

#End Region ' EasyLook Client


End Class
