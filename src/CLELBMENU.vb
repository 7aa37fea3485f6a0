''' <summary>
''' Common services that the host hands to each entity as oCleComm: commercial conditions, units of
''' measure, accounting registrations, picking files and alerts.
''' </summary>
Public Class CLELBMENU

    Public oApp As CLE__APP
    ''' <summary>The data layer that these services read and write through.</summary>
    Public ocldBase As New CLD__BASE

    Public Sub New(ByVal App As CLE__APP)
        oApp = App
        ocldBase.Init(oApp)
    End Sub

    ''' <summary>The totals of a document header as computed before it is saved.</summary>
    Public Class OutTestata
    End Class

#Region " Condizioni commerciali e unità di misura "
    ''' <summary>
    ''' The commercial conditions of oCondComm.Input. Price (when bCalcolaPrezzo): the price of
    ''' the article in price list nListino valid at dtDatdoc (lc_datini) for the quantity
    ''' (lc_daquant, the highest not above dQuant); 0 when there is none. Discounts: the row of
    ''' SCONTI that fits the customer (so_conto), its class (so_clscan), the article (so_codart)
    ''' and its class (so_clascon) most closely, 0 / ' ' standing for any; all 0 when none fits.
    ''' </summary>
    Public Overridable Function CercaCondCommerciali(ByRef oCondComm As NTSCondCommerciali) As Boolean
        Dim dttCond As DataTable
        With oCondComm.Input
            oCondComm.OutputPrezzo.dPrezzo = 0
            If oCondComm.bCalcolaPrezzo Then
                dttCond = ocldBase.OpenRecordset("SELECT lc_prezzo FROM listini WHERE codditt = @p0 AND lc_codart = @p1 AND lc_listino = @p2" & _
                                                 " AND lc_datini <= @p3 AND lc_daquant <= @p4 ORDER BY lc_daquant DESC, lc_datini DESC LIMIT 1", _
                                                 .strDitta, .strCodart, .nListino, .dtDatdoc, .dQuant)
                If dttCond.Rows.Count > 0 Then oCondComm.OutputPrezzo.dPrezzo = CLN__STD.NTSCDec(dttCond.Rows(0)("lc_prezzo"))
            End If

            dttCond = ocldBase.OpenRecordset("SELECT * FROM sconti WHERE codditt = @p0 AND so_conto IN (0, @p1) AND so_clscan IN (0, @p2)" & _
                                             " AND so_codart IN (' ', @p3) AND so_clascon IN (0, @p4)" & _
                                             " ORDER BY so_conto DESC, so_codart DESC, so_clscan DESC, so_clascon DESC LIMIT 1", _
                                             .strDitta, .lConto, .nClscan, .strCodart, .nClascon)
            For i As Integer = 1 To 6
                oCondComm.OutputSconti.dSconti(i - 1) = If(dttCond.Rows.Count > 0, CLN__STD.NTSCDec(dttCond.Rows(0)("so_scont" & i.ToString)), 0)
            Next
        End With
        Return True
    End Function

    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmDa As String, _
                                           ByVal dQuant As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, _
                                           ByVal dMisura3 As Decimal, ByVal strUmA As String, ByRef dQuantOut As Decimal, _
                                           ByRef strErrore As String, Optional ByVal nDecimali As Integer = 0, _
                                           Optional ByVal strPar1 As String = ".", Optional ByVal strPar2 As String = ".", Optional ByVal dPar3 As Decimal = -1, _
                                           Optional ByVal strPar4 As String = ".", Optional ByVal dPar5 As Decimal = -1, Optional ByVal strPar6 As String = ".", _
                                           Optional ByVal strPar7 As String = ".") As Boolean
        ' Converts dQuant of strCodart from unit strUmDa to unit strUmA, rounded to nDecimali:
        ' between the article's first unit (ar_unmis) and its second (ar_unmis2), one of which is
        ' ar_conver2 of the first. The measures and the strPar/dPar options (every caller passes
        ' "." / -1) take no part. Another pair of units is refused with strErrore.
        Dim dttArt As DataTable = Nothing
        strErrore = ""
        If strUmDa = strUmA Then
            dQuantOut = CLN__STD.ArrDbl(dQuant, nDecimali)
            Return True
        End If
        ocldBase.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dttArt)
        If dttArt.Rows.Count > 0 AndAlso CLN__STD.NTSCDec(dttArt.Rows(0)("ar_conver2")) <> 0 Then
            With dttArt.Rows(0)
                If strUmDa = CLN__STD.NTSCStr(.Item("ar_unmis")) And strUmA = CLN__STD.NTSCStr(.Item("ar_unmis2")) Then
                    dQuantOut = CLN__STD.ArrDbl(dQuant / CLN__STD.NTSCDec(.Item("ar_conver2")), nDecimali)
                    Return True
                End If
                If strUmDa = CLN__STD.NTSCStr(.Item("ar_unmis2")) And strUmA = CLN__STD.NTSCStr(.Item("ar_unmis")) Then
                    dQuantOut = CLN__STD.ArrDbl(dQuant * CLN__STD.NTSCDec(.Item("ar_conver2")), nDecimali)
                    Return True
                End If
            End With
        End If
        strErrore = oApp.Tr(Me, 0, "Articolo |" & strCodart & "|: conversione da |" & strUmDa & "| a |" & strUmA & "| non prevista.")
        Return False
    End Function

    Public Overridable Function TrovaEsistDaXpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                                ByVal nMagaz2 As Integer, ByVal nLotto As Integer, ByVal nFase As Integer, _
                                                ByVal strUbicaz As String, ByVal dPar1 As Decimal, ByVal dPar2 As Decimal, _
                                                ByRef dDisponib As Decimal) As Decimal
        ' Stock on hand of an article in warehouse nMagaz at phase nFase: the quantities of its
        ' stock movements, each signed by the tb_esist (+1 load, -1 unload, 0 none) of its causale;
        ' a movement's second warehouse (mm_magaz2) counts with its second causale. A lot or a
        ' location, when given, narrows the movements. dDisponib gets the quantity held by picking
        ' notes (W) not yet evaded, which the callers take off for the net availability.
        ' nMagaz2, dPar1 and dPar2: every caller passes 0.
        Dim strFiltro As String = " AND mm_codart = @p1 AND mm_fase = @p3" & _
                                  If(nLotto <> 0, " AND mm_lotto = @p4", "") & If(strUbicaz.Trim <> "", " AND mm_ubicaz = @p5", "")
        Dim dttEsist As DataTable = ocldBase.OpenRecordset( _
            "SELECT (SELECT TOTAL(lp_quant) FROM (" & CLD__BASE.SqlMovimentiEsist("", "@p2", strFiltro) & ")) AS esist," & _
            " (SELECT TOTAL(mm_quant) FROM movmag WHERE codditt = @p0 AND mm_magaz = @p2 AND mm_tipork = 'W'" & _
            " AND mm_nprflevas <> 'S'" & strFiltro & ") AS impegnato", _
            strDitta, strCodart, nMagaz, nFase, nLotto, strUbicaz)
        dDisponib = CLN__STD.NTSCDec(dttEsist.Rows(0)("impegnato"))
        Return CLN__STD.NTSCDec(dttEsist.Rows(0)("esist"))
    End Function

    Public Overridable Function IsTerzista(ByVal strDitta As String, ByVal nMagaz As Integer) As Boolean
        ' A warehouse is a subcontractor's when its tb_flclavo is neither ' ' (own goods) nor "C"
        ' (others' goods held here); a warehouse that does not exist is not.
        Dim dttMaga As DataTable = Nothing
        If Not ocldBase.ValCodiceDb(nMagaz.ToString, strDitta, "TABMAGA", "N", "", dttMaga) Then Return False
        Return CLN__STD.NTSCStr(dttMaga.Rows(0)("tb_flclavo")) <> " " And CLN__STD.NTSCStr(dttMaga.Rows(0)("tb_flclavo")) <> "C"
    End Function
#End Region

#Region " Blocchi, registrazioni contabili "
    ''' <summary>
    ''' The blocks that the access configuration sets for the user on documents of type strTipork
    ''' of company strDitta (what may be seen, deleted, which causali used): the rows of ACCCONF
    ''' for the company, the type and the user (ac_tipo the kind of block, ac_codice its code).
    ''' </summary>
    Public Overridable Sub AccconfGetBlocchi(ByVal strDitta As String, ByVal strTipork As String, ByRef dttAccconf As DataTable)
        dttAccconf = ocldBase.OpenRecordset("SELECT ac_tipo, ac_codice FROM accconf WHERE codditt = @p0 AND ac_tipork = @p1 AND ac_opnome = @p2", _
                                            strDitta, strTipork, oApp.User.Nome)
    End Sub

    ''' <summary>
    ''' Whether series strSerie may be used for a new document: point-of-sale management (GPV)
    ''' working disconnected keeps some series for itself. GPV is a module the licence keeps off,
    ''' so every series may be used.
    ''' </summary>
    Public Overridable Function GPVDiscCheckSerieAbilitata(ByVal strDitta As String, ByVal strSerie As String) As Boolean
        Return True
    End Function

    Public Overridable Function TestPreCancellaRegistrazione(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                            ByVal strTipo As String, ByVal bSilent As Boolean, ByVal strMsg As String) As Boolean
        ' As TestPreCancellaRegistrazioneEx, without the due dates. These services raise no
        ' messages: the caller shows the reason it already holds (bSilent, strMsg).
        Return TestPreCancellaRegistrazioneEx(strDitta, strDatreg, lNumreg, strTipo, bSilent, strMsg, Nothing)
    End Function

    Public Overridable Function TestPreCancellaRegistrazioneEx(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                              ByVal strTipo As String, ByVal bSilent As Boolean, ByRef strMsg As String, _
                                                              ByRef dttScad As DataTable) As Boolean
        ' An accounting registration (pn_datreg, pn_numreg) may be cancelled unless one of its
        ' due dates is settled by another registration. dttScad gets the registration's settled
        ' due dates (those settled by itself too); strMsg the reason of a refusal. strTipo: every
        ' caller passes "N"; bSilent: the callers show strMsg themselves.
        If lNumreg = 0 Then Return True
        dttScad = ocldBase.OpenRecordset("SELECT * FROM scaden WHERE codditt = @p0 AND date(sc_datreg) = date(@p1) AND sc_numreg = @p2 AND sc_flsaldato = 'S'", _
                                         strDitta, CLN__STD.NTSCDate(strDatreg), lNumreg)
        For Each dtrScad As DataRow In dttScad.Rows
            If CLN__STD.NTSCDate(dtrScad("sc_dtsaldato")) <> CLN__STD.NTSCDate(strDatreg) Or CLN__STD.NTSCInt(dtrScad("sc_rgsaldato")) <> lNumreg Then
                strMsg = oApp.Tr(Me, 0, "La registrazione n° |" & lNumreg & "| del |" & strDatreg & "| ha la rata |" & CLN__STD.NTSCInt(dtrScad("sc_numrata")) & _
                                 "| della partita |" & CLN__STD.NTSCInt(dtrScad("sc_numpar")) & "| saldata dalla registrazione n° |" & CLN__STD.NTSCInt(dtrScad("sc_rgsaldato")) & _
                                 "| del |" & CLN__STD.NTSCDate(dtrScad("sc_dtsaldato")).ToShortDateString & "|: impossibile cancellarla.")
                Return False
            End If
        Next
        Return True
    End Function

    Public Overridable Function CancellaRegistrazione(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                     ByVal strTipo As String) As Boolean
        ' Removes the registration's journal rows and due dates, and reopens the due dates that it
        ' had settled. Number 0 is no registration. strTipo: every caller passes "N".
        If lNumreg = 0 Then Return True
        Dim dtDatreg As Date = CLN__STD.NTSCDate(strDatreg)
        ocldBase.IniziaTransazione()
        Try
            ocldBase.Esegui("DELETE FROM prinot WHERE codditt = @p0 AND date(pn_datreg) = date(@p1) AND pn_numreg = @p2", strDitta, dtDatreg, lNumreg)
            ocldBase.Esegui("DELETE FROM scaden WHERE codditt = @p0 AND date(sc_datreg) = date(@p1) AND sc_numreg = @p2", strDitta, dtDatreg, lNumreg)
            ocldBase.Esegui("UPDATE scaden SET sc_flsaldato = 'N', sc_dtsaldato = NULL, sc_rgsaldato = 0" & _
                            " WHERE codditt = @p0 AND date(sc_dtsaldato) = date(@p1) AND sc_rgsaldato = @p2", strDitta, dtDatreg, lNumreg)
            ocldBase.ChiudiTransazione(True)
        Catch
            ocldBase.ChiudiTransazione(False)
            Throw
        End Try
        Return True
    End Function
#End Region

#Region " Picking e alert "
    ''' <summary>
    ''' The directory of the picking files (PIK&lt;id&gt;.PIK), ending with its separator so that
    ''' a file name can follow: the exchange directory of GetAscServDir; "" when there is none.
    ''' </summary>
    Public Overridable Function GetPikDir() As String
        Dim strDir As String = GetAscServDir()
        If strDir = "" Then Return ""
        Return strDir.TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' The directory where the files are exchanged with the picking terminals (option
    ''' OPZIONI/AscServDir); "" when none is set: then no picking file is looked for or removed.
    ''' </summary>
    Public Overridable Function GetAscServDir() As String
        Return ocldBase.GetSettingBus("OPZIONI", ".", ".", "AscServDir", "", " ", "").Trim
    End Function

    Public Overridable Function CreaPicking(ByVal strProg As String, ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                           ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lIdPick As Integer, _
                                           ByVal bPar1 As Boolean, ByVal bPar2 As Boolean) As Boolean
        ' The picking file of a saved document for the terminals: PIK<number>.PIK in GetPikDir(),
        ' a line a row (row;article;quantity), under the next picking number, which the document
        ' then keeps in tm_idpick.
        Dim dttRighe As DataTable
        If GetPikDir() = "" Then Return False
        lIdPick = NTSCInt(ocldBase.OpenRecordset("SELECT MAX(tm_idpick) FROM testmag WHERE codditt = @p0", strDitta).Rows(0)(0)) + 1
        dttRighe = ocldBase.OpenRecordset("SELECT mm_riga, mm_codart, mm_quant FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 ORDER BY mm_riga", _
                                          strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Using swPick As New System.IO.StreamWriter(GetPikDir() & "PIK" & lIdPick.ToString("000000000") & ".PIK")
            For Each dtrRiga As DataRow In dttRighe.Rows
                swPick.WriteLine(dtrRiga("mm_riga").ToString & ";" & dtrRiga("mm_codart").ToString & ";" & NTSCDec(dtrRiga("mm_quant")).ToString(Globalization.CultureInfo.InvariantCulture))
            Next
        End Using
        ocldBase.Esegui("UPDATE testmag SET tm_idpick = @p0 WHERE codditt = @p1 AND tm_tipork = @p2 AND tm_anno = @p3 AND tm_serie = @p4 AND tm_numdoc = @p5", _
                        lIdPick, strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    Public Overridable Function CreaDynasetAlert() As DataTable
        ' The empty table an entity fills with the alerts to send: company and message.
        Dim dttAlert As New DataTable("ALERT")
        dttAlert.Columns.Add("codditt", GetType(String))
        dttAlert.Columns.Add("strMsg", GetType(String))
        Return dttAlert
    End Function

    Public Overridable Function Verifica_Genera_Alert(ByVal nTipo As Integer, ByVal strDitta As String, ByVal strProg As String, _
                                                     ByVal nEvento As Integer, ByVal nPar As Integer, ByVal dttAlert As DataTable) As Boolean
        ' Queues one alert per row of dttAlert for the program and event that raised it (the
        ' callers turn alerts on by their own option). nTipo: every caller passes 2; nPar 0.
        For Each dtrAlert As DataRow In dttAlert.Rows
            ocldBase.Esegui("INSERT INTO alert (codditt, al_prog, al_evento, al_msg, al_opnome, al_ultagg) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", _
                            CLN__STD.NTSCStr(dtrAlert("codditt")), strProg, nEvento, CLN__STD.NTSCStr(dtrAlert("strMsg")), oApp.User.Nome, Now)
        Next
        Return True
    End Function
#End Region

End Class
