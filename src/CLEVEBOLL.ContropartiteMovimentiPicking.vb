' Validates the CONTROP grid of up to twenty offset-account rows, handles column changes for the
' CONTROP, MOVMATR, MOVCLA and MOVCONA tables, and decides whether a linked picking or
' goods-receipt state blocks saving or deleting the document. Each column-change pair works
' through a marker string: the Before handler writes "COLUMN;" when the value is not really
' changing, and the After handler removes it and stops. Otherwise the After handler sets a
' has-changes flag, raises a GRIAGG refresh event and calls any per-column method found by
' reflection. CONTROP uses strCastPrevCelValue, and the three movement tables share
' strPrevCelValue. The two picking checks return True when the document must not be saved or
' deleted.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLE__APP
Imports SytaVan.CLDBAPPL

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    '--- Variabili di classe ---

    Public Overridable Function CastSalvaControp(ByVal bDelete As Boolean) As Boolean
        Dim i As Integer = 0
        Dim bReturn As Boolean = True
        Try
            Dim oRow As DataRow()
            ' Only added or currently modified rows are checked for a valid code, so unchanged
            ' rows accepted by an earlier call are not looked up again; rows with code 0 are
            ' skipped here and handled by the consecutiveness pass below.
            oRow = dsCastShared.Tables("CONTROP").Select(Nothing, Nothing, (DataViewRowState.Added Or DataViewRowState.ModifiedCurrent))
            For i = 0 To oRow.Length - 1
                If NTSCInt(oRow(i)("xx_ccontr")) <> 0 Then
                    ' The code must exist in TABCOVE for the current company; the first unknown
                    ' code raises a message and stops the save with False.
                    If Not oCldBoll.ValCodiceDb(NTSCInt(oRow(i)("xx_ccontr")).ToString, strDittaCorrente, "TABCOVE", "N", "", Nothing, "", "", "") Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666486932343750, "Codice Contropartita |" & NTSCInt(oRow(i)("xx_ccontr")).ToString & "| inesistente")))
                        Return False
                    End If
                End If
            Next i

            ' bInizio stays True while the leading rows carry a code; the first empty row clears
            ' it, and any coded row after that fails. Example: codes 5, 7, 0, 9 by xx_id clear the
            ' flag at the third row and fail at the fourth.
            Dim bInizio As Boolean = True
            Dim oCRow As DataRow
            ' All rows are taken in xx_id order, and the loop reads exactly indexes 0 to 19, so
            ' the table must hold at least twenty rows; rows beyond the twentieth are not checked.
            oRow = dsCastShared.Tables("CONTROP").Select("", "xx_id")
            For i = 0 To 19
                oCRow = oRow(i)

                If NTSCInt(oCRow("xx_ccontr")) = 0 Then
                    bInizio = False
                    ' An empty row is valid only if both amount columns are zero.
                    If (NTSCDec(oCRow("xx_impcont")) <> 0) Or (NTSCDec(oCRow("xx_impcontv")) <> 0) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666487221875000, "Gli importi devono essere uguali a 0 se non è impostato il codice CONTROPARTITA")))
                        Return False
                    End If
                Else
                    If Not bInizio Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128666487231718750, "Manca consecutività nel castelletto CONTROPARTITE.")))
                        Return False
                    End If
                End If
                oCRow = Nothing
            Next i

            ' Marking every row unchanged means the next call's existence check sees only edits
            ' made after this successful validation.
            dsCastShared.Tables("CONTROP").AcceptChanges()
            Return True
        Catch Err As Exception
            ' GestErrorCallThrow chooses between rethrowing as NTSException and sending the error
            ' as a remote event; in the second case the function ends with its default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Function
            End If
        End Try
    End Function

    Public Overridable Sub CastBeforeColUpdateCONTROP(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strError As String = ""

        Try
            ' An edit that leaves the text unchanged records "COLUMN;" so
            ' CastAfterColUpdateCONTROP recognises it and does nothing; the assignment replaces
            ' any earlier marker rather than appending to it.
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                strCastPrevCelValue = e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If

            ' A failed cell check becomes an NTSException, which the Catch below reports in the
            ' usual way, so the per-column method is not reached.
            If Not CheckCellaShort(e, strError) Then
                Throw New NTSException(strError)
            End If

            Dim oMethod As System.Reflection.MethodInfo
            Dim strName As String

            ' The target name is the prefix plus the lower-cased column name, e.g. xx_ccontr gives
            ' "CastBeforeColUpdateCONTROP_xx_ccontr"; GetMethod finds only public members with
            ' that exact case, and when none exists the change passes with no extra check.
            strName = "CastBeforeColUpdateCONTROP_" & e.Column.ColumnName.ToLower
            oMethod = Me.GetType.GetMethod(strName)

            If Not oMethod Is Nothing Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub
    Public Overridable Sub CastAfterColUpdateCONTROP(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            ' A marker left by the Before handler means the value did not change; exactly that
            ' "COLUMN;" entry is cut out, e.g. 11 characters for XX_IMPCONT, and the handler stops
            ' with no flag, event or per-column call.
            If strCastPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                strCastPrevCelValue = strCastPrevCelValue.Remove(strCastPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            ' Sets the change flag for the CONTROP grid, separate from bHasChangesET used by the
            ' movement tables.
            bDemoHasChanges = True

            ' The GRIAGG payload joins table and column with "§", e.g. "CONTROP§xx_impcont", for
            ' the receiver of the remote event to split.
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

            ' The row's pending edit is ended before the per-column After method runs, so that
            ' method works on a committed row.
            e.Row.EndEdit()
            e.Row.EndEdit()

            Dim oMethod As System.Reflection.MethodInfo
            Dim strName As String

            ' Same reflection dispatch as the Before handler, using the CastAfterColUpdateCONTROP_
            ' prefix.
            strName = "CastAfterColUpdateCONTROP_" & e.Column.ColumnName.ToLower
            oMethod = Me.GetType.GetMethod(strName)

            If Not oMethod Is Nothing Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_MOVMATR(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' While unloading or when validation is switched off, no check, marker or dispatch
        ' happens; the matching After handler exits on the same flags, so no marker is left
        ' behind.
        If bInUnload Then Exit Sub
        If bNonValidare Then Exit Sub
        Dim strError As String = ""

        Try
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                ' strPrevCelValue is shared with the MOVCLA and MOVCONA handlers, and this
                ' assignment overwrites whatever marker they left.
                strPrevCelValue = e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If

            ' The cell check runs only for real changes, and a failure is raised so the Catch
            ' reports it.
            If Not CheckCellaShort(e, strError) Then
                Throw New NTSException(strError)
            End If

            Dim oMethod As System.Reflection.MethodInfo
            Dim strName As String

            ' Per-column validators are looked up as BeforeColUpdate_MOVMATR_ plus the lower-cased
            ' column name; a missing method means no extra check.
            strName = "BeforeColUpdate_MOVMATR_" & e.Column.ColumnName.ToLower
            oMethod = Me.GetType.GetMethod(strName)

            If Not oMethod Is Nothing Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_MOVMATR(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        If bInUnload Then Exit Sub
        If bNonValidare Then Exit Sub
        Try
            ' Finding the marker means the Before handler saw no change, so the entry is removed
            ' and nothing is flagged or refreshed.
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            ' Any real change in the serial-number table marks the document as modified through
            ' bHasChangesET.
            bHasChangesET = True

            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

            e.Row.EndEdit()
            e.Row.EndEdit()

            Dim oMethod As System.Reflection.MethodInfo
            Dim strName As String

            ' After-change logic for a column lives in a public AfterColUpdate_MOVMATR_ method
            ' named with the lower-cased column name.
            strName = "AfterColUpdate_MOVMATR_" & e.Column.ColumnName.ToLower
            oMethod = Me.GetType.GetMethod(strName)

            If Not oMethod Is Nothing Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as BeforeColUpdate_MOVMATR for the MOVCLA table, writing its no-change marker
    ''' into the same shared strPrevCelValue.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_MOVCLA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        If bInUnload Then Exit Sub
        If bNonValidare Then Exit Sub
        Dim strError As String = ""

        Try
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                strPrevCelValue = e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If

            If Not CheckCellaShort(e, strError) Then
                Throw New NTSException(strError)
            End If

            Dim oMethod As System.Reflection.MethodInfo
            Dim strName As String

            ' The per-column validator must be named BeforeColUpdate_MOVCLA_ plus the lower-cased
            ' column name to be found.
            strName = "BeforeColUpdate_MOVCLA_" & e.Column.ColumnName.ToLower
            oMethod = Me.GetType.GetMethod(strName)

            If Not oMethod Is Nothing Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Consumes the marker written by BeforeColUpdate_MOVCLA; a real change sets bHasChangesET,
    ''' raises GRIAGG and dispatches by column name.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_MOVCLA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        If bInUnload Then Exit Sub
        If bNonValidare Then Exit Sub
        Try
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            bHasChangesET = True

            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

            e.Row.EndEdit()
            e.Row.EndEdit()

            Dim oMethod As System.Reflection.MethodInfo
            Dim strName As String

            strName = "AfterColUpdate_MOVCLA_" & e.Column.ColumnName.ToLower
            oMethod = Me.GetType.GetMethod(strName)

            If Not oMethod Is Nothing Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for the MOVCONA table, again sharing strPrevCelValue with the other movement
    ''' tables.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_MOVCONA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        If bInUnload Then Exit Sub
        If bNonValidare Then Exit Sub
        Dim strError As String = ""

        Try
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                strPrevCelValue = e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If

            If Not CheckCellaShort(e, strError) Then
                Throw New NTSException(strError)
            End If

            Dim oMethod As System.Reflection.MethodInfo
            Dim strName As String

            ' Validators for this table follow the BeforeColUpdate_MOVCONA_ naming, matched with
            ' exact case.
            strName = "BeforeColUpdate_MOVCONA_" & e.Column.ColumnName.ToLower
            oMethod = Me.GetType.GetMethod(strName)

            If Not oMethod Is Nothing Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Clears the MOVCONA marker on unchanged values; otherwise flags the document, refreshes and
    ''' calls any AfterColUpdate_MOVCONA_ column method.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_MOVCONA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        If bInUnload Then Exit Sub
        If bNonValidare Then Exit Sub
        Try
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            bHasChangesET = True

            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

            e.Row.EndEdit()
            e.Row.EndEdit()

            Dim oMethod As System.Reflection.MethodInfo
            Dim strName As String

            strName = "AfterColUpdate_MOVCONA_" & e.Column.ColumnName.ToLower
            oMethod = Me.GetType.GetMethod(strName)

            If Not oMethod Is Nothing Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
            Exit Sub
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the linked picking must block save or delete, and False when the document
    ''' may proceed, including when a data lookup fails.
    ''' </summary>
    Public Overridable Function ControlloStatoPicking(ByVal lIdPick As Integer) As Boolean
        Dim dttDati As New DataTable
        Try
            ' While bInCreaDocDaGnor is set, the picking state is not checked and the document is
            ' never blocked.
            If bInCreaDocDaGnor Then
                Return False
            End If

            ' Rows returned here are notes linked to the same picking; more than one means the
            ' picking is shared, so the document is locked.
            If Not oCldBoll.PickingConPiuNote(strDittaCorrente, lIdPick, dttDati) Then
                Return False
            End If
            If dttDati.Rows.Count <> 0 Then
                If dttDati.Rows.Count > 1 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128872768308826027, "Attenzione! Il documento selezionato risulta essere collegato ad un picking contenente diverse note di prelievo. Il documento non sarà modificabile/cancellabile.")))
                    Return True
                End If
            End If

            ' The same DataTable is passed again to receive the picking status; only its first row
            ' is read.
            If Not oCldBoll.StatoPickingRicevimento(strDittaCorrente, lIdPick, dttDati) Then
                Return False
            End If

            If dttDati.Rows.Count <> 0 Then
                ' Only closed states "G" and "S" let the document through; any other value, e.g.
                ' "N", means a terminal has taken the picking and the document is locked.
                If NTSCStr(dttDati.Rows(0).Item("tb_chiuso")) <> "G" And NTSCStr(dttDati.Rows(0).Item("tb_chiuso")) <> "S" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128872770874936200, "Attenzione! Per il documento selezionato è stato generato un picking e risulta essere stato preso in carico da un terminale. Non sarà possibile salvare o cancellare il documento.")))
                    Return True
                End If
            End If

            Return False
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Function
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True to block saving or deleting; it may also ask the user to delete an existing
    ''' picking or labels, and then clears et_vistato and et_idpick so the save can go on.
    ''' </summary>
    Public Overridable Function ControlloStatoRicevimento(ByVal lIdPick As Integer) As Boolean
        Dim dttDati As New DataTable
        Dim evnt As NTSEventArgs
        Try
            If bInCreaDocDaGnor Then
                Return False
            End If

            ' An id of 0 means no picking is linked, so there is nothing to check.
            If lIdPick = 0 Then Return False

            If Not oCldBoll.StatoPickingRicevimento(strDittaCorrente, lIdPick, dttDati) Then
                Return False
            End If
            If dttDati.Rows.Count <> 0 Then
                ' States "S" and "E" allow the save; every other state is examined further and
                ' reads the first row of dttET, so the header table must already hold a row.
                If NTSCStr(dttDati.Rows(0).Item("tb_chiuso")) <> "S" And NTSCStr(dttDati.Rows(0).Item("tb_chiuso")) <> "E" Then
                    If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "W" Then
                        ' For document type "W" the status is read again through the note check,
                        ' overwriting dttDati before its first row is tested.
                        If Not oCldBoll.CheckNotaPrelVistatoDB(strDittaCorrente, NTSCInt(dttET.Rows(0).Item("et_anno")), NTSCStr(dttET.Rows(0).Item("et_serie")), NTSCInt(dttET.Rows(0).Item("et_numdoc")), dttDati) Then
                            Return False
                        End If
                        ' Status "G" means a picking was generated for this note; answering YES
                        ' deletes it, resets the header to not approved with no picking id and
                        ' returns False so the save continues, while NO blocks it.
                        If NTSCStr(dttDati.Rows(0).Item("tb_chiuso")) = "G" Then
                            evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 129967740123593750, "Attenzione! Per questa nota di prelievo è già stato generato un picking." & vbNewLine & _
                                        "Per poter continuare con il salvataggio è prima necessario cancellare il vecchio picking." & vbNewLine & _
                                        "Procedere con la cancellazione del picking?"))
                            ThrowRemoteEvent(evnt)
                            If evnt.RetValue = "YES" Then
                                Call oCldBoll.CancellaTabellePickingRicevimento(strDittaCorrente, lIdPick)
                                dttET.Rows(0).Item("et_vistato") = "N" : dttET.Rows(0).Item("et_idpick") = 0
                                Return False
                            End If
                            Return True
                        Else
                            ' Any other status on a "W" note means receipt has started on a
                            ' terminal, so the document stays locked.
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129967740148437500, "Attenzione! Per il documento selezionato è iniziato il ricevimento da un terminale. Non sarà possibile salvare o cancellare il documento.")))
                            Return True
                        End If
                    Else
                        ' For types other than "W", any status besides "S" or "E" means receipt
                        ' has started, and the document is locked without asking.
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128872814243964488, "Attenzione! Per il documento selezionato è iniziato il ricevimento da un terminale. Non sarà possibile salvare o cancellare il documento.")))
                        Return True
                    End If
                End If
            Else
                ' With no picking status row, only types other than "W" are checked for load-unit
                ' labels already printed for receipt.
                If NTSCStr(dttET.Rows(0).Item("et_tipork")) <> "W" Then
                    If Not oCldBoll.RicevimentoEtichetteGenerate(strDittaCorrente, dttET, dttDati) Then
                        Return False
                    End If
                    If dttDati.Rows.Count <> 0 Then
                        ' Printed labels lock the document unless et_vistato is "E"; in that case
                        ' the user may delete the labels instead.
                        If NTSCStr(dttET.Rows(0).Item("et_vistato")) <> "E" Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129397263445156250, "Attenzione! La modifica del documento non è possibile in quanto risultano già stampate le etichette per il ricevimento merci." & vbNewLine & _
                                                                  "Procedere con la cancellazione delle etichette per poter modificare il documento.")))
                            Return True
                        Else
                            evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 129428351807352212, "Attenzione! Sono state stampate delle etichette delle unità di carico, ma non risulta che siano state prese in carico. " & vbNewLine & _
                                        "Per continuare con il salvataggio è necessario cancellare prima le etichette." & vbNewLine & _
                                        "Procedere con la cancellazione delle etichette e completare il salvataggio?"))
                            ThrowRemoteEvent(evnt)
                            If evnt.RetValue = "YES" Then
                                ' Deleting the labels must succeed before the header is reset to
                                ' not approved with picking id 0; if the deletion fails the method
                                ' returns False.
                                If Not oCldBoll.CancellaEtichetteUdC(dttET) Then
                                    Return False
                                End If
                                dttET.Rows(0).Item("et_vistato") = "N" : dttET.Rows(0).Item("et_idpick") = 0
                            Else
                                Return True
                            End If
                        End If
                    End If
                End If
            End If

            ' Reaching here means no blocking state was found or the user cleared it, so the
            ' document may be saved or deleted.
            Return False
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(Err, Me, "", oApp.InfoError, "", False)))
                Exit Function
            End If
        End Try
    End Function

End Class
