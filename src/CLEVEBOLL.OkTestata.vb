' Validates the header row of the document being edited before saving, held in row 0 of dttET, and
' returns True only when every check passes. Checks run in a fixed order and stop at the first
' failure: required codes, exemption versus VAT-included pricing, currency rate, two-warehouse
' causale, production-load rules and the Bolla/Fattura type's deposit and follow-invoice flags.
' Messages go to the caller through ThrowRemoteEvent, and some checks ask a YES/NO question
' instead. As side effects it may clear et_scorpo, fill dttTabucamTesta and set bSegueFatt.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLDUTTAZ
Imports SytaVan.CLDBASE
Imports SytaVan.CLEBASE
Imports SytaVan.CLDVEBOLL
Imports System.IO.Directory
Imports SytaVan.CLEUTIOFFICE
Imports SytaVan.CLEI18N
Imports SytaVan.CLEVEBEAN
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Remoting.Messaging
Imports System.Data

Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU

    ''' <summary>
    ''' Every failure path sets OkTestata to False and leaves through Exit Function or Exit Try. If
    ''' an exception is handled without rethrowing, the function also returns False, which is the
    ''' default for Boolean.
    ''' </summary>
    Public Overridable Function OkTestata() As Boolean

        ' Scratch table used for the TABMAGA lookup and then the TABTPBF lookup. The Finally block
        ' clears it whether the checks pass or fail.
        Dim dttC As New DataTable
        Try
            ' NTSCInt turns an empty or DBNull field into 0, so 0 means "not set". If any of the
            ' four codes is 0, the function stops before any table is read.
            If (NTSCInt(dttET.Rows(0).Item("et_conto")) = 0 _
                Or NTSCInt(dttET.Rows(0).Item("et_magaz")) = 0 _
                Or NTSCInt(dttET.Rows(0).Item("et_tipobf")) = 0 _
                Or NTSCInt(dttET.Rows(0).Item("et_causale")) = 0 _
            ) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222117187500, "Impostare prima il conto cliente/fornitore, il tipo Bolla/fattura, il codice magazzino e la causale contabile")))
                OkTestata = False
                Exit Function
            End If

            ' Applies only to new documents. An exemption code together with et_scorpo "S" forces
            ' the flag to "N". Retail documents must confirm this first; others only get a notice.
            If bNew And NTSCInt(dttET.Rows(0).Item("et_codese")) <> 0 And dttET.Rows(0).Item("et_scorpo").ToString = "S" Then
                If bDocDaRetail Then
                    Dim oEvent As New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130785661562704909, "Un documento in esenzione non può essere di tipo IVA inclusa (scorporo)." & vbNewLine & "Il flag 'scorporo' verrà deselezionato ed eventuali stampe dello scontrino saranno annullate." & vbNewLine & "Proseguire con l'operazione?"))
                    ThrowRemoteEvent(oEvent)
                    ' Any answer other than "YES" aborts before et_scorpo is changed, so the row
                    ' stays as the user entered it.
                    If oEvent.RetValue <> "YES" Then
                        OkTestata = False
                        Exit Try
                    End If
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523167576927500, "Un documento in esenzione non può essere di tipo IVA inclusa (scorporo). Il flag 'scorporo' verrà deselezionato.")))
                End If
                dttET.Rows(0).Item("et_scorpo") = "N"
            End If
            ' A currency code with a zero rate is rejected. For example, et_valuta 5 with
            ' et_cambio 0 fails, and et_valuta 0 skips the check.
            If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 And NTSCDec(dttET.Rows(0).Item("et_cambio")) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523168912287500, "Il cambio deve essere diverso da 0 quando è indicata la valuta")))
                OkTestata = False
                Exit Try
            End If

            ' dttTabucamTesta is loaded only when it is empty. A table filled by an earlier call
            ' is reused without a fresh lookup.
            If dttTabucamTesta.Rows.Count = 0 Then
                oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_causale")).ToString, strDittaCorrente, "TABCAUM", "N", , dttTabucamTesta)
            End If
            ' Reading Rows(0) assumes the causale was found; otherwise the exception lands in the
            ' Catch block. A non-zero tb_causec marks a causale that moves two warehouses, so
            ' et_magaz2 must be set.
            If NTSCInt(dttTabucamTesta.Rows(0).Item("tb_causec")) <> 0 And _
                NTSCInt(dttET.Rows(0).Item("et_magaz2")) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666580305468750, "Il magazzino secondario DI TESTATA è obbligatorio quando è stata selezionata una causale che movimenta 2 magazzini.")))
                OkTestata = False
                Exit Try
            End If

            ' Type "T" (production load) needs a production warehouse and causale and forbids a
            ' two-warehouse causale. Every other type needs both of those fields to be 0.
            If dttET.Rows(0).Item("et_tipork").ToString = "T" Then
                ' Unlike the general exemption rule above, this resets et_scorpo to "N" and still
                ' fails. The user sees the cleared flag and must confirm again.
                If bNew And dttET.Rows(0).Item("et_scorpo").ToString = "S" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523170610659500, "Impossibile emettere documenti di tipo 'Carico da produzione' di tipo iva compresa (scorporo). Il flag 'scorporo' verrà deselezionato.")))
                    dttET.Rows(0).Item("et_scorpo") = "N"
                    OkTestata = False
                    Exit Try
                End If
                If bNew And Not bTerzista And NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523173669033500, "Impossibile emettere documenti di tipo 'Carico da produzione' INTERNI in valuta")))
                    OkTestata = False
                    Exit Try
                End If
                If NTSCInt(dttET.Rows(0).Item("et_magimp")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523170290859500, "Codice magazzino scarico DI TESTATA obbligatorio per gli Scarichi a produzione")))
                    OkTestata = False
                    Exit Try
                End If
                If NTSCInt(dttET.Rows(0).Item("et_causcap")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666578969218750, "Causale magazzino impegni DI TESTATA obbligatoria per i Carichi di produzione.")))
                    OkTestata = False
                    Exit Try
                End If
                If NTSCInt(dttTabucamTesta.Rows(0).Item("tb_causec")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666579537343750, "Impossibile utilizzare causali di magazzino DI TESTATA doppie per i Carichi di produzioni.")))
                    OkTestata = False
                    Exit Try
                End If
                ' The account mismatch is only a warning and does not stop validation. Setting
                ' bNoMsgCongruenzaMagimp skips this lookup entirely.
                If Not bNoMsgCongruenzaMagimp Then
                    oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_magimp")).ToString, strDittaCorrente, "TABMAGA", "N", , dttC)
                    If dttC.Rows.Count > 0 Then
                        If NTSCInt(dttET.Rows(0).Item("et_conto")) <> NTSCInt(dttC.Rows(0).Item("tb_magconto")) Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666587255468750, "Il conto indicato in testata DOVREBBE essere uguale al conto associato al Magazzino impegni.")))
                        End If
                    End If
                End If
                ' Runs only when strNetProDB is not blank and the document is not being created
                ' silently. Only an explicit "NO" aborts; for example, a reply of "YES" continues.
                If strNetProDB.Trim <> "" And Not bInNuovoDocSilent Then
                    If bNew And Not bTerzista Then
                        Dim oNetProImportText As New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 129944417667382352, "ATTENZIONE: i carichi da produzione Interni dovrebbero essere importati da Net@Pro. Diversamente è possibile che lo stesso prodotto venga caricato 2 volte. Proseguire?"))
                        ThrowRemoteEvent(oNetProImportText)
                        If oNetProImportText.RetValue = "NO" Then OkTestata = False : Exit Try
                    End If
                End If
            Else
                If NTSCInt(dttET.Rows(0).Item("et_magimp")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666577458906250, "Il codice magazzino impegni DI TESTATA deve essere 0 per questo tipo di documento.")))
                    OkTestata = False
                    Exit Try
                End If
                If NTSCInt(dttET.Rows(0).Item("et_causcap")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666577537812500, "La causale di scarico di produzione DI TESTATA deve essere 0 per questo tipo di documento.")))
                    OkTestata = False
                    Exit Try
                End If
            End If

            ' An empty result means the type code does not exist in TABTPBF. All later checks read
            ' that type's row from dttC.
            oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_tipobf")).ToString, strDittaCorrente, "TABTPBF", "N", , dttC)
            If dttC.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666588735937500, "Il codice Tipo Bolla/Fattura inserito non è valido.")))
                OkTestata = False
                Exit Try
            End If
            ' With flag "S" (deposit), only types A, F, S and L are allowed, plus C on retail
            ' documents. For example, C passes when bDocDaRetail is True and fails when it is
            ' False.
            If dttC.Rows(0).Item("tb_flacconto").ToString = "S" Then
                If dttET.Rows(0).Item("et_tipork").ToString <> "A" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "F" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "S" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "L" _
                    And Not (dttET.Rows(0).Item("et_tipork").ToString = "C" And bDocDaRetail) _
                Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666589346250000, "Solo documenti 'Fatture immed. emesse', 'Ricevute fisc. emesse', 'Fatt. ric. fisc. emesse' e 'Fatture immed. ricevute' possono utilizzare un Tipo bolla/fattura di acconto.")))
                    OkTestata = False
                    Exit Try
                End If
            End If
            ' With flag "E" (settles a deposit), the allowed set widens to A, B, F, S, L, M and W,
            ' plus C on retail documents.
            If dttC.Rows(0).Item("tb_flacconto").ToString = "E" Then
                If dttET.Rows(0).Item("et_tipork").ToString <> "A" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "B" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "F" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "S" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "L" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "M" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "W" _
                    And Not (dttET.Rows(0).Item("et_tipork").ToString = "C" And bDocDaRetail) _
                Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666589940156250, "Solo documenti 'Fatture immed. emesse', 'D.D.T. emessi', 'Ricevute fisc. emesse', 'Fatt. ric. fisc. emesse', 'Fatture immed. ricevute', 'D.D.T. ricevuti' e 'Note di prelievo' possono utilizzare un Tipo bolla/fattura che evade un documento di acconto.")))
                    OkTestata = False
                    Exit Try
                End If
            End If

            ' lConclpriv is compared directly with the header account. For example, if both are
            ' 1000, deposit-related documents are refused.
            If (dttC.Rows(0).Item("tb_flacconto").ToString = "S" Or dttC.Rows(0).Item("tb_flacconto").ToString = "E") _
               And lConclpriv = NTSCInt(dttET.Rows(0).Item("et_conto")) _
            Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734886597361839, "Non è possibile emettere documenti di acconto, o che evadono acconti, a clienti privati generici ")))
                OkTestata = False
                Exit Try
            End If
            ' The private-customer test here also asks oCldBoll.IsClientePrivato, so accounts
            ' other than lConclpriv can be blocked.
            If (dttC.Rows(0).Item("tb_flresocl").ToString = "S" Or dttC.Rows(0).Item("tb_flresocl").ToString = "F") _
               And (lConclpriv = NTSCInt(dttET.Rows(0).Item("et_conto")) Or oCldBoll.IsClientePrivato(strDittaCorrente, NTSCInt(dttET.Rows(0).Item("et_conto")))) _
            Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666590868906250, "Non è possibile emettere documenti il cui Tipo bolla/fattura ha indicato 'Segue fattura' o 'Segue fattura ric. fiscale', a clienti privati generici ")))
                OkTestata = False
                Exit Try
            End If
            If dttC.Rows(0).Item("tb_flresocl").ToString = "F" Then
                If dttET.Rows(0).Item("et_tipork").ToString <> "B" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "F" _
                Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666591854531250, "Solo documenti 'D.D.T. emessi' e 'Ricevute fiscali' possono utilizzare un Tipo bolla/fattura con indicato 'Segue fatt. ric. fiscale'.")))
                    OkTestata = False
                    Exit Try
                End If
            End If
            ' bSegueFatt records whether the type has a follow-invoice flag ("S" or "F"). It is
            ' set only when every earlier check passed; an early exit leaves its previous value.
            If dttC.Rows(0).Item("tb_flresocl").ToString = "S" Or dttC.Rows(0).Item("tb_flresocl").ToString = "F" Then
                bSegueFatt = True
            Else
                bSegueFatt = False
            End If

            ' For new documents, the reset at the start has already set et_scorpo to "N" by the
            ' time this check runs.
            If NTSCInt(dttET.Rows(0).Item("et_codese")) > 0 And dttET.Rows(0).Item("et_scorpo").ToString = "S" And bNew Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666597868125000, "Un documento in esenzione non può essere di tipo IVA inclusa (scorporo).")))
                OkTestata = False
                Exit Try
            End If

            OkTestata = True

        Catch ex As Exception
            ' When GestErrorCallThrow is true, the error is rethrown as NTSException. Otherwise it
            ' is reported as an event and the function returns False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        Finally
            dttC.Clear()
        End Try

    End Function

End Class
