Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Math
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    Public Overridable Function AfterColUpdate_TESTAC_tm_orpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If Not bNoCambioDataContratto Then
                CaricaContrattiCliente()
            End If
        Catch ex As Exception

            ' The error is handled here and not rethrown, so the column change stays.
            Dim strErr As String = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)

        Finally
            ' Reset in Finally, even when loading throws, so a caller's suppression covers one
            ' date change only.
            bNoCambioDataContratto = False
        End Try
    End Function

    'Prima di stampare la PROFORMA a video/in pdf deve verificare che nel
    'rigo documento la causale magazzino = null e più in generale se gli
    'eventuali criteri della <causale> inseriti nel rigo I documenti
    'sembrano non quadrare ci deve essere l'evidenziazione come avviene
    'tramite tc_tm_cauces x il cliente e x i prezzi per ora non ci metto
    'la gestione del tasto F9 che cmq servirebbe se no rischia sempre
    'il problema di stampare una Proforma se qualche riga non soddisfa i
    'criteri di una FT. Attualmente stampa senza controllare niente e
    'questa è la causa del problema, perchè i criteri scritti nella causale
    'li prendiamo dalla Ft, mentre da una proforma "teorica" ci interessa che
    'venga editata solo 1 causale "nulla" generica.
    Public Overridable Function CheckCausaleProforma() As Boolean
        Dim i As Integer = 0
        Dim R As DataRow
        Dim dttTemp As DataTable
        Dim OG As CLEGROUPBY
        dttTemp = New DataTable
        OG = New CLEGROUPBY
        R = Nothing
        Try
            ' Only pro forma documents of type "A" are checked; every other document passes at
            ' once.
            If dttET.Rows(0)("et_tipork").ToString <> "A" Or dttET.Rows(0)("et_proforma").ToString = "N" Then Return True
            ' The header reason is read only when this table is empty; otherwise the rows already
            ' in it are checked. The line loop below reloads this same table, so its content after
            ' a run is the last line reason looked up.
            If dttTabucamTesta.Rows.Count = 0 Then oCldDocu.ValCodiceDb(dttET.Rows(0)("et_causale").ToString, strDittaCorrente, "TABCAUM", "N", "", dttTabucamTesta, "", "", "")
            If dttTabucamTesta.Rows.Count > 0 Then
                ' A "null" reason must have every counter flag at 0, none of the last cost, last
                ' price or last date flags set to "S", and tb_testci exactly one space. Any other
                ' value, even an empty string, rejects it.
                R = dttTabucamTesta.Rows(0)
                'se la causale di magazzino porta con se qualche tipo di evidenziazione non va bene. Vale il discorso
                'fatto anche per la FatturaElettronica: è la causale che mi indica l'aggiornamento dell'eventule magazzino per tutto il documento
                If NTSCInt(R("tb_esist")) <> 0 Or NTSCInt(R("tb_carfor")) <> 0 Or NTSCInt(R("tb_carpro")) <> 0 Or NTSCInt(R("tb_carvar")) <> 0 Or _
                           NTSCInt(R("tb_rescli")) <> 0 Or NTSCInt(R("tb_scacli")) <> 0 Or NTSCInt(R("tb_scapro")) <> 0 Or NTSCInt(R("tb_scavar")) <> 0 Or _
                           NTSCInt(R("tb_resfor")) <> 0 Or NTSCInt(R("tb_giaini")) <> 0 Or NTSCInt(R("tb_vcarfor")) <> 0 Or NTSCInt(R("tb_vcarpro")) <> 0 Or _
                           NTSCInt(R("tb_vcarvar")) <> 0 Or NTSCInt(R("tb_vrescli")) <> 0 Or NTSCInt(R("tb_vscacli")) <> 0 Or NTSCInt(R("tb_vscapro")) <> 0 Or _
                           NTSCInt(R("tb_vscavar")) <> 0 Or NTSCInt(R("tb_vresfor")) <> 0 Or NTSCInt(R("tb_vgiaini")) <> 0 Or R("tb_ultcos").ToString = "S" Or _
                           R("tb_ultpre").ToString = "S" Or R("tb_dtulcar").ToString = "S" Or R("tb_dtulsca").ToString = "S" Or _
                           NTSCInt(R("tb_causec")) <> 0 Or NTSCInt(R("tb_valoriz")) <> 0 Or R("tb_testci").ToString <> " " Or NTSCInt(R("tb_vvaloriz")) <> 0 Then
                    ' The event shows the message; returning False stops printing.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734886877337839, "Nelle fatture proforma la causale di magazzino deve essere 'NULLA', ovvero non deve aver impostato nessun flag. " & vbCrLf & "La causale '|" & dttET.Rows(0)("et_causale").ToString & "|' non soddisfa questi requisiti.")))
                    Return False
                End If
                R = Nothing
            End If
            ' Any line with a nonzero ec_npnum refers to a picking note, and that blocks printing.
            If dttEC.Select("ec_npnum <> 0").Length > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128665623586093750, "Nelle fatture proforma non devono essere presenti riferimenti alle note di prelievo.")))
                Return False
            End If
            'controllo poi se fra le righe documento ci sono tipologie causali diverse:
            'se questo è vero potrebbe anche essere che le causali selezionate ci siano quindi andrebbe analizzata ogni causale!
            For i = 0 To dttEC.Rows.Count - 1
                OG = New CLEGROUPBY()
                ' Cleared each pass so grouped rows do not pile up across iterations.
                dttTemp.Clear()
                'raggruppo le EC X EC_CAUSALE cosi per ogni causale faccio la verifica
                'del flag come sopra FINQUANDO solo 1 resta UG!!
                If Not OG.NTSGroupBy(dttEC, dttTemp, "ec_causale", "ec_causale <> 0", "ec_causale") Then Return False
                'quindi in dttTemp ho 1 riga per ogni causale riportata nelle EC
                For Each R In dttTemp.Rows
                    ' Each line reason other than 0 is looked up and held to the same rule as the
                    ' header.
                    Dim strCausRiga As String = R("ec_causale").ToString
                    oCldDocu.ValCodiceDb(strCausRiga, strDittaCorrente, "TABCAUM", "N", "", dttTabucamTesta, "", "", "")
                    If dttTabucamTesta.Rows.Count > 0 Then
                        R = dttTabucamTesta.Rows(0)
                        'se la causale di magazzino porta con se qualche tipo di evidenziazione non va bene. Vale il discorso
                        'fatto anche per la FatturaElettronica: è la causale che mi indica l'aggiornamento dell'eventule magazzino per tutto il documento
                        If NTSCInt(R("tb_esist")) <> 0 Or NTSCInt(R("tb_carfor")) <> 0 Or NTSCInt(R("tb_carpro")) <> 0 Or NTSCInt(R("tb_carvar")) <> 0 Or _
                                   NTSCInt(R("tb_rescli")) <> 0 Or NTSCInt(R("tb_scacli")) <> 0 Or NTSCInt(R("tb_scapro")) <> 0 Or NTSCInt(R("tb_scavar")) <> 0 Or _
                                   NTSCInt(R("tb_resfor")) <> 0 Or NTSCInt(R("tb_giaini")) <> 0 Or NTSCInt(R("tb_vcarfor")) <> 0 Or NTSCInt(R("tb_vcarpro")) <> 0 Or _
                                   NTSCInt(R("tb_vcarvar")) <> 0 Or NTSCInt(R("tb_vrescli")) <> 0 Or NTSCInt(R("tb_vscacli")) <> 0 Or NTSCInt(R("tb_vscapro")) <> 0 Or _
                                   NTSCInt(R("tb_vscavar")) <> 0 Or NTSCInt(R("tb_vresfor")) <> 0 Or NTSCInt(R("tb_vgiaini")) <> 0 Or R("tb_ultcos").ToString = "S" Or _
                                   R("tb_ultpre").ToString = "S" Or R("tb_dtulcar").ToString = "S" Or R("tb_dtulsca").ToString = "S" Or _
                                   NTSCInt(R("tb_causec")) <> 0 Or NTSCInt(R("tb_valoriz")) <> 0 Or R("tb_testci").ToString <> " " Or NTSCInt(R("tb_vvaloriz")) <> 0 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128665619270156250, "Nelle fatture proforma la causale di magazzino deve essere 'NULLA', ovvero non deve aver impostato nessun flag. " & vbCrLf & "La causale '|" & strCausRiga & "|' non soddisfa questi requisiti.")))
                            Return False
                        End If
                        R = Nothing
                    End If
                Next
            Next
            ' Reached when nothing rejected, also when the document has no lines.
            Return True
        Catch ex As Exception
            ' When the error is not rethrown, the function ends without a Return, so the caller
            ' gets False and printing stops.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overrides Function RipristinaDocumento() As Boolean
        Dim bTrovato As Boolean = False
        Try
            ' The lock is released only after the base restore returns; if it throws, the lock
            ' stays and the error path runs.
            MyBase.RipristinaDocumento()
            DocumentLockRemove()
            bHasChangesET = False
            Return True
        Catch ex As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
    End Function

End Class
