' Checks that a document and the records it draws on have not changed in the database since they
' were loaded, before a save or a delete goes ahead. The header's stored last-update value is
' compared with the current one from oCldBoll. For tipork "T" a companion "U" document is checked
' the same way. Body rows linked to orders, NP documents and, for tipork "I", RF documents are
' then checked in that order. The first mismatch found raises a remote event with a message and
' returns False. True comes back only when every applicable check passes, and the shared result
' table is cleared on every exit.
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports System.Math
Imports SytaVan.CLE__APP

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region " TimeStamp Documenti "

    ''' <summary>
    ''' Returns True only if no check finds a change. strState equal to "D" picks the delete wording
    ''' for the two header checks; any other value picks the save wording, and the row checks ignore
    ''' it. If an exception is caught and not rethrown, the function ends without a Return, so
    ''' Visual Basic gives back the default False.
    ''' </summary>
    Public Overridable Function CheckTimeStamp(ByVal strState As String) As Boolean

        Dim strDocM As String
        ' One table is shared by every row check below: each GetTimeStampTestmag... call gets it,
        ' then its first row is read, and the Finally block clears it.
        Dim dttDocOrdin As New DataTable
        ' Holds the body rows found when a changed linked record is traced back to the body; only
        ' r(0) is ever read.
        Dim r() As DataRow = Nothing

        Try
            strDocM = ""
            '   Controllo ritorno
            ' Controllo timeStamp di Docu
            If Not bNew Then
                ' Skipped for new documents, which have no stored copy to compare. Compare returns
                ' non-zero for any difference, earlier or later. So a loaded et_ultagg one second
                ' older than the value now fetched for the same ditta, tipork, anno, serie and
                ' numdoc fails here.
                If DateTime.Compare(NTSCDate(dttET.Rows(0).Item("et_ultagg")), _
                                    oCldBoll.GetTimeStampTestmag(strDittaCorrente, _
                                            NTSCStr(dttET.Rows(0).Item("et_tipork")), _
                                            NTSCInt(dttET.Rows(0).Item("et_anno")), _
                                            NTSCStr(dttET.Rows(0).Item("et_serie")), _
                                            NTSCInt(dttET.Rows(0).Item("et_numdoc")))) <> 0 Then
                    ' Only the wording differs between delete and save; both branches return False
                    ' right after.
                    If strState = "D" Then
                        ' The message tells the user the only option is to restore, since the
                        ' loaded data is stale.
                        ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128523808025230000, _
                                         "Il documento che si cerca di eliminare è stato modificato da un altro utente o sessione. E' possibile solo ripristinare.")))
                    Else
                        ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128523810613114000, _
                                         "Il documento che si cerca di salvare è stato modificato da un altro utente o sessione. E' possibile solo ripristinare.")))
                    End If
                    ' Returning here stops every later check, so at most one message is raised per
                    ' call.
                    Return False
                End If
                ' Se c'è uno scarico a produzione controllo anche lui
                If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "T" Then
                    ' For tipork "T", dtTimeStampDocU is compared with the value fetched under
                    ' tipork "U" using the header's own anno, serie and numdoc. The two documents
                    ' are therefore expected to share year, series and number. This test runs only
                    ' for existing documents, inside the Not bNew block.
                    If DateTime.Compare(dtTimeStampDocU, _
                                        oCldBoll.GetTimeStampTestmag(strDittaCorrente, _
                                                                     "U", _
                                                                     NTSCInt(dttET.Rows(0).Item("et_anno")), _
                                                                     NTSCStr(dttET.Rows(0).Item("et_serie")), _
                                                                     NTSCInt(dttET.Rows(0).Item("et_numdoc")))) <> 0 Then
                        ' Same delete/save split as the header check, with text naming the
                        ' production unload document.
                        If strState = "D" Then
                            ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128523811414174000, _
                                             "Il documento (SCARICO A PRODUZIONE) che si cerca di eliminare è stato modificato da un altro utente o sessione. E' possibile solo ripristinare.")))
                        Else
                            ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128523811401070000, _
                                             "Il documento (SCARICO A PRODUZIONE) che si cerca di salvare è stato modificato da un altro utente o sessione. E' possibile solo ripristinare.")))
                        End If
                        ' Failing the companion document's check blocks the operation exactly like
                        ' a header failure.
                        Return False
                    End If
                End If
            End If
            '   Controllo righe Ordini
            'Ciclo sui corpi con ordini collegati
            If dttEC.Select("ec_ornum > 0").Length > 0 Then
                ' When this call returns False, the order check is passed over silently. When it
                ' returns True, any rows now in dttDocOrdin mark changed order lines.
                If oCldBoll.GetTimeStampTestmagOrdin(strDittaCorrente, dttEC, dttDocOrdin) Then
                    'Se anzichè word ho trovato un valore vuol dire che la riga di ordine a fianco è cambiata
                    If dttDocOrdin.Rows.Count > 0 Then
                        ' Builds a DataTable filter from the first changed order line to find the
                        ' body row pointing at it. Text keys go through CStrSQL, while year,
                        ' number and row are inserted as plain numbers. Only the first match is
                        ' used, so one message reports one line even if several changed.
                        r = dttEC.Select("ec_ortipo = " & CStrSQL(dttDocOrdin.Rows(0).Item("mo_tipork").ToString) & _
                                            " AND ec_oranno = " & dttDocOrdin.Rows(0).Item("mo_anno").ToString & _
                                            " AND ec_orserie = " & CStrSQL(dttDocOrdin.Rows(0).Item("mo_serie").ToString) & _
                                            " AND ec_ornum = " & dttDocOrdin.Rows(0).Item("mo_numord").ToString & _
                                            " AND ec_orriga = " & dttDocOrdin.Rows(0).Item("mo_riga").ToString)
                        ' For a new document the text asks only to remove and reselect the line.
                        ' For an existing one it also offers reopening the document.
                        If bNew Then
                            ' The order number is shown alone when ec_orserie is a single space,
                            ' and as number/series otherwise. For example, number 15 with series "
                            ' " gives 15, while series "A" gives 15/A. DescrTiporkOr supplies the
                            ' label for the order type.
                            ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668279728125000, _
                                             "La riga |" & r(0).Item("ec_orriga").ToString & _
                                             "| dell'|" & DescrTiporkOr(r(0).Item("ec_ortipo").ToString) & "| n° |" & IIf(r(0).Item("ec_orserie").ToString = " ", r(0).Item("ec_ornum").ToString, r(0).Item("ec_ornum").ToString & "/" & r(0).Item("ec_orserie").ToString).ToString & _
                                             "|" & _
                                             vbCrLf & _
                                             "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                             "| del corpo)" & _
                                             vbCrLf & _
                                             "è stata modificata da un'altra sessione o utente." & _
                                             vbCrLf & _
                                             "Eliminarla e riselezionarla.")))
                        Else
                            ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129670513651826689, _
                                             "La riga |" & r(0).Item("ec_orriga").ToString & _
                                             "| dell'|" & DescrTiporkOr(r(0).Item("ec_ortipo").ToString) & "| n° |" & IIf(r(0).Item("ec_orserie").ToString = " ", r(0).Item("ec_ornum").ToString, r(0).Item("ec_ornum").ToString & "/" & r(0).Item("ec_orserie").ToString).ToString & _
                                             "|" & _
                                             vbCrLf & _
                                             "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                             "| del corpo)" & _
                                             vbCrLf & _
                                             "è stata modificata da un'altra sessione o utente." & _
                                             vbCrLf & _
                                             "Eliminarla e riselezionarla oppure riaprire il documento.")))
                        End If
                        ' Any changed order line blocks the save.
                        Return False
                    End If
                End If
            End If
            'Ciclo sui corpi con ordini collegati Importati
            If dttET.Rows(0).Item("et_tipork").ToString = "T" Then
                ' Rows in dttECIMP are checked only for tipork "T"; their messages name both the
                ' unload row (ec_riga) and the linked load row (ec_prriga).
                If dttECIMP.Select("ec_ornum > 0").Length > 0 Then
                    ' Reuses dttDocOrdin, so any rows left by the previous order check are still
                    ' present when this call runs.
                    If oCldBoll.GetTimeStampTestmagOrdin(strDittaCorrente, dttECIMP, dttDocOrdin) Then
                        'Se anzichè word ho trovato un valore vuol dire che la riga di ordine a fianco è cambiata
                        If dttDocOrdin.Rows.Count > 0 Then
                            ' Same lookup as for the main body, but against dttECIMP, so r(0)
                            ' carries ec_prriga for the message.
                            r = dttECIMP.Select("ec_ortipo = " & CStrSQL(dttDocOrdin.Rows(0).Item("mo_tipork").ToString) & _
                                                " AND ec_oranno = " & dttDocOrdin.Rows(0).Item("mo_anno").ToString & _
                                                " AND ec_orserie = " & CStrSQL(dttDocOrdin.Rows(0).Item("mo_serie").ToString) & _
                                                " AND ec_ornum = " & dttDocOrdin.Rows(0).Item("mo_numord").ToString & _
                                                " AND ec_orriga = " & dttDocOrdin.Rows(0).Item("mo_riga").ToString)
                            ' Here an existing document gets the shorter text and a new one the
                            ' text that also offers reopening.
                            If Not bNew Then
                                ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668311053437500, _
                                                 "La riga |" & r(0).Item("ec_orriga").ToString & _
                                                 "| dell'|" & DescrTiporkOr(r(0).Item("ec_ortipo").ToString) & "| n° |" & IIf(r(0).Item("ec_orserie").ToString = " ", r(0).Item("ec_ornum").ToString, r(0).Item("ec_ornum").ToString & "/" & r(0).Item("ec_orserie").ToString).ToString & _
                                                 "|" & _
                                                 vbCrLf & _
                                                 "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                                 "| degli Scarichi a produzione" & _
                                                 vbCrLf & _
                                                 "collegata alla riga n° |" & r(0).Item("ec_prriga").ToString & _
                                                 "| del Carico a produzione)" & _
                                                 vbCrLf & _
                                                 "è stata modificata da un'altra sessione o utente." & _
                                                 vbCrLf & _
                                                 "Eliminarla e riselezionarla.")))
                            Else
                                ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129670531366466489, _
                                                 "La riga |" & r(0).Item("ec_orriga").ToString & _
                                                 "| dell'|" & DescrTiporkOr(r(0).Item("ec_ortipo").ToString) & "| n° |" & IIf(r(0).Item("ec_orserie").ToString = " ", r(0).Item("ec_ornum").ToString, r(0).Item("ec_ornum").ToString & "/" & r(0).Item("ec_orserie").ToString).ToString & _
                                                 "|" & _
                                                 vbCrLf & _
                                                 "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                                 "| degli Scarichi a produzione" & _
                                                 vbCrLf & _
                                                 "collegata alla riga n° |" & r(0).Item("ec_prriga").ToString & _
                                                 "| del Carico a produzione)" & _
                                                 vbCrLf & _
                                                 "è stata modificata da un'altra sessione o utente." & _
                                                 vbCrLf & _
                                                 "Eliminarla e riselezionarla oppure riaprire il documento.")))
                            End If
                            ' Stops at the first changed order line found among the imported rows.
                            Return False
                        End If
                    End If
                End If
            End If
            '   Controllo righe NP
            If dttEC.Select("ec_npnum > 0").Length > 0 Then
                ' Same pattern as the order check: a False return skips it, and a True return with
                ' rows means a linked NP line changed.
                If oCldBoll.GetTimeStampTestmagNotePrel(strDittaCorrente, dttEC, dttDocOrdin) Then
                    'Se anzichè word ho trovato un valore vuol dire che la riga di ordine a fianco è cambiata
                    If dttDocOrdin.Rows.Count > 0 Then
                        ' Matches on type, year, series, number and row of the NP line. mm_numdoc
                        ' maps to ec_npnum.
                        r = dttEC.Select("ec_nptipo = " & CStrSQL(dttDocOrdin.Rows(0).Item("mm_tipork").ToString) & _
                                            " AND ec_npanno = " & dttDocOrdin.Rows(0).Item("mm_anno").ToString & _
                                            " AND ec_npserie = " & CStrSQL(dttDocOrdin.Rows(0).Item("mm_serie").ToString) & _
                                            " AND ec_npnum = " & dttDocOrdin.Rows(0).Item("mm_numdoc").ToString & _
                                            " AND ec_npriga = " & dttDocOrdin.Rows(0).Item("mm_riga").ToString)
                        ' Existing documents get the shorter text; new ones also get the offer to
                        ' reopen.
                        If Not bNew Then
                            ' The NP number follows the same rule as order numbers: shown alone
                            ' when ec_npserie is a single space, otherwise as number/series.
                            ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668311027031250, _
                                             "La riga |" & r(0).Item("ec_npriga").ToString & _
                                             "| della Nota di prelievo n° |" & IIf(r(0).Item("ec_npserie").ToString = " ", r(0).Item("ec_npnum").ToString, r(0).Item("ec_npnum").ToString & "/" & r(0).Item("ec_npserie").ToString).ToString & _
                                             "|" & _
                                             vbCrLf & _
                                             "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                             "| del corpo)" & _
                                             vbCrLf & _
                                             "è stata modificata da un'altra sessione o utente." & _
                                             vbCrLf & _
                                             "Eliminarla e riselezionarla.")))
                        Else
                            ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129670518290194490, _
                                             "La riga |" & r(0).Item("ec_npriga").ToString & _
                                             "| della Nota di prelievo n° |" & IIf(r(0).Item("ec_npserie").ToString = " ", r(0).Item("ec_npnum").ToString, r(0).Item("ec_npnum").ToString & "/" & r(0).Item("ec_npserie").ToString).ToString & _
                                             "|" & _
                                             vbCrLf & _
                                             "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                             "| del corpo)" & _
                                             vbCrLf & _
                                             "è stata modificata da un'altra sessione o utente." & _
                                             vbCrLf & _
                                             "Eliminarla e riselezionarla oppure riaprire il documento.")))
                        End If
                        ' A changed NP line blocks the operation.
                        Return False
                    End If
                End If
            End If
            ' Same NP check repeated on dttECIMP, again only for tipork "T".
            If dttET.Rows(0).Item("et_tipork").ToString = "T" Then
                ' Skips the database call when no imported row has an NP link.
                If dttECIMP.Select("ec_npnum > 0").Length > 0 Then
                    ' dttDocOrdin may still hold rows from earlier checks in this call.
                    If oCldBoll.GetTimeStampTestmagNotePrel(strDittaCorrente, dttECIMP, dttDocOrdin) Then
                        If dttDocOrdin.Rows.Count > 0 Then
                            ' Finds the imported row linked to the changed NP line; r(0) supplies
                            ' ec_riga and ec_prriga for the message.
                            r = dttECIMP.Select("ec_nptipo = " & CStrSQL(dttDocOrdin.Rows(0).Item("mm_tipork").ToString) & _
                                                " AND ec_npanno = " & dttDocOrdin.Rows(0).Item("mm_anno").ToString & _
                                                " AND ec_npserie = " & CStrSQL(dttDocOrdin.Rows(0).Item("mm_serie").ToString) & _
                                                " AND ec_npnum = " & dttDocOrdin.Rows(0).Item("mm_numdoc").ToString & _
                                                " AND ec_npriga = " & dttDocOrdin.Rows(0).Item("mm_riga").ToString)
                            ' Wording is chosen on bNew exactly as in the main-body NP check.
                            If Not bNew Then
                                ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668321151562500, _
                                                 "La riga |" & r(0).Item("ec_npriga").ToString & _
                                                 "| della Nota di prelievo n° |" & IIf(r(0).Item("ec_npserie").ToString = " ", r(0).Item("ec_npnum").ToString, r(0).Item("ec_npnum").ToString & "/" & r(0).Item("ec_npserie").ToString).ToString & _
                                                 "|" & _
                                                 vbCrLf & _
                                                 "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                                 "| degli Scarichi a produzione" & _
                                                 vbCrLf & _
                                                 "collegata alla riga n° |" & r(0).Item("ec_prriga").ToString & _
                                                 "| del Carico a produzione)" & _
                                                 vbCrLf & _
                                                 "è stata modificata da un'altra sessione o utente." & _
                                                 vbCrLf & _
                                                 "Eliminarla e riselezionarla.")))
                            Else
                                ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129670532535251603, _
                                                 "La riga |" & r(0).Item("ec_npriga").ToString & _
                                                 "| della Nota di prelievo n° |" & IIf(r(0).Item("ec_npserie").ToString = " ", r(0).Item("ec_npnum").ToString, r(0).Item("ec_npnum").ToString & "/" & r(0).Item("ec_npserie").ToString).ToString & _
                                                 "|" & _
                                                 vbCrLf & _
                                                 "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                                 "| degli Scarichi a produzione" & _
                                                 vbCrLf & _
                                                 "collegata alla riga n° |" & r(0).Item("ec_prriga").ToString & _
                                                 "| del Carico a produzione)" & _
                                                 vbCrLf & _
                                                 "è stata modificata da un'altra sessione o utente." & _
                                                 vbCrLf & _
                                                 "Eliminarla e riselezionarla oppure riaprire il documento.")))
                            End If
                            ' Last exit for the production-related checks; the RF check below is
                            ' reached only if none of them failed.
                            Return False
                        End If
                    End If
                End If
            End If
            '   Controllo righe RF / FRF / FSP
            If dttET.Rows(0).Item("et_tipork").ToString = "I" Then
                ' Counts rows whose ec_prnum is positive; none means nothing to check.
                If dttEC.Select("ec_prnum > 0").Length > 0 Then
                    ' The returned keys use tm_ column names and carry no row number. So the match
                    ' below is on the whole document, not on one line.
                    If oCldBoll.GetTimeStampTestmagRicFisc(strDittaCorrente, dttEC, dttDocOrdin) Then
                        If dttDocOrdin.Rows.Count > 0 Then
                            ' Without a row filter, several body rows may match the same document;
                            ' r(0) is the first of them.
                            r = dttEC.Select("ec_prtipo = " & CStrSQL(dttDocOrdin.Rows(0).Item("tm_tipork").ToString) & _
                                                " AND ec_pranno = " & dttDocOrdin.Rows(0).Item("tm_anno").ToString & _
                                                " AND ec_prserie = " & CStrSQL(dttDocOrdin.Rows(0).Item("tm_serie").ToString) & _
                                                " AND ec_prnum = " & dttDocOrdin.Rows(0).Item("tm_numdoc").ToString)

                            ' Only types "F" and "S" get a prefix. Any other type leaves strDocM
                            ' empty, so the message starts at " n°".
                            Select Case r(0).Item("ec_prtipo").ToString
                                Case "F"
                                    strDocM = oApp.Tr(Me, 128668321839062500, _
                                                      "La RICEVUTA FISCALE")
                                Case "S"
                                    strDocM = oApp.Tr(Me, 128668321923593750, _
                                                      "La FATT. RICEVUTA FISCALE")
                            End Select

                            ' strDocM is prepended outside the Tr call, so the prefix and the rest
                            ' are handled separately.
                            If Not bNew Then
                                ' The number is formatted like the other messages: alone when
                                ' ec_prserie is a single space, otherwise number/series.
                                ThrowRemoteEvent(New SOLNONEXEventArgs("", strDocM & oApp.Tr(Me, 128668321125937500, _
                                                 " n° |" & IIf(r(0).Item("ec_prserie").ToString = " ", r(0).Item("ec_prnum").ToString, r(0).Item("ec_prnum").ToString & "/" & r(0).Item("ec_prserie").ToString).ToString & _
                                                 "|" & _
                                                 vbCrLf & _
                                                 "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                                 "| del corpo)" & _
                                                 vbCrLf & _
                                                 "è stata modificata da un'altra sessione o utente." & _
                                                 vbCrLf & _
                                                 "Eliminarla e riselezionarla.")))
                            Else
                                ' The variant for new documents also offers reopening the
                                ' document.
                                ThrowRemoteEvent(New SOLNONEXEventArgs("", strDocM & oApp.Tr(Me, 129670533282096687, _
                                                 " n° |" & IIf(r(0).Item("ec_prserie").ToString = " ", r(0).Item("ec_prnum").ToString, r(0).Item("ec_prnum").ToString & "/" & r(0).Item("ec_prserie").ToString).ToString & _
                                                 "|" & _
                                                 vbCrLf & _
                                                 "(nella riga n° |" & r(0).Item("ec_riga").ToString & _
                                                 "| del corpo)" & _
                                                 vbCrLf & _
                                                 "è stata modificata da un'altra sessione o utente." & _
                                                 vbCrLf & _
                                                 "Eliminarla e riselezionarla oppure riaprire il documento.")))
                            End If
                            ' A changed linked document of this kind blocks the operation like the
                            ' others.
                            Return False
                        End If
                    End If
                End If
            End If
            ' Reached only when every check that applied found no difference.
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the formatted error goes to the caller as a
            ' SOLNONEXException or is only raised as an event. In the second case the function
            ' then returns False.
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs on every exit, including the early Return False paths and exceptions, so no
            ' rows are left in the local table.
            dttDocOrdin.Clear()
        End Try
    End Function


#End Region

End Class
