' Validation handlers run before a column of the document header row changes: each receives the
' row and the proposed value, checks codes against lookup tables through ValCodice or
' oCldBoll.ValCodiceDb, and fills dependent header fields. Several handlers also push the change
' down to the row tables dttEC or dttECIMP, after asking the user through a MSG_YESNO remote event
' and reading its RetValue. They share the header in row 0 of dttET, the account data in
' dttEt_conto, the row tables, dsShared and flags such as bNew, bInDuplicadoc and FRIENDLY. Every
' handler handles errors the same way: it either throws an NTSException or raises the formatted
' message as a remote event.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLT__APP
Imports SytaVan.CLN_SQL

Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU

    ''' <summary>
    ''' Returns False at once if the base handler rejects the change. Otherwise it rebuilds the
    ''' account-derived header fields and warns about side effects when one account is replaced by
    ''' another.
    ''' </summary>
    Overrides Function BeforeColUpdate_TESTA_et_conto(sender As Object, e As DataColumnChangeEventArgs) As Boolean
        Dim cTabMark As New DataTable
        Dim strTestci As String = ""
        Try
            If Not MyBase.BeforeColUpdate_TESTA_et_conto(sender, e) Then Return False

            ' The et_an* fields are blanked whatever the new account is, so nothing from the
            ' previous account survives.
            e.Row("et_andescr1") = ""
            e.Row("et_andescr2") = ""
            e.Row("et_anindir") = ""
            e.Row("et_ancitta") = ""
            e.Row("et_ancap") = ""
            e.Row("et_anprov") = ""
            e.Row("et_ancodfis") = ""

            ' The intrastat and payment-country fields are derived only when dttEt_conto holds a
            ' row; otherwise only the blanking above happens.
            If dttEt_conto.Rows.Count > 0 Then
                e.Row("et_codntra") = dttEt_conto.Rows(0)("an_codntra")

                ' Defaults are set first, so a document type outside the cases below still ends
                ' with et_intrarettif "N".
                e.Row("et_intrarettif") = "N"
                e.Row("et_paepag") = " "
                ' A non-zero an_codntra sends the document type to one of three et_intra values:
                ' "C" for A, B, C, N, E, S, W; "A" for M, L, J, T; "N" otherwise. Only types N and
                ' J also set et_intrarettif to "S", and only when FRIENDLY is off.
                If NTSCInt(dttEt_conto.Rows(0)("an_codntra")) <> 0 Then
                    Select Case dttET.Rows(0)("et_tipork").ToString

                        Case "A", "B", "C", "N", "E", "S", "W"
                            e.Row("et_intra") = "C"
                            If dttET.Rows(0)("et_tipork").ToString = "N" And Not FRIENDLY Then e.Row("et_intrarettif") = "S"

                        Case "M", "L", "J", "T"
                            e.Row("et_intra") = "A"
                            If dttET.Rows(0)("et_tipork").ToString = "J" And Not FRIENDLY Then e.Row("et_intrarettif") = "S"

                        Case Else
                            e.Row("et_intra") = "N"

                    End Select

                    If Not FRIENDLY Then e.Row("et_coderog") = "I"

                Else
                    e.Row("et_intra") = "N"
                End If

                ' The account's country code is kept for the TABSTAT lookup used when the account
                ' has no payment country.
                strTestci = NTSCStr(dttEt_conto.Rows(0)("an_stato")).Trim


                ' Padding then cutting forces exactly two characters: "F" gives "F ", "ITA" gives
                ' "IT", and an empty value gives two spaces, which the trimmed test below treats
                ' as empty.
                e.Row("et_paepag") = NTSCStr(dttEt_conto.Rows(0)("an_paepag")).PadRight(2).Substring(0, 2)
                If NTSCStr(e.Row("et_paepag")).Trim = "" Then
                    ' When the payment country is empty, an et_intra of "C" gives "IT". Any other
                    ' et_intra takes the first two characters of the country's tb_siglaiso, if
                    ' that is non-blank and FRIENDLY is off. If the lookup finds nothing, the two
                    ' spaces stay.
                    If NTSCStr(e.Row("et_intra")) = "C" Then
                        e.Row("et_paepag") = "IT"
                    Else
                        oCldBoll.ValCodiceDb(strTestci, strDittaCorrente, "TABSTAT", "S", "", cTabMark, "", "", "")
                        If cTabMark.Rows.Count > 0 Then
                            If NTSCStr(cTabMark.Rows(0)("tb_siglaiso")).Trim <> "" And Not FRIENDLY Then e.Row("et_paepag") = Left(NTSCStr(cTabMark.Rows(0)("tb_siglaiso")).Trim, 2)
                        End If
                    End If
                End If

            End If

            ' Runs only on a real switch: old 1001 to new 1002 enters, but old 0 to 1002 or 1001
            ' to 0 does not.
            If NTSCInt(e.Row("et_conto")) <> 0 And NTSCInt(e.ProposedValue) <> 0 And NTSCInt(e.Row("et_conto")) <> NTSCInt(e.ProposedValue) Then

                ' cTabMark is reused here for the new account's ANAGRA record, whose an_gescon
                ' decides the CONAI handling.
                oCldBoll.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "ANAGRA", "N", "", cTabMark, "", "", "")
                Dim strGescon As String = NTSCStr(cTabMark.Rows(0)("an_gescon")).ToUpper
                If strGescon = "S" Then
                    If dsShared.Tables("CORPO").Rows.Count > 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130377266123816846, "Attezione!" & vbCrLf & "Il nuovo conto indicato prevede una gestione del CONAI, mentre quello indicato no." & vbCrLf & "Per le righe già esistenti, al salvataggio del documento, non sarà creato il dettaglio CONAI relativo.")))
                    End If
                Else
                    ' A new account without CONAI handling empties the shared MOVCONA table, so no
                    ' CONAI detail from the old account remains.
                    dsShared.Tables("MOVCONA").Clear()
                    dsShared.Tables("MOVCONA").Dispose()
                    dsShared.Tables("MOVCONA").AcceptChanges()
                End If

                ' The warning needs all three conditions: not duplicating, message suppression
                ' off, and at least one row carrying an order or picking-note number.
                If Not bInDuplicadoc And Not bEliminaMessaggioCambioDatiTest And dttEC.Select("ec_ornum <> 0 OR ec_npnum <> 0").Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130433158995489140, "Attenzione!" & vbCrLf & "Il documento contiene dei riferimenti di evasione di ordini e/o note di prelievo collegate al vecchio cliente/fornitore." & vbCrLf & "Tali riferimenti verranno mantenuti!")))
                End If
            End If

            Return True
        Catch ex As Exception
            ' When no exception is thrown, the function ends without a Return, so Visual Basic
            ' yields the default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs on every exit, including the early Return False, leaving the lookup table
            ' empty.
            cTabMark.Clear()
        End Try
    End Function

    ''' <summary>
    ''' A zero value clears et_magaz2 and xx_causale without validation. A non-zero code is checked
    ''' in CAUM, after which its record is read from row 0 of dttTabucamTesta.
    ''' </summary>
    Overridable Function BeforeColUpdate_TESTA_et_causale(sender As Object, e As DataColumnChangeEventArgs) As Boolean
        Dim xx_TestciMa As New Integer
        Dim strTestciMa As String = ""
        Dim strModTestciMa As String = ""
        Try
            If (NTSCInt(e.ProposedValue) = 0) Then
                e.Row("et_magaz2") = 0
                e.Row("xx_causale") = ""
            Else
                If ValCodice(e, "CAUM", "xx_causale", oApp.Tr(Me, 128661422337500000, "Codice CAUSALE DI MAGAZZINO |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", dttTabucamTesta) Then
                    ' A zero tb_causec means the causale has no linked second causale, so the
                    ' second warehouse is cleared.
                    If NTSCInt(dttTabucamTesta.Rows(0)("tb_causec")) = 0 Then e.Row("et_magaz2") = 0
                    ' A failed Accconf check resets the proposed value to 0 and rejects the
                    ' change.
                    If Not Accconf_CheckBeforecolupdate("CA", NTSCInt(e.ProposedValue)) Then
                        e.ProposedValue = Fix(0)
                        Return False
                    End If

                    ' tb_testci is folded into groups: blank stays blank, A/B become "A", D/E
                    ' become "D", and any other value leaves "".
                    Select Case dttTabucamTesta.Rows(0)("tb_testci").ToString
                        Case " " : strTestciMa = " "
                        Case "A", "B" : strTestciMa = "A"
                        Case "D", "E" : strTestciMa = "D"
                    End Select

                    ' Propagation is offered only for a positive code, a document that already has
                    ' rows, and no duplication in progress.
                    If NTSCInt(e.ProposedValue) > 0 And dttEC.Rows.Count > 0 And Not bInDuplicadoc Then
                        Dim evnt As New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128734886791183839, "Modificare la causale di magazzino su tutte le righe di questo documento?"))
                        ThrowRemoteEvent(evnt)
                        If evnt.RetValue = "YES" Then
                            For xx_TestciMa = 0 To dttEC.Rows.Count - 1
                                ' With bModPM set, a row is skipped when it has a non-zero
                                ' ec_pmtaskid and its xxo_testci group differs from the header's.
                                ' For example, header group "A", row "E" with task 7 is skipped,
                                ' while the same row with task 0 is updated.
                                If bModPM Then
                                    strModTestciMa = ""
                                    Select Case dttEC.Rows(xx_TestciMa)("xxo_testci").ToString
                                        Case " " : strModTestciMa = " "
                                        Case "A", "B" : strModTestciMa = "A"
                                        Case "D", "E" : strModTestciMa = "D"
                                    End Select
                                    If Not (strTestciMa = strModTestciMa Or NTSCInt(dttEC.Rows(xx_TestciMa)("ec_pmtaskid")) = 0) Then Continue For
                                End If
                                dttEC.Rows(xx_TestciMa)("ec_causale") = NTSCInt(e.ProposedValue)

                                ' Each updated row copies tb_causec as ec_causale2. When tb_causec
                                ' is zero, ec_magaz2 is also cleared, mirroring the header.
                                If NTSCInt(dttTabucamTesta.Rows(0)("tb_causec")) = 0 Then
                                    dttEC.Rows(xx_TestciMa)("ec_causale2") = 0
                                    dttEC.Rows(xx_TestciMa)("ec_magaz2") = 0
                                Else
                                    dttEC.Rows(xx_TestciMa)("ec_causale2") = NTSCInt(dttTabucamTesta.Rows(0)("tb_causec"))
                                End If
                            Next
                        End If
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Overridable Function BeforeColUpdate_TESTA_et_causcap(sender As Object, e As DataColumnChangeEventArgs) As Boolean
        Dim cTabuc As New DataTable
        Dim xx_Testci As New Integer
        Try

            ' A non-zero value outside document type "T" is reset to 0 with a message. Validation
            ' below then runs on that 0.
            If dttET.Rows(0)("et_tipork").ToString <> "T" And NTSCInt(e.ProposedValue) <> 0 Then
                e.ProposedValue = Fix(0)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128662072983750000, "La causale per gli scarichi a produzione deve essere compilata solo nei documenti di tipo 'Carico a produzione'")))
            End If

            If ValCodice(e, "CAUM", "xx_causcap", oApp.Tr(Me, 128661422066562500, "Codice CAUSALE DI SCARICO A PRODUZIONE |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", cTabuc) Then
                If Not Accconf_CheckBeforecolupdate("CS", NTSCInt(e.ProposedValue)) Then
                    e.ProposedValue = Fix(0)
                    ' Assigning False to the function name before Exit Function is what makes the
                    ' call reject the change.
                    BeforeColUpdate_TESTA_et_causcap = False
                    Exit Function
                End If

                ' The prompt depends on dttEC having rows, but a Yes answer rewrites ec_causale on
                ' every row of dttECIMP.
                If NTSCInt(e.ProposedValue) > 0 And dttEC.Rows.Count > 0 Then
                    Dim evnt As New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128662068991718750, "Modificare la causale di magazzino (scarico a produzione) su tutte le righe di questo documento?"))
                    ThrowRemoteEvent(evnt)
                    If evnt.RetValue = "YES" Then
                        For xx_Testci = 0 To dttECIMP.Rows.Count - 1
                            dttECIMP.Rows(xx_Testci)("ec_causale") = NTSCInt(e.ProposedValue)
                        Next
                    End If
                End If
            End If

            BeforeColUpdate_TESTA_et_causcap = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Overridable Function BeforeColUpdate_TESTA_et_nregiva(sender As Object, e As DataColumnChangeEventArgs) As Boolean
        Dim strnUMERO As String = ""
        Try
            ' Only new documents get a protocol number here; existing documents keep theirs.
            If bNew Then
                strnUMERO = NTSCStr(dttET.Rows(0)("et_alfpro"))
                If strnUMERO = "" Then strnUMERO = " "
                If NTSCInt(e.ProposedValue) > 0 Then
                    ' The LegNuma key is "A", the series (blank becomes one space), then the
                    ' register as three digits. Series "B" with register 2 gives "AB002"; an empty
                    ' series gives "A 002". A register of zero or less sets et_numprot to 0.
                    e.Row("et_numprot") = oCldBoll.LegNuma(strDittaCorrente, "P", "A" & strnUMERO & NTSCInt(e.ProposedValue).ToString("000"), NTSCInt(dttET.Rows(0)("et_anno")), True)
                Else
                    e.Row("et_numprot") = Fix(0)
                End If
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Overridable Function BeforeColUpdate_TESTA_et_alfpro(sender As Object, e As DataColumnChangeEventArgs) As Boolean
        Dim strnUMERO As String = ""
        Dim tempstr As String = ""
        Try
            ' TestSerieMaxLen may return a shortened series, which then replaces the proposed
            ' value.
            tempstr = TestSerieMaxLen(NTSCStr(e.ProposedValue), False)
            If tempstr <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = tempstr
            End If
            If bNew Then
                strnUMERO = NTSCStr(e.ProposedValue)
                If strnUMERO = "" Then strnUMERO = " "
                ' Uses the new series with the register already in the header. Series "" with
                ' register 1 builds "A 001". The result is kept in lNumprot and strAlfpro and
                ' written straight into dttET row 0.
                lNumprot = oCldBoll.LegNuma(strDittaCorrente, "P", "A" & strnUMERO & NTSCInt(dttET.Rows(0)("et_nregiva")).ToString("000"), NTSCInt(dttET.Rows(0)("et_anno")), True)
                strAlfpro = strnUMERO
                dttET.Rows(0)("et_numprot") = lNumprot
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Overridable Function BeforeColUpdate_TESTA_et_codntra(sender As Object, e As DataColumnChangeEventArgs) As Boolean
        Try
            ' The result of ValCodice is ignored, so the change is accepted unless an exception
            ' occurs.
            ValCodice(e, "NTRA", "xx_codntra", oApp.Tr(Me, 128661399066562500, "Codice NATURA TRANSAZIONE |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Overridable Function BeforeColUpdate_TESTA_et_codport(sender As Object, e As DataColumnChangeEventArgs) As Boolean
        Try
            ' Unlike the numeric handlers, the code is formatted as its raw text in the message
            ' and passed with "S" instead of "N".
            ValCodice(e, "MPOR", "xx_codport", oApp.Tr(Me, 128661399652812500, "Codice TRASPORTO INTRASTAT '|" & e.ProposedValue.ToString & "|' non corretto"), "S", Nothing)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Overridable Function BeforeColUpdate_TESTA_et_codrsta(sender As Object, e As DataColumnChangeEventArgs) As Boolean
        Try
            ValCodice(e, "RSTA", "xx_codrsta", oApp.Tr(Me, 128661400446718750, "Codice REGIME STATISTICO |" & NTSCInt(e.ProposedValue).ToString & "| non corretto"), "N", Nothing)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


End Class
