' Runs the checks that must pass before a warehouse document can be deleted. They read the header
' row dttET, its lines dttEC and dttECIMP, the company row dttAnaz and the type row dttETC, and
' query the database through oCldBoll. TestPreCancellaTestmag runs its guards in order and stops
' at the first that fails: it raises a remote event with a translated message and returns False.
' It then calls the double analytic accounting check and the retail coupon and fidelity check. The
' CheckCa2 overloads also serve the modify and document-open paths, chosen by their flags. Every
' method handles exceptions the same way: it rethrows them as NTSException or reports them as an
' event, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLDutiStd
Imports System.Reflection

Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU

	'riferimenti alle classi generate da w_gs

#Region "Funzioni"

#Region "Cancella"

#Region "TestPreCancellaTestmag"
    '---------------------------------------------------------------------------------------
    ' Procedure : TestPreCancellaTestmag
    ' DateTime  : 01/03/2007 17:38
    ' Purpose   : perform actions before deleting a doc
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function TestPreCancellaTestmag() As Boolean

        Dim dr() As Global.System.Data.DataRow = Nothing
        Dim e As NTSEventArgs = Nothing

        Try

            ' A "W" document can't be deleted once any line in dttEC has a nonzero ec_nprquaeva.
            ' One such line is enough to refuse.
            If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "W" Then
                If dttEC.Select("ec_nprquaeva <> 0").Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128661129794531250, "Impossibile eliminare la Nota di prelievo in quanto possiede una o più righe con quantità evasa diversa da 0")))
                    Return False
                End If
            End If

            ' VB's And evaluates every operand, so IsRFsalvabile is called even for types other
            ' than "F". Only a saved "F" document (bNew False) that IsRFsalvabile rejects is
            ' blocked.
            If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "F" And IsRFsalvabile() = False And bNew = False Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128661130532812500, "Impossibile eliminare la Ricevuta fiscale in quanto è stata parzialmente o totalmente riemessa. E' possibile solo ripristinare")))
                Return False
            End If

            ' A locked document is always refused. bNonModificabileperPicking only chooses which
            ' message is shown.
            If bDocNonModificabile = True Then
                If bNonModificabileperPicking = True Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128661132793125000, "Impossibile eliminare il documento in quanto collegato ad un file di picking.")))
                    Return False
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128661133309843750, "Impossibile eliminare il documento per blocco con password nell'apertura.")))
                    Return False
                End If
            End If

            ' The empty Then branch lets a "W" document skip the date check when
            ' bConsModifNoteAnteChiusuraMag is set. Every other document goes through the Else
            ' branch.
            If dttET.Rows(0).Item("et_tipork").ToString = "W" And bConsModifNoteAnteChiusuraMag = True Then
            Else
                If bNew = False Then
                    ' The Original row version is read, so a date edited in this session can't
                    ' move the document past dtUlap. The bNew guard matters because an added row
                    ' has no Original version to read. The test is <=, so a stored date equal to
                    ' dtUlap is already refused.
                    If NTSCDate(dttET.Rows(0).Item("et_datdoc", Global.System.Data.DataRowVersion.Original)) <= dtUlap Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128661141092656250, "Impossibile cancellare il documento in quanto la data del documento è precedente o uguale alla data ultimo aggiornamento progressivi di magazzino; è consentito solo ripristinare")))
                        Return False
                    End If
                End If
            End If

            ' "CANC" tells the shared save/delete check that this is the delete path.
            If Accconf_CheckSalvaCancella("CANC") = False Then
                Return False
            End If

            If Not CheckCancelDocRiga(dttET.Rows(0).Item("et_tipork").ToString, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").tostring, NTSCInt(dttET.Rows(0).Item("et_numdoc")), 0) Then
                Return False
            End If

            ' Passing False, False, False selects the pure delete path, where the already-posted
            ' lookup runs. The ByRef flag is a literal here, so whatever the callee sets in it is
            ' discarded.
            If Me.TestPreCancellaTestmag_CheckCa2(False, False, False) = False Then
                Return False
            End If

            If Me.TestPreCancellaTestmag_GPV() = False Then
                Return False
            End If

            ' Assigning the function name sets the result. If an exception is reported as an event
            ' rather than thrown, the function returns its default, False.
            TestPreCancellaTestmag = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try

    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure : TestPreCancellaTestmag_CheckCa2
    ' DateTime  : 29/10/2014 15:42
    ' Purpose   : check contabilità analitica doppia in CG
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function TestPreCancellaTestmag_CheckCa2(ByVal bModifica As Boolean) As Boolean

        Try
            ' Forwards with bInApriDoc False and a throwaway blocking flag. Callers of this
            ' overload get only the Boolean result.
            TestPreCancellaTestmag_CheckCa2 = TestPreCancellaTestmag_CheckCa2(bModifica, False, False)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : TestPreCancellaTestmag_CheckCa2
    ' DateTime  : 02/12/2014 15:42
    ' Purpose   : check contabilità analitica doppia in CG
    '---------------------------------------------------------------------------------------
    '

    Public Overridable Function TestPreCancellaTestmag_CheckCa2(ByVal bModifica As Boolean, ByVal bInApriDoc As Boolean, ByRef bBloccoxCg As Boolean) As Boolean

        Dim arg As System.Collections.ArrayList = Nothing
        Dim retVal As Object = Nothing
        Dim sSqlIsCont As String = ""
        Dim myObjIsCont As Object = Nothing
        Dim sDocType As String = ""

        Try

            ' The parameters are packed in a list so a custom override can read them and change
            ' them. Index 2 is copied back as the ByRef flag, and retVal becomes the result.
            arg = New System.Collections.ArrayList(New Object() {bModifica, bInApriDoc, bBloccoxCg})
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), arg, retVal) Then
                bBloccoxCg = CBool(arg.Item(2))
                Return CBool(retVal)

            Else
                ' The flag is reset first, so every early True return below leaves it False.
                bBloccoxCg = False

                'se non c'è moduli supplementari CA saltare il check di seguito
                If Not ((lModuliSupDittaDitt And 128) <> 0) Then
                    Return True
                End If


                ' The document date is passed as a short date string. If its period is not managed
                ' in the double analytic accounting, nothing else is checked.
                If oCldBoll.CheckEsercizioInCa2(strDittaCorrente, NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString) = False Then
                    Return True
                End If

                'movimento controllato
                sDocType = NTSCStr(dttET.Rows(0).Item("et_tipork")).ToUpper
                ' Only types B, M, Z and T go on to the next checks. Their Case branch is empty
                ' and falls through past the Select, while every other type returns True.
                Select Case sDocType
                    Case "B", "M", "Z", "T"
                    Case Else
                        Return True
                End Select

                'check che il documento NON sia da contabilizzare in CG con contabilità analitica
                If dttEC.Select("xxo_codcacadd <> 0").Length = 0 And _
                    dttEC.Select("xxo_codcacadd2 <> 0").Length = 0 And _
                    dttEC.Select("xxo_codcacalv <> 0").Length = 0 And _
                    dttECIMP.Select("xxo_codcacadd <> 0").Length = 0 Then 'solo su eb_ecimp, riportati da LIQfatt se dittaCorrente è anche LiqCorr di LIQFatt, non sono citati direttamente nel criterio, infatti xxo = contoappoggio = et_centro da controllare con a,b,c
                    Return True
                End If

                'se movimento già contabilizzato in CG -> NO cambi
                If NTSCDate(dttAnaz.Rows(0).Item("tb_dtulaca")) >= NTSCDate(dttET.Rows(0).Item("et_datdoc")) Then
                    ' Reached when tb_dtulaca is on or after the document date. For example, a
                    ' document dated the same day as tb_dtulaca is already locked for both modify
                    ' and delete. The message embeds that date as a short date string.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129272025934716796, "Documento non modificabile/cancellabile: contiene dei collegamenti alla Contabilità analitica 'Duplice contabile' e la data del documento non è successiva alla data ultimo aggiornamento contabilità analitica indicata in anagrafica ditta (|" & NTSCDate(dttAnaz.Rows(0).Item("tb_dtulaca")).ToShortDateString & "|)")))
                    Return False
                End If

                '18106: check se documento non ancora contabilizzato (check da eseguire in modifica e cancella)
                If Not bModifica And Not bInApriDoc Then
                    ' The database lookup for already-posted analytic movements runs only on the
                    ' delete path, when both flags are False. A modification with bInApriDoc False
                    ' skips it.
                    If oCldBoll.TestCa2InCG(strDittaCorrente, NTSCStr(dttET.Rows(0).Item("et_tipork")), NTSCInt(dttET.Rows(0).Item("et_anno")), NTSCStr(dttET.Rows(0).Item("et_serie")), NTSCInt(dttET.Rows(0).Item("et_numdoc"))) Then 'ricerco in CG_MOVANAL
                        bBloccoxCg = True ' documento contabilizzato non cancellabile in nessun modo
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129272042813750000, "Documento non cancellabile: contiene dei collegamenti (tramite le causali di magazzino) alla Contabilità analitica 'Duplice contabile' ed il documento risulta essere già contabilizzato")))
                        Return False
                    End If
                End If
                If bInApriDoc Then
                    ' On document open the same lookup runs whatever bModifica is. It sets the
                    ' blocking flag and uses a message that still allows changes which don't
                    ' affect dimensions, quantities, prices, values or accrual dates.
                    If oCldBoll.TestCa2InCG(strDittaCorrente, NTSCStr(dttET.Rows(0).Item("et_tipork")), NTSCInt(dttET.Rows(0).Item("et_anno")), NTSCStr(dttET.Rows(0).Item("et_serie")), NTSCInt(dttET.Rows(0).Item("et_numdoc"))) Then 'ricerco in CG_MOVANAL
                        bBloccoxCg = True ' documento contabilizzato non cancellabile in nessun modo
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129762967646749300, "Documento non cancellabile e modificabile solo per tutto ciò che non fa variare le dimensioni di CA, quantità, prezzi, valore e date di competenza: contiene dei collegamenti (tramite le causali di magazzino) alla Contabilità analitica 'Duplice contabile' ed il documento risulta essere già contabilizzato")))
                        Return False
                    End If
                End If
            End If

            ' Reached when a custom override has handled the call, or when none of the blocking
            ' conditions applied.
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure : TestPreCancellaTestmag_GPV
    ' Purpose   : check coupon e fidelity
    '---------------------------------------------------------------------------------------
    '
    Public Overridable Function TestPreCancellaTestmag_GPV() As Boolean
        Try

            ' Documents flagged as coming from retail skip both checks entirely.
            If bDocDaRetail = True Then Return True

            ' The gift card and points lookups run only when the document type row in dttETC has
            ' tm_retail set to "S".
            If NTSCStr(dttETC.Rows(0).Item("tm_retail")) = "S" Then

                ' The company code is taken from the header's codditt column, not from
                ' strDittaCorrente. Finding a gift card movement refuses deletion before points
                ' are checked.
                If oCldBoll.VerificaMovimentoGiftCard(NTSCStr(dttET.Rows(0).Item("codditt")), NTSCStr(dttET.Rows(0).Item("et_tipork")), NTSCInt(dttET.Rows(0).Item("et_anno")), NTSCStr(dttET.Rows(0).Item("et_serie")), NTSCInt(dttET.Rows(0).Item("et_numdoc"))) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130124073031409419, "Nel documento è stata rilevata una Gift Card. Per procedere alla sua cancellazione è necessario usare il programma 'Gestione Punto Vendita'.")))
                    Return False
                End If

                ' Same key as the gift card lookup. A document that moves fidelity points can't be
                ' deleted here either.
                If oCldBoll.VerificaMovimentoPunti(NTSCStr(dttET.Rows(0).Item("codditt")), NTSCStr(dttET.Rows(0).Item("et_tipork")), NTSCInt(dttET.Rows(0).Item("et_anno")), NTSCStr(dttET.Rows(0).Item("et_serie")), NTSCInt(dttET.Rows(0).Item("et_numdoc"))) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130124087643524037, "Il documento movimenta dei punti. Per procedere alla sua cancellazione è necessario usare il programma 'Gestione Punto Vendita'.")))
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
