Imports System.Data.Common

''' <summary>
''' Data layer of the sales document entity (CLEVEBOLL): reads and writes the document, its rows and
''' what they evade, on the SQLite database of CLE__APP.
''' </summary>
Public Class CLDVEBOLL
    Inherits CLD__BASE

#Region "Conto lavoro: aggiornamento MOVCLA"
    Public Overridable Function AggMovcla1(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttMovclaFase As DataTable) As Boolean
        ' Row nRiga of production load strTipork/nAnno/strSerie/lNumdoc (article CodartT, quantity
        ' QuantT) with the components unloaded for it (the "U" rows of the same number tied to it by
        ' mm_prriga): one row per component article (CodartU) with its quantity (SommaQuantU).
        dttMovclaFase = OpenRecordset("SELECT t.mm_codart AS CodartT, t.mm_quant AS QuantT, u.mm_codart AS CodartU, TOTAL(u.mm_quant) AS SommaQuantU" &
                                      " FROM movmag t INNER JOIN movmag u ON u.codditt = t.codditt AND u.mm_tipork = 'U' AND u.mm_anno = t.mm_anno" &
                                      " AND u.mm_serie = t.mm_serie AND u.mm_numdoc = t.mm_numdoc AND u.mm_prriga = t.mm_riga" &
                                      " WHERE t.codditt = @p0 AND t.mm_tipork = @p1 AND t.mm_anno = @p2 AND t.mm_serie = @p3 AND t.mm_numdoc = @p4 AND t.mm_riga = @p5" &
                                      " GROUP BY t.mm_codart, t.mm_quant, u.mm_codart ORDER BY u.mm_codart", strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga)
        Return True
    End Function

    Public Overridable Function AggMovcla2(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal strCodart As String, ByRef dttMmclz As DataTable) As Boolean
        ' The subcontracting loads (mm_cltipo ... mm_clriga) from which the component strCodart was
        ' unloaded for row nRiga of production load strTipork/nAnno/strSerie/lNumdoc (its "U" rows),
        ' in row order, with the quantity unloaded and the notes of the unload row.
        dttMmclz = OpenRecordset("SELECT u.mm_quant, u.mm_cltipo, u.mm_clanno, u.mm_clserie, u.mm_clnum, u.mm_clriga, u.mm_note" &
                                 " FROM movmag t INNER JOIN movmag u ON u.codditt = t.codditt AND u.mm_tipork = 'U' AND u.mm_anno = t.mm_anno" &
                                 " AND u.mm_serie = t.mm_serie AND u.mm_numdoc = t.mm_numdoc AND u.mm_prriga = t.mm_riga" &
                                 " WHERE t.codditt = @p0 AND t.mm_tipork = @p1 AND t.mm_anno = @p2 AND t.mm_serie = @p3 AND t.mm_numdoc = @p4 AND t.mm_riga = @p5" &
                                 " AND u.mm_codart = @p6 AND u.mm_clnum <> 0 ORDER BY u.mm_riga", strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga, strCodart)
        Return True
    End Function

    Public Overridable Function AggMovcla3(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strCltipo As String, ByVal nClanno As Integer, ByVal strClserie As String, ByVal lClnum As Integer, ByVal nClriga As Integer, ByVal bNew As Boolean, ByRef dttMmclFasez As DataTable) As Boolean
        ' What is still free on subcontracting load row strCltipo/nClanno/strClserie/lClnum/nClriga
        ' (QuantCla): its quantity plus the links of the saved documents to it (movcla, signed by
        ' mc_carscar). A stored document leaves out its own links: they are counted from memory.
        Dim strEscludi As String = ""
        If Not bNew Then strEscludi = " AND NOT (mc_outipo = @p6 AND mc_ouanno = @p7 AND mc_ouserie = @p8 AND mc_ounum = @p9)"
        dttMmclFasez = OpenRecordset("SELECT CAST(l.mm_quant + (SELECT TOTAL(mc_inquant * mc_carscar) FROM movcla WHERE movcla.codditt = l.codditt" &
                                     " AND mc_intipo = l.mm_tipork AND mc_inanno = l.mm_anno AND mc_inserie = l.mm_serie AND mc_innum = l.mm_numdoc" &
                                     " AND mc_inriga = l.mm_riga" & strEscludi & ") AS REAL) AS QuantCla FROM movmag l" &
                                     " WHERE l.codditt = @p0 AND l.mm_tipork = @p1 AND l.mm_anno = @p2 AND l.mm_serie = @p3 AND l.mm_numdoc = @p4 AND l.mm_riga = @p5",
                                     strDitta, strCltipo, nClanno, strClserie, lClnum, nClriga, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    Public Overridable Function AggMovcla4(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lCommeca As Integer, ByRef dttMovclaFase As DataTable) As Boolean
        ' The production loads (type "T", open or not) of article strCodart for job order lCommeca
        ' up to phase nFase: the quantity loaded per phase (QuantT).
        dttMovclaFase = OpenRecordset("SELECT mm_fase, TOTAL(mm_quant) AS QuantT FROM movmag WHERE codditt = @p0 AND mm_tipork = 'T'" &
                                      " AND mm_codart = @p1 AND mm_commeca = @p2 AND mm_fase <= @p3 GROUP BY mm_fase ORDER BY mm_fase",
                                      strDitta, strCodart, lCommeca, nFase)
        Return True
    End Function

    Public Overridable Function AggMovcla5(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strCodart As String, ByVal nFase As Integer, ByVal lCommeca As Integer, ByVal bNew As Boolean, ByRef dttMmclz As DataTable) As Boolean
        ' Quantity of article strCodart, phase nFase, job order lCommeca already given back worked
        ' (warehouse of type "C"/"X", causale of type "E") by the saved documents (QtaGiaResa). A
        ' stored document leaves out its own rows: they are counted from memory.
        Dim strSQL As String = "SELECT TOTAL(mm_quant) AS QtaGiaResa FROM movmag INNER JOIN tabcaum ON tb_codcaum = mm_causale INNER JOIN tabmaga ON tb_codmaga = mm_magaz" &
                               " WHERE movmag.codditt = @p0 AND mm_codart = @p1 AND mm_fase = @p2 AND mm_commeca = @p3 AND tabmaga.tb_flclavo IN ('C', 'X') AND tb_tipcaum = 'E'"
        If Not bNew Then strSQL &= " AND NOT (mm_tipork = @p4 AND mm_anno = @p5 AND mm_serie = @p6 AND mm_numdoc = @p7)"
        dttMmclz = OpenRecordset(strSQL, strDitta, strCodart, nFase, lCommeca, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    Public Overridable Function AggMovcla6(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lCommeca As Integer, ByRef dttMmclz As DataTable) As Boolean
        ' The components unloaded (the "U" rows tied by mm_prriga) for the production loads of
        ' article strCodart, phase nFase, job order lCommeca: quantity per component (QuantU).
        dttMmclz = OpenRecordset("SELECT u.mm_codart, TOTAL(u.mm_quant) AS QuantU" &
                                 " FROM movmag t INNER JOIN movmag u ON u.codditt = t.codditt AND u.mm_tipork = 'U' AND u.mm_anno = t.mm_anno" &
                                 " AND u.mm_serie = t.mm_serie AND u.mm_numdoc = t.mm_numdoc AND u.mm_prriga = t.mm_riga" &
                                 " WHERE t.codditt = @p0 AND t.mm_tipork = 'T' AND t.mm_codart = @p1 AND t.mm_fase = @p2 AND t.mm_commeca = @p3" &
                                 " GROUP BY u.mm_codart ORDER BY u.mm_codart", strDitta, strCodart, nFase, lCommeca)
        Return True
    End Function

    Public Overridable Function AggMovcla7(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strCodart As String, ByVal lCommeca As Integer, ByVal strDatdoc As String, ByVal bPerCommessa As Boolean, ByVal bNew As Boolean, ByRef dttMmclFasez As DataTable, ByVal bFiltroCliente As Boolean, ByVal lConto As Integer) As Boolean
        ' The subcontracting loads of component strCodart (warehouse of type "C", causale of type
        ' "C") dated up to strDatdoc, of job order lCommeca when bPerCommessa and of account lConto
        ' when bFiltroCliente, oldest first, keyed as links (mc_in...), with what is still free on
        ' each (QuantCar): as AggMovcla3.
        Dim strEscludi As String = ""
        If Not bNew Then strEscludi = " AND NOT (mc_outipo = @p1 AND mc_ouanno = @p2 AND mc_ouserie = @p3 AND mc_ounum = @p4)"
        Dim strSQL As String = "SELECT mm_tipork AS mc_intipo, mm_anno AS mc_inanno, mm_serie AS mc_inserie, mm_numdoc AS mc_innum, mm_riga AS mc_inriga," &
                               " CAST(mm_quant + (SELECT TOTAL(mc_inquant * mc_carscar) FROM movcla WHERE movcla.codditt = movmag.codditt" &
                               " AND mc_intipo = mm_tipork AND mc_inanno = mm_anno AND mc_inserie = mm_serie AND mc_innum = mm_numdoc AND mc_inriga = mm_riga" &
                               strEscludi & ") AS REAL) AS QuantCar" &
                               " FROM movmag INNER JOIN tabcaum ON tb_codcaum = mm_causale INNER JOIN tabmaga ON tb_codmaga = mm_magaz INNER JOIN testmag ON testmag.codditt = movmag.codditt" &
                               " AND tm_tipork = mm_tipork AND tm_anno = mm_anno AND tm_serie = mm_serie AND tm_numdoc = mm_numdoc" &
                               " WHERE movmag.codditt = @p0 AND mm_codart = @p5 AND tabmaga.tb_flclavo = 'C' AND tb_tipcaum = 'C' AND date(tm_datdoc) <= date(@p6)"
        If bPerCommessa Then strSQL &= " AND mm_commeca = @p7"
        If bFiltroCliente Then strSQL &= " AND tm_conto = @p8"
        dttMmclFasez = OpenRecordset(strSQL & " ORDER BY tm_datdoc, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga",
                                     strDitta, strTipork, nAnno, strSerie, lNumdoc, strCodart, CLN__STD.NTSCDate(strDatdoc), lCommeca, lConto)
        Return True
    End Function
#End Region

#Region "Conto lavoro: controlli e letture"
    Public Overridable Function CheckCancelDocRiga_Ctolavoro(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttMovclaCS As DataTable, ByRef dttEt As DataTable, ByRef dttEtImp As DataTable) As Boolean
        ' What other documents took from load strTipork/nAnno/strSerie/lNumdoc (row nRiga, every row
        ' when 0): their links in movcla, their rows naming it as subcontracting load and their rows
        ' naming it as production load.
        Return CheckScaricoMovcla(strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga, dttMovclaCS) AndAlso
               CheckScaricoMovcla1(strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga, dttEt) AndAlso
               CheckScaricoMovcla2(strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga, dttEtImp)
    End Function

    ''' <summary>
    ''' The MOVCLA links that unload the load row nRiga of the document (it is their mc_in* side):
    ''' dttWrk gets the unloading rows (mc_outipo, mc_ouanno, mc_ouserie, mc_ounum, mc_ouriga).
    ''' </summary>
    Public Overridable Function CheckCancelDocRiga_movcla(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttWrk As DataTable) As Boolean
        dttWrk = OpenRecordset("SELECT mc_outipo, mc_ouanno, mc_ouserie, mc_ounum, mc_ouriga FROM movcla WHERE codditt = @p0 AND mc_intipo = @p1 AND mc_inanno = @p2" &
                               " AND mc_inserie = @p3 AND mc_innum = @p4 AND mc_inriga = @p5 ORDER BY mc_ouanno, mc_ounum, mc_ouriga",
                               strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga)
        Return True
    End Function

    ''' <summary>
    ''' The rows of other documents that refer to the load row nRiga of the document through
    ''' mm_cltipo / mm_clanno / mm_clserie / mm_clnum / mm_clriga: dttWrk gets their keys
    ''' (mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga).
    ''' </summary>
    Public Overridable Function CheckCancelDocRiga_movcla2(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttWrk As DataTable) As Boolean
        dttWrk = OpenRecordset("SELECT mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga FROM movmag WHERE codditt = @p0 AND mm_cltipo = @p1 AND mm_clanno = @p2" &
                               " AND mm_clserie = @p3 AND mm_clnum = @p4 AND mm_clriga = @p5" &
                               " AND NOT (mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4) ORDER BY mm_anno, mm_numdoc, mm_riga",
                               strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga)
        Return True
    End Function

    ''' <summary>
    ''' For a production load ("T"): the rows of other documents that refer (mm_cl*) to the rows
    ''' of its "U" document that unload the components of row nRiga (mm_prriga = nRiga): dttWrk
    ''' gets their keys (mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga).
    ''' </summary>
    Public Overridable Function CheckCancelDocRiga_movcla3(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttWrk As DataTable) As Boolean
        dttWrk = OpenRecordset("SELECT s.mm_tipork, s.mm_anno, s.mm_serie, s.mm_numdoc, s.mm_riga FROM movmag u INNER JOIN movmag s ON s.codditt = u.codditt" &
                               " AND s.mm_cltipo = u.mm_tipork AND s.mm_clanno = u.mm_anno AND s.mm_clserie = u.mm_serie AND s.mm_clnum = u.mm_numdoc AND s.mm_clriga = u.mm_riga" &
                               " WHERE u.codditt = @p0 AND u.mm_tipork = 'U' AND u.mm_prtipo = @p1 AND u.mm_anno = @p2 AND u.mm_serie = @p3 AND u.mm_numdoc = @p4 AND u.mm_prriga = @p5" &
                               " AND NOT (s.mm_anno = @p2 AND s.mm_serie = @p3 AND s.mm_numdoc = @p4 AND s.mm_tipork IN (@p1, 'U')) ORDER BY s.mm_anno, s.mm_numdoc, s.mm_riga",
                               strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga)
        Return True
    End Function

    Public Overridable Function CheckScaricoMovcla(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttTmp As DataTable) As Boolean
        ' The links (movcla) of the documents that unloaded from load row nRiga (every row when 0)
        ' of strTipork/nAnno/strSerie/lNumdoc: mc_outipo ... mc_ouriga.
        dttTmp = OpenRecordset("SELECT mc_outipo, mc_ouanno, mc_ouserie, mc_ounum, mc_ouriga FROM movcla" &
                               " WHERE codditt = @p0 AND mc_intipo = @p1 AND mc_inanno = @p2 AND mc_inserie = @p3 AND mc_innum = @p4 AND (@p5 = 0 OR mc_inriga = @p5)" &
                               " ORDER BY mc_outipo, mc_ouanno, mc_ouserie, mc_ounum, mc_ouriga", strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga)
        Return True
    End Function

    Public Overridable Function CheckScaricoMovcla1(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttTmp As DataTable) As Boolean
        ' The rows of other documents that name row nRiga (every row when 0) of strTipork/nAnno/
        ' strSerie/lNumdoc as their subcontracting load (mm_cl...).
        dttTmp = OpenRecordset("SELECT mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga FROM movmag" &
                               " WHERE codditt = @p0 AND mm_cltipo = @p1 AND mm_clanno = @p2 AND mm_clserie = @p3 AND mm_clnum = @p4 AND (@p5 = 0 OR mm_clriga = @p5)" &
                               " ORDER BY mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga", strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga)
        Return True
    End Function

    Public Overridable Function CheckScaricoMovcla2(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttTmp As DataTable) As Boolean
        ' The rows of other documents that name row nRiga (every row when 0) of strTipork/nAnno/
        ' strSerie/lNumdoc as their production load (mm_cc...).
        dttTmp = OpenRecordset("SELECT mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga FROM movmag" &
                               " WHERE codditt = @p0 AND mm_cctipo = @p1 AND mm_ccanno = @p2 AND mm_ccserie = @p3 AND mm_ccnum = @p4 AND (@p5 = 0 OR mm_ccriga = @p5)" &
                               " ORDER BY mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga", strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga)
        Return True
    End Function

    Public Overridable Function CheckInAvlavp(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal nRigaa As Integer) As Boolean
        ' True when the production load is recorded in the processing progress (AVLAVP); a 0
        ' year, line or processing line matches any.
        Return OpenRecordset("SELECT 1 FROM avlavp WHERE codditt = @p0 AND av_tipork = @p1 AND (@p2 = 0 OR av_anno = @p2) AND av_serie = @p3 AND av_numdoc = @p4" &
                             " AND (@p5 = 0 OR av_riga = @p5) AND (@p6 = 0 OR av_rigaa = @p6) LIMIT 1",
                             strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga, nRigaa).Rows.Count > 0
    End Function

    Public Overridable Function ClavGetDatiRiga(ByVal strDitta As String, ByVal strCltipo As String, ByVal nClanno As Integer, ByVal strClserie As String, ByVal lClnum As Integer, ByVal nClriga As Integer, ByRef dttTmp As DataTable) As Boolean
        ' Job order (mm_commeca, its description xx_commeca from COMMESS), sub-order and lot (as
        ' text, xx_lottox: "" for none) of load row strCltipo/nClanno/strClserie/lClnum/nClriga.
        ' False when the row does not exist.
        dttTmp = OpenRecordset("SELECT m.mm_commeca, IFNULL(c.co_descr1, '') AS xx_commeca, m.mm_subcommeca," &
                               " CASE WHEN m.mm_lotto = 0 THEN '' ELSE CAST(m.mm_lotto AS TEXT) END AS xx_lottox FROM movmag m" &
                               " LEFT JOIN commess c ON c.codditt = m.codditt AND c.co_comme = m.mm_commeca" &
                               " WHERE m.codditt = @p0 AND m.mm_tipork = @p1 AND m.mm_anno = @p2 AND m.mm_serie = @p3 AND m.mm_numdoc = @p4 AND m.mm_riga = @p5",
                               strDitta, strCltipo, nClanno, strClserie, lClnum, nClriga)
        Return dttTmp.Rows.Count > 0
    End Function

    Public Overridable Sub ClavGetTmDatdoc(ByVal strDitta As String, ByVal strCltipo As String, ByVal nClanno As Integer, ByVal strClserie As String, ByVal lClnum As Integer, ByVal nClriga As Integer, ByRef dttTmp As DataTable)
        ' Load row strCltipo/nClanno/strClserie/lClnum/nClriga with its document's reference, open
        ' item and account (tm_riferim, tm_annpar, tm_alfpar, tm_numpar, tm_datpar, tm_conto, its
        ' name xx_desconto) and the row's job order, lot, descriptions and notes (as ClavGetDatiRiga,
        ' with mm_descr, mm_desint, mm_note). No row when it does not exist.
        dttTmp = OpenRecordset("SELECT t.tm_riferim, t.tm_annpar, t.tm_alfpar, t.tm_numpar, t.tm_datpar, t.tm_conto, IFNULL(a.an_descr1, '') AS xx_desconto," &
                               " m.mm_commeca, IFNULL(c.co_descr1, '') AS xx_commeca, m.mm_subcommeca," &
                               " CASE WHEN m.mm_lotto = 0 THEN '' ELSE CAST(m.mm_lotto AS TEXT) END AS xx_lottox, m.mm_descr, m.mm_desint, m.mm_note" &
                               " FROM movmag m INNER JOIN testmag t ON t.codditt = m.codditt AND t.tm_tipork = m.mm_tipork AND t.tm_anno = m.mm_anno" &
                               " AND t.tm_serie = m.mm_serie AND t.tm_numdoc = m.mm_numdoc" &
                               " LEFT JOIN anagra a ON a.codditt = t.codditt AND a.an_conto = t.tm_conto" &
                               " LEFT JOIN commess c ON c.codditt = m.codditt AND c.co_comme = m.mm_commeca" &
                               " WHERE m.codditt = @p0 AND m.mm_tipork = @p1 AND m.mm_anno = @p2 AND m.mm_serie = @p3 AND m.mm_numdoc = @p4 AND m.mm_riga = @p5",
                               strDitta, strCltipo, nClanno, strClserie, lClnum, nClriga)
    End Sub

    Public Overridable Sub ClavGetTmDatdoc(ByVal strDitta As String, ByVal strCltipo As String, ByVal nClanno As Integer, ByVal strClserie As String, ByVal lClnum As Integer, ByRef dttTmp As DataTable)
        ' Reference and open item of load document strCltipo/nClanno/strClserie/lClnum (tm_riferim,
        ' tm_annpar, tm_alfpar, tm_numpar, tm_datpar). No row when it does not exist.
        dttTmp = OpenRecordset("SELECT tm_riferim, tm_annpar, tm_alfpar, tm_numpar, tm_datpar FROM testmag" &
                               " WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4",
                               strDitta, strCltipo, nClanno, strClserie, lClnum)
    End Sub
#End Region

#Region "Apertura documento"
    ''' <summary>
    ''' Loads document strTipoDoc/nAnno/strSerie/lNumdoc into a new ds, one table per database
    ''' table under its name (TESTMAG, TESTMAGC, MOVMAG, MOVMAGIMP, LAVCENT, MOVCLA, MOVMATR,
    ''' MOVCONA, SCHETRASP); number 0 gives them empty. MOVMAGIMP holds the rows of the "U"
    ''' document that goes with a "T" one (MOVMATR its serial numbers too), and is empty for the
    ''' other types. The unbound columns that the entity sets before adding the others come with
    ''' the tables. The licensed tables (MOVMAGTC, MOVMAGIMPTC, PROESEC) are not loaded:
    ''' bModTCO and bModPM are never on. Rows come in line order (nOrdrig is always 0).
    ''' </summary>
    Public Overridable Function ApriDocumento(ByVal strDitta As String, ByVal bNew As Boolean, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef ds As DataSet, ByVal bModTCO As Boolean, ByVal bModPM As Boolean, ByVal nOrdrig As Integer) As Boolean
        Dim dtt As DataTable
        ' No document has an empty type, so for types other than "T" MOVMAGIMP stays empty.
        Dim strTipoImp As String = If(strTipoDoc = "T", "U", "")

        ds = New DataSet

        dtt = OpenRecordset("SELECT * FROM testmag WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4",
                            strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        dtt.Columns.Add("xx_tipo", GetType(String))
        dtt.Columns.Add("xx_conto", GetType(String))
        dtt.TableName = "TESTMAG"
        ds.Tables.Add(dtt)

        dtt = OpenRecordset("SELECT * FROM testmagc WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4",
                            strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        dtt.TableName = "TESTMAGC"
        ds.Tables.Add(dtt)

        For Each strTabella As String In {"MOVMAG", "MOVMAGIMP"}
            dtt = OpenRecordset("SELECT * FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 ORDER BY mm_riga",
                                strDitta, If(strTabella = "MOVMAG", strTipoDoc, strTipoImp), nAnno, strSerie, lNumdoc)
            For Each strCol As String In {"xxo_pmqtadisda", "xxo_pmvaldisda", "xxo_pmqtares", "xxo_pmvalres", "xxo_pmqtarim", "xxo_pmvalrim"}
                dtt.Columns.Add(strCol, GetType(Decimal))
            Next
            For Each strCol As String In {"xxo_pmtaskid", "xxo_darave", "xxo_prevgrup", "xxo_gestcost"}
                dtt.Columns.Add(strCol, GetType(String))
            Next
            dtt.TableName = strTabella
            ds.Tables.Add(dtt)
        Next

        ' The processing rows come with the warehouse of their work centre (xx_magterz).
        dtt = OpenRecordset("SELECT lavcent.*, tb_magterz AS xx_magterz FROM lavcent LEFT JOIN tabcent ON tabcent.codditt = lavcent.codditt AND tb_codcent = lce_codcent" &
                            " WHERE lavcent.codditt = @p0 AND lce_tipork = @p1 AND lce_anno = @p2 AND lce_serie = @p3 AND lce_numdoc = @p4 ORDER BY lce_riga, lce_rigaa",
                            strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        For Each strCol As String In {"xx_tempatte", "xx_tempese", "xx_tempattem", "xx_tempesem"}
            dtt.Columns.Add(strCol, GetType(Decimal))
        Next
        dtt.TableName = "LAVCENT"
        ds.Tables.Add(dtt)

        dtt = OpenRecordset("SELECT * FROM movcla WHERE codditt = @p0 AND mc_outipo = @p1 AND mc_ouanno = @p2 AND mc_ouserie = @p3 AND mc_ounum = @p4 ORDER BY mc_ouriga",
                            strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        dtt.TableName = "MOVCLA"
        ds.Tables.Add(dtt)

        dtt = OpenRecordset("SELECT * FROM movmatr WHERE codditt = @p0 AND mma_tipork IN (@p1, @p5) AND mma_anno = @p2 AND mma_serie = @p3 AND mma_numdoc = @p4 ORDER BY mma_tipork, mma_riga, mma_rigaa",
                            strDitta, strTipoDoc, nAnno, strSerie, lNumdoc, strTipoImp)
        dtt.TableName = "MOVMATR"
        ds.Tables.Add(dtt)

        dtt = OpenRecordset("SELECT * FROM movcona WHERE codditt = @p0 AND mma_tipork = @p1 AND mma_anno = @p2 AND mma_serie = @p3 AND mma_numdoc = @p4 ORDER BY mma_riga, mma_rigaa",
                            strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        dtt.TableName = "MOVCONA"
        ds.Tables.Add(dtt)

        dtt = OpenRecordset("SELECT * FROM schetrasp WHERE codditt = @p0 AND sct_tipork = @p1 AND sct_anno = @p2 AND sct_serie = @p3 AND sct_numdoc = @p4",
                            strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        dtt.TableName = "SCHETRASP"
        ds.Tables.Add(dtt)

        Return True
    End Function

    Public Overridable Function ApriDocumentoGetOrdSalcon(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttDocOrd As DataTable, ByRef dttDocSuc As DataTable, ByRef dttDocSucLavcent As DataTable) As Boolean
        ' dttDocOrd: the order lines the document evades; dttDocSuc: the rows of the other
        ' documents that evade the same lines; dttDocSucLavcent: the processing rows of the
        ' document with the evasion flag of the production-order activity they report (at_flevas).
        Dim strRigheDoc As String = " FROM movmag m WHERE m.codditt = @p0 AND m.mm_tipork = @p1 AND m.mm_anno = @p2 AND m.mm_serie = @p3 AND m.mm_numdoc = @p4 AND m.mm_ornum <> 0"
        dttDocOrd = OpenRecordset("SELECT o.* FROM movord o WHERE EXISTS (SELECT 1" & strRigheDoc &
                                  " AND m.codditt = o.codditt AND m.mm_ortipo = o.mo_tipork AND m.mm_oranno = o.mo_anno AND m.mm_orserie = o.mo_serie AND m.mm_ornum = o.mo_numord AND m.mm_orriga = o.mo_riga)",
                                  strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        dttDocSuc = OpenRecordset("SELECT s.* FROM movmag s WHERE EXISTS (SELECT 1" & strRigheDoc &
                                  " AND m.codditt = s.codditt AND m.mm_ortipo = s.mm_ortipo AND m.mm_oranno = s.mm_oranno AND m.mm_orserie = s.mm_orserie AND m.mm_ornum = s.mm_ornum AND m.mm_orriga = s.mm_orriga)" &
                                  " AND NOT (s.mm_tipork = @p1 AND s.mm_anno = @p2 AND s.mm_serie = @p3 AND s.mm_numdoc = @p4)",
                                  strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        dttDocSucLavcent = OpenRecordset("SELECT l.lce_riga, l.lce_rigaa, a.at_flevas FROM lavcent l JOIN attivit a ON a.codditt = l.codditt AND a.at_tipork = l.lce_ortipo" &
                                         " AND a.at_anno = l.lce_oranno AND a.at_serie = l.lce_orserie AND a.at_numord = l.lce_ornum AND a.at_riga = l.lce_orriga AND a.at_fase = l.lce_orfase" &
                                         " WHERE l.codditt = @p0 AND l.lce_tipork = @p1 AND l.lce_anno = @p2 AND l.lce_serie = @p3 AND l.lce_numdoc = @p4 AND l.lce_ornum <> 0",
                                         strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    Public Overridable Function CheckEsist(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef bDocEsistente As Boolean, ByRef strTipodocOrig As String) As Boolean
        ' Whether a document of the numbering of strTipork has year nAnno, series strSerie and number
        ' lNumdoc already; strTipodocOrig gets its type.
        Dim dttDoc As DataTable = Nothing
        bDocEsistente = EsisteDoc(strDitta, strTipork, nAnno, strSerie, lNumdoc, dttDoc)
        strTipodocOrig = If(bDocEsistente, CLN__STD.NTSCStr(dttDoc.Rows(0)("tm_tipork")), "")
        Return True
    End Function

    ''' <summary>The document types that share the numbering of strTipork; the first one names it.</summary>
    Private Shared Function TipiNumerazione(ByVal strTipork As String) As String
        Select Case strTipork
            Case "A", "D", "E", "N", "£" : Return "ADEN£"
            Case "L", "K", "J", "(" : Return "LKJ("
            Case "F", "I" : Return "FI"
        End Select
        Return strTipork
    End Function

    Public Overridable Function CheckSoloSerieInTRKTPBF(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal strSerie As String) As Boolean
        ' TRKTPBF lists the document types and series that have a bill/invoice type.
        Return OpenRecordset("SELECT 1 FROM trktpbf WHERE codditt = @p0 AND tk_tipork = @p1 AND tk_serie = @p2 LIMIT 1",
                             strDitta, strTipoDoc, strSerie).Rows.Count > 0
    End Function

    Public Overridable Function CheckDatiIntra(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        ' True when the document has already been extracted into the Intrastat movements.
        Return OpenRecordset("SELECT 1 FROM movintra WHERE codditt = @p0 AND mi_tipork = @p1 AND mi_anno = @p2 AND mi_serie = @p3 AND mi_numdoc = @p4 LIMIT 1",
                             strDitta, strTipork, nAnno, strSerie, lNumdoc).Rows.Count > 0
    End Function

    Public Overridable Function CollegaMGDI(ByVal strDitta As String) As Boolean
        ' Company option: documents linked to the declarations of intent.
        Return Val(GetSettingBusDitt(strDitta, "OPZIONI", ".", ".", "CollegaMGDI", "0", " ", "0")) <> 0
    End Function
#End Region

#Region "IVA, sconti, acconti"
    Public Overridable Function AliquotaIva(ByVal nCodiva As Integer) As Decimal
        ' Rate of VAT code nCodiva (tabciva); 0 when the code does not exist.
        Dim dttCiva As DataTable = OpenRecordset("SELECT tb_aliq FROM tabciva WHERE tb_codciva = @p0", nCodiva)
        If dttCiva.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCDec(dttCiva.Rows(0)("tb_aliq"))
    End Function

    ''' <summary>VAT on the taxable amount dImporto at the rate of VAT code nCodiva (tabciva), rounded to nDecimali decimals.</summary>
    Public Overridable Function CalcolaIva(ByVal dImporto As Decimal, ByVal nCodiva As Integer, ByVal nDecimali As Integer) As Decimal
        Dim dttCiva As DataTable = OpenRecordset("SELECT tb_aliq FROM tabciva WHERE tb_codciva = @p0", nCodiva)
        If dttCiva.Rows.Count = 0 Then Return 0
        Return CLN__STD.ArrDbl(dImporto * CLN__STD.NTSCDec(dttCiva.Rows(0)("tb_aliq")) / 100, nDecimali)
    End Function

    Public Overridable Function CalcolaScontiTestataTrovaSconti(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDatdoc As String, ByVal dQuant As Decimal, ByRef dSconto1 As Decimal, ByRef dSconto2 As Decimal, ByVal nClascon As Integer, ByRef bIva As Boolean) As Boolean
        ' Header discounts by quantity (scoqta) valid on strDatdoc for a total quantity dQuant: those
        ' of the account, or else of its discount class; the highest threshold reached wins.
        Dim dttSconti As DataTable = OpenRecordset("SELECT sq_sconto1, sq_sconto2, sq_iva FROM scoqta WHERE codditt = @p0 AND (sq_conto = @p1 OR (sq_conto = 0 AND sq_clascon = @p2))" &
                                                   " AND sq_daqta <= @p3 AND date(sq_datini) <= date(@p4) ORDER BY sq_conto DESC, sq_daqta DESC LIMIT 1",
                                                   strDitta, lConto, nClascon, dQuant, CLN__STD.NTSCDate(strDatdoc))
        dSconto1 = 0 : dSconto2 = 0 : bIva = False
        If dttSconti.Rows.Count = 0 Then Return True
        dSconto1 = CLN__STD.NTSCDec(dttSconti.Rows(0)("sq_sconto1"))
        dSconto2 = CLN__STD.NTSCDec(dttSconti.Rows(0)("sq_sconto2"))
        bIva = CLN__STD.NTSCStr(dttSconti.Rows(0)("sq_iva")) = "S"
        Return True
    End Function

    Public Overridable Function CheckAcconti(ByVal strDitta As String, ByVal bDocEmesso As Boolean, ByVal lConto As Integer, ByVal bScorporo As Boolean, ByVal nValuta As Integer, ByVal lCommeca As Integer, ByVal strDatdoc As String) As Boolean
        ' True when the account has advance documents with a residual that this document may deduct.
        Return OpenRecordset("SELECT tm_numdoc FROM testmag WHERE " & GetWhereHltmAcconti(strDitta, bDocEmesso, nValuta, lConto, If(bScorporo, "S", "N"),
                                                                                           lCommeca, strDatdoc) & " LIMIT 1").Rows.Count > 0
    End Function

    Public Overridable Function CheckAltriDocNelMese_SpeseIncSoloSuPrimaFatt(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDaData As String, ByVal strAData As String) As Boolean
        ' Another invoice (immediate or deferred) of the customer dated within the period: the
        ' collection charges then belong to that first invoice.
        Return OpenRecordset("SELECT 1 FROM testmag WHERE codditt = @p0 AND tm_conto = @p1 AND tm_tipork IN ('A', 'D') AND tm_datdoc >= @p2 AND tm_datdoc <= @p3 LIMIT 1",
                             strDitta, lConto, CLN__STD.NTSCDate(strDaData), CLN__STD.NTSCDate(strAData)).Rows.Count > 0
    End Function
#End Region

#Region "Esercizio e contabilita' analitica"
    Public Overridable Function CheckEsercizioInCa2(ByVal strDitta As String, ByVal strDatdoc As String) As Boolean
        ' True when the accounting year that covers strDatdoc is kept in analytic accounting
        ' "duplice contabile" (tb_flca2 "S").
        Return OpenRecordset("SELECT tb_codesco FROM tabesco WHERE codditt = @p0 AND date(tb_dtineser) <= date(@p1) AND date(tb_dtfieser) >= date(@p1)" &
                             " AND tb_flca2 = 'S'", strDitta, CLN__STD.NTSCDate(strDatdoc)).Rows.Count > 0
    End Function

    ''' <summary>The current accounting year of strDitta (the one that covers today) in dttEser, with its start tb_dtineser; False when none does.</summary>
    Public Overridable Function DataInizioEsercizio(ByVal strDitta As String, ByRef dttEser As DataTable) As Boolean
        dttEser = OpenRecordset("SELECT tb_codesco, tb_dtineser FROM tabesco WHERE codditt = @p0 AND date(tb_dtineser) <= date(@p1) AND date(tb_dtfieser) >= date(@p1)",
                                strDitta, Date.Today)
        Return dttEser.Rows.Count > 0
    End Function
#End Region

#Region "Picking e ricevimento"
    Public Overridable Function CancellaEtichetteUdC(ByVal dttET As DataTable) As Boolean
        ' Deletes the load-unit labels printed for document dttET (its TESTA table).
        With dttET.Rows(0)
            Esegui("DELETE FROM etiudc WHERE codditt = @p0 AND eu_tipork = @p1 AND eu_anno = @p2 AND eu_serie = @p3 AND eu_numdoc = @p4",
                   .Item("codditt"), .Item("et_tipork"), .Item("et_anno"), .Item("et_serie"), .Item("et_numdoc"))
        End With
        Return True
    End Function

    Public Overridable Sub CancellaTabellePickingRicevimento(ByVal strDitta As String, ByVal lIdPick As Integer)
        Esegui("DELETE FROM tabpick WHERE codditt = @p0 AND tb_idpick = @p1", strDitta, lIdPick)
    End Sub

    Public Overridable Function CheckNotaPrelVistatoDB(ByVal strDitta As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttDati As DataTable) As Boolean
        ' The stored picking note ("W") nAnno/strSerie/lNumdoc with its visa and the state of its picking.
        dttDati = OpenRecordset("SELECT tm_vistato, tm_idpick, tb_chiuso FROM testmag LEFT JOIN tabpick ON tabpick.codditt = testmag.codditt AND tb_idpick = tm_idpick" &
                                " WHERE testmag.codditt = @p0 AND tm_tipork = 'W' AND tm_anno = @p1 AND tm_serie = @p2 AND tm_numdoc = @p3", strDitta, nAnno, strSerie, lNumdoc)
        Return True
    End Function
#End Region

#Region "Project management"
    ''' <summary>
    ''' Records in the work table of task progress (ttproesec, instance lIIProeseb) what row nRiga
    ''' of document strTipork/nAnno/strSerie/lNumdoc, still in memory in dttEC, brings to its task:
    ''' the record of that row is replaced by the row's quantity, value and balance flag.
    ''' </summary>
    Public Overridable Function AggProesebDaMovmagDao(ByVal strDitta As String, ByVal nModo As Integer, ByVal strTabMovmag As String, ByVal lIIMovmag As Integer, ByVal strTabProeseb As String, ByVal lIIProeseb As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal strDatdoc As String, ByVal oTrans As DbTransaction, ByVal dttEC As DataTable) As Boolean
        Dim dtrRiga() As DataRow = dttEC.Select("ec_riga = " & nRiga.ToString)
        Esegui("DELETE FROM ttproesec WHERE codditt = @p0 AND pe_instid = @p1 AND pe_tipork = @p2 AND pe_anno = @p3 AND pe_serie = @p4" & _
            " AND pe_numdoc = @p5 AND pe_riga = @p6", strDitta, lIIProeseb, strTipork, nAnno, strSerie, lNumdoc, nRiga)
        If dtrRiga.Length = 0 Then Return True
        Esegui("INSERT INTO ttproesec (codditt, pe_instid, pe_commeca, pe_taskid, pe_tipork, pe_anno, pe_serie, pe_numdoc, pe_riga, pe_datdoc," & _
            " pe_quant, pe_valore, pe_salcon) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)", _
            strDitta, lIIProeseb, CLN__STD.NTSCInt(dtrRiga(0)!ec_commeca), CLN__STD.NTSCInt(dtrRiga(0)!ec_pmtaskid), strTipork, nAnno, strSerie, _
            lNumdoc, nRiga, CLN__STD.NTSCDate(strDatdoc), CLN__STD.NTSCDec(dtrRiga(0)!ec_quant), CLN__STD.NTSCDec(dtrRiga(0)!ec_valore), _
            CLN__STD.NTSCStr(dtrRiga(0)!ec_pmsalcon))
        Return True
    End Function

    ''' <summary>Loads into the work table ttproesec, as instance lIIttproesebappo, the progress records (proeseb) of task lTaskid of project lCommeca.</summary>
    Public Overridable Function Caricattproesebappo(ByVal strDitta As String, ByVal lIIttproesebappo As Integer, ByVal lCommeca As Integer, ByVal lTaskid As Integer, ByVal oTrans As DbTransaction) As Boolean
        Esegui("DELETE FROM ttproesec WHERE codditt = @p0 AND pe_instid = @p1 AND pe_commeca = @p2 AND pe_taskid = @p3", _
            strDitta, lIIttproesebappo, lCommeca, lTaskid)
        Esegui("INSERT INTO ttproesec (codditt, pe_instid, pe_commeca, pe_taskid, pe_tipork, pe_anno, pe_serie, pe_numdoc, pe_riga, pe_datdoc," & _
            " pe_quant, pe_valore, pe_salcon) SELECT codditt, @p1, pe_commeca, pe_taskid, pe_tipork, pe_anno, pe_serie, pe_numdoc, pe_riga," & _
            " pe_datdoc, pe_quant, pe_valore, pe_salcon FROM proeseb WHERE codditt = @p0 AND pe_commeca = @p2 AND pe_taskid = @p3", _
            strDitta, lIIttproesebappo, lCommeca, lTaskid)
        Return True
    End Function

    ''' <summary>
    ''' False when a sibling of task lTaskid (same project and parent task) is not closed yet,
    ''' that is has no progress record with balance flag "S"; strMsg then lists them.
    ''' </summary>
    Public Overridable Function ControllaSalconFratelliDao(ByVal strDitta As String, ByVal strTabProeseb As String, ByVal lIIProeseb As Integer, ByVal strTabTasks As String, ByVal lIITasks As Integer, ByVal lCommeca As Integer, ByVal lTaskid As Integer, ByVal bSoloChiusi As Boolean, ByRef strMsg As String, ByVal oTrans As DbTransaction) As Boolean
        Dim dttFratelli As DataTable = OpenRecordset("SELECT fratelli.ta_taskid, fratelli.ta_codtask FROM tasks" & _
            " INNER JOIN tasks fratelli ON fratelli.codditt = tasks.codditt AND fratelli.ta_commeca = tasks.ta_commeca" & _
            " AND fratelli.ta_taskpadre = tasks.ta_taskpadre AND fratelli.ta_taskid <> tasks.ta_taskid" & _
            " WHERE tasks.codditt = @p0 AND tasks.ta_commeca = @p1 AND tasks.ta_taskid = @p2" & _
            " AND NOT EXISTS (SELECT 1 FROM proeseb WHERE proeseb.codditt = fratelli.codditt AND pe_commeca = fratelli.ta_commeca" & _
            " AND pe_taskid = fratelli.ta_taskid AND pe_salcon = 'S') ORDER BY fratelli.ta_taskid", strDitta, lCommeca, lTaskid)
        For Each dtrFratello As DataRow In dttFratelli.Rows
            strMsg &= vbCrLf & "Task " & CLN__STD.NTSCStr(dtrFratello!ta_taskid) & " " & CLN__STD.NTSCStr(dtrFratello!ta_codtask)
        Next
        Return dttFratelli.Rows.Count = 0
    End Function

    ''' <summary>How many progress records of project tasks (proeseb) document strTipork/nAnno/strSerie/lNumdoc wrote, in column Records of dttPM.</summary>
    Public Overridable Sub CheckPM(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttPM As DataTable)
        dttPM = OpenRecordset("SELECT COUNT(*) AS Records FROM proeseb WHERE codditt = @p0 AND pe_tipork = @p1 AND pe_anno = @p2 AND pe_serie = @p3 AND pe_numdoc = @p4",
                              strDitta, strTipork, nAnno, strSerie, lNumdoc)
    End Sub
#End Region

#Region "Collaudi e conto visione"
    Public Overridable Function CheckRkinTabtcon(ByVal strDitta As String) As Boolean
        ' True when the table of inspection types has rows.
        Return OpenRecordset("SELECT tb_codtcon FROM tabtcon WHERE codditt = @p0 LIMIT 1", strDitta).Rows.Count > 0
    End Function

    Public Overridable Function CercaContrda(ByVal strDitta As String, ByVal strProgramma As String, ByVal strTipork As String, ByVal nMagaz As Integer, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String, ByVal nCausale As Integer, ByVal nFase As Integer, ByVal strDatdoc As String, ByVal bSuDocEmessi As Boolean, ByRef nQuaOr As Integer, ByRef nQuaPre As Integer, ByRef nQuaEva As Integer, ByRef nQuaOrev As Integer) As Boolean
        ' The inspection plan (contrda) that applies to article strCodart, phase nFase received from
        ' account lConto with causale nCausale (a plan with account or causale 0 applies to all; the
        ' most specific wins): True when there is one, with its counters.
        Dim dttPiano As DataTable = OpenRecordset("SELECT cd_quaor, cd_quapre, cd_quaeva, cd_quaorev FROM contrda WHERE codditt = @p0 AND cd_codart = @p1" &
                                                  " AND cd_fase = @p2 AND cd_conto IN (0, @p3) AND cd_causale IN (0, @p4) ORDER BY cd_conto DESC, cd_causale DESC LIMIT 1",
                                                  strDitta, strCodart, nFase, lConto, nCausale)
        If dttPiano.Rows.Count = 0 Then Return False
        nQuaOr = CLN__STD.NTSCInt(dttPiano.Rows(0)("cd_quaor"))
        nQuaPre = CLN__STD.NTSCInt(dttPiano.Rows(0)("cd_quapre"))
        nQuaEva = CLN__STD.NTSCInt(dttPiano.Rows(0)("cd_quaeva"))
        nQuaOrev = CLN__STD.NTSCInt(dttPiano.Rows(0)("cd_quaorev"))
        Return True
    End Function

    ''' <summary>
    ''' Balances of the goods on approval that account lConto (destination lCoddest) still holds in
    ''' warehouse nMagaz: table SALDI of dsSaldi gets one row per document row that loaded nMagaz
    ''' (its causale, or its second causale on mm_magaz2, with tb_esist 1) for that account, with
    ''' the quantity (and the 24 size quantities) not yet taken by the rows that refer to it
    ''' (mm_cv*). The rows of document strTipork/nAnno/strSerie/lNumdoc are not counted: the
    ''' entity nets the ones it holds. strCodart "" takes every article, otherwise only strCodart
    ''' in phase nFase. mm_quadaeva (and its 24 size columns) start at 0 and xx_selez at "N".
    ''' </summary>
    Public Overridable Function CreaSaldiCtoVisione(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nMagaz As Integer, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String, ByVal nFase As Integer, ByRef dsSaldi As DataSet) As Boolean
        Dim strTaglie As String = ""
        Dim strTaglieEvase As String = ""
        Dim strChiave As String
        Dim nTaglia As Integer
        Dim dttSaldi As DataTable
        Dim dttEvasi As DataTable

        For nTaglia = 1 To 24
            strTaglie &= ", movmagtc.mm_quant" & nTaglia.ToString("00") & " AS mm_qtares_" & nTaglia.ToString("00")
            strTaglieEvase &= ", movmagtc.mm_quant" & nTaglia.ToString("00")
        Next

        'righe che hanno caricato il magazzino del c/to visione per il cliente/destinazione
        dttSaldi = OpenRecordset("SELECT movmag.mm_codart, movmag.mm_fase, movmag.mm_tipork AS mm_cvtipo, movmag.mm_anno AS mm_cvanno, movmag.mm_serie AS mm_cvserie," &
            " movmag.mm_numdoc AS mm_cvnum, movmag.mm_riga AS mm_cvriga, movmag.mm_descr, movmag.mm_desint, movmag.mm_note, movmag.mm_lotto," &
            " movmag.mm_commeca, movmag.mm_subcommeca, movmag.mm_quant AS mm_qtares" & strTaglie &
            " FROM movmag INNER JOIN testmag ON testmag.codditt = movmag.codditt AND tm_tipork = movmag.mm_tipork AND tm_anno = movmag.mm_anno" &
            " AND tm_serie = movmag.mm_serie AND tm_numdoc = movmag.mm_numdoc" &
            " LEFT JOIN tabcaum c1 ON c1.tb_codcaum = movmag.mm_causale LEFT JOIN tabcaum c2 ON c2.tb_codcaum = movmag.mm_causale2" &
            " LEFT JOIN movmagtc ON movmagtc.codditt = movmag.codditt AND movmagtc.mm_tipork = movmag.mm_tipork AND movmagtc.mm_anno = movmag.mm_anno" &
            " AND movmagtc.mm_serie = movmag.mm_serie AND movmagtc.mm_numdoc = movmag.mm_numdoc AND movmagtc.mm_riga = movmag.mm_riga" &
            " WHERE movmag.codditt = @p0 AND tm_conto = @p1 AND tm_coddest = @p2" &
            " AND ((movmag.mm_magaz = @p3 AND c1.tb_esist = 1) OR (movmag.mm_magaz2 = @p3 AND c2.tb_esist = 1))" &
            " AND (@p4 = '' OR (movmag.mm_codart = @p4 AND movmag.mm_fase = @p5))" &
            " ORDER BY movmag.mm_codart, movmag.mm_fase, movmag.mm_anno, movmag.mm_serie, movmag.mm_numdoc, movmag.mm_riga",
            strDitta, lConto, lCoddest, nMagaz, strCodart.Trim, nFase)

        'quantità già scaricate da altri documenti che si riferiscono a quelle righe
        dttEvasi = OpenRecordset("SELECT movmag.mm_cvtipo, movmag.mm_cvanno, movmag.mm_cvserie, movmag.mm_cvnum, movmag.mm_cvriga, movmag.mm_quant" & strTaglieEvase &
            " FROM movmag INNER JOIN testmag ON testmag.codditt = movmag.codditt AND tm_tipork = movmag.mm_cvtipo AND tm_anno = movmag.mm_cvanno" &
            " AND tm_serie = movmag.mm_cvserie AND tm_numdoc = movmag.mm_cvnum" &
            " LEFT JOIN movmagtc ON movmagtc.codditt = movmag.codditt AND movmagtc.mm_tipork = movmag.mm_tipork AND movmagtc.mm_anno = movmag.mm_anno" &
            " AND movmagtc.mm_serie = movmag.mm_serie AND movmagtc.mm_numdoc = movmag.mm_numdoc AND movmagtc.mm_riga = movmag.mm_riga" &
            " WHERE movmag.codditt = @p0 AND movmag.mm_cvnum <> 0 AND tm_conto = @p1 AND tm_coddest = @p2" &
            " AND NOT (movmag.mm_tipork = @p3 AND movmag.mm_anno = @p4 AND movmag.mm_serie = @p5 AND movmag.mm_numdoc = @p6)",
            strDitta, lConto, lCoddest, strTipork, nAnno, strSerie, lNumdoc)

        For Each dtrSaldo As DataRow In dttSaldi.Rows
            For nTaglia = 1 To 24
                dtrSaldo("mm_qtares_" & nTaglia.ToString("00")) = CLN__STD.NTSCDec(dtrSaldo("mm_qtares_" & nTaglia.ToString("00")))
            Next
        Next
        For Each dtrEvaso As DataRow In dttEvasi.Rows
            strChiave = "mm_cvtipo = " & CLN__STD.CStrSQL(dtrEvaso("mm_cvtipo")) & " AND mm_cvanno = " & CLN__STD.NTSCInt(dtrEvaso("mm_cvanno")).ToString &
                        " AND mm_cvserie = " & CLN__STD.CStrSQL(dtrEvaso("mm_cvserie")) & " AND mm_cvnum = " & CLN__STD.NTSCInt(dtrEvaso("mm_cvnum")).ToString &
                        " AND mm_cvriga = " & CLN__STD.NTSCInt(dtrEvaso("mm_cvriga")).ToString
            For Each dtrSaldo As DataRow In dttSaldi.Select(strChiave)
                dtrSaldo("mm_qtares") = CLN__STD.NTSCDec(dtrSaldo("mm_qtares")) - CLN__STD.NTSCDec(dtrEvaso("mm_quant"))
                For nTaglia = 1 To 24
                    dtrSaldo("mm_qtares_" & nTaglia.ToString("00")) = CLN__STD.NTSCDec(dtrSaldo("mm_qtares_" & nTaglia.ToString("00"))) -
                                                                     CLN__STD.NTSCDec(dtrEvaso("mm_quant" & nTaglia.ToString("00")))
                Next
            Next
        Next

        'restano le righe con qualcosa ancora in c/to visione
        For Each dtrSaldo As DataRow In dttSaldi.Select("mm_qtares <= 0")
            dtrSaldo.Delete()
        Next

        dttSaldi.Columns.Add("mm_quadaeva", GetType(Decimal))
        For nTaglia = 1 To 24
            dttSaldi.Columns.Add("mm_quadaeva_" & nTaglia.ToString("00"), GetType(Decimal))
        Next
        dttSaldi.Columns.Add("xx_selez", GetType(String))
        For Each dtrSaldo As DataRow In dttSaldi.Rows
            If dtrSaldo.RowState = DataRowState.Deleted Then Continue For
            dtrSaldo("mm_quadaeva") = 0D
            For nTaglia = 1 To 24
                dtrSaldo("mm_quadaeva_" & nTaglia.ToString("00")) = 0D
            Next
            dtrSaldo("xx_selez") = "N"
        Next
        dttSaldi.AcceptChanges()

        dttSaldi.TableName = "SALDI"
        dsSaldi = New DataSet
        dsSaldi.Tables.Add(dttSaldi)
        Return True
    End Function
#End Region

#Region "Opzioni di registro"
    ''' <summary>
    ''' Option of company strDitta from REGISTRO. Without a document type (" " or ".") a missing
    ''' option gives strValoreStd; with one (rg_tipodoc = strTipodoc), strDefault (the callers
    ''' pass there the value read without a type).
    ''' </summary>
    Public Overridable Function GetSettingBusDitt(ByVal strDitta As String, ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottosezione As String, ByVal strChiave As String, ByVal strValoreStd As String, Optional ByVal strTipodoc As String = " ", Optional ByVal strDefault As String = "") As String
        Dim bPerTipo As Boolean = strTipodoc.Trim <> "" And strTipodoc <> "."
        Dim dttOpz As DataTable = OpenRecordset("SELECT rg_valore FROM registro WHERE codditt = @p0 AND rg_programma = @p1 AND rg_sezione = @p2" &
                                                " AND rg_sottosez = @p3 AND rg_nome = @p4 AND rg_tipodoc = @p5",
                                                strDitta, strProgramma, strSezione, strSottosezione, strChiave, If(bPerTipo, strTipodoc, " "))
        If dttOpz.Rows.Count = 0 Then Return If(bPerTipo, strDefault, strValoreStd)
        Return CLN__STD.NTSCStr(dttOpz.Rows(0)("rg_valore"))
    End Function
#End Region

#Region "Esistenza documenti e righe"
    ''' <summary>
    ''' Tells whether a document with year, series and number already exists among the types that
    ''' share the numbering of strTipork (A, D, E, N, £ - L, K, J, ( - F, I); dttDoc gets it.
    ''' </summary>
    Public Overridable Function EsisteDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttDoc As DataTable) As Boolean
        dttDoc = OpenRecordset("SELECT * FROM testmag WHERE codditt = @p0 AND instr(@p1, tm_tipork) > 0 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4",
                               strDitta, TipiNumerazione(strTipork), nAnno, strSerie, lNumdoc)
        Return dttDoc.Rows.Count > 0
    End Function

    Public Overridable Function EsisteMovmagRiga(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer) As Boolean
        Return OpenRecordset("SELECT mm_riga FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3" &
                             " AND mm_numdoc = @p4 AND mm_riga = @p5", strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga).Rows.Count > 0
    End Function

    Public Overridable Function EsisteCollaudo(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer) As Boolean
        ' True when an inspection sheet (COLLAUDI) exists for row lRiga of the document.
        Return OpenRecordset("SELECT co_riga FROM collaudi WHERE codditt = @p0 AND co_tipork = @p1 AND co_anno = @p2 AND co_serie = @p3" &
                             " AND co_numdoc = @p4 AND co_riga = @p5", strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga).Rows.Count > 0
    End Function

    Public Overridable Function GetDatdocLastDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByRef strTiporkPrec As String, ByVal lNumdoc As Integer, ByRef strDatdocSucc As String, ByRef strTiporkSucc As String) As Date
        ' Among the stored documents of the numbering of strTipork, year nAnno and series strSerie:
        ' the one numbered just below lNumdoc gives its type (strTiporkPrec) and its date (the result,
        ' 01/01/1900 when none), the one just above gives its type and date as text ("" when none).
        Dim strSQL As String = "SELECT tm_tipork, tm_datdoc FROM testmag WHERE codditt = @p0 AND instr(@p1, tm_tipork) > 0 AND tm_anno = @p2 AND tm_serie = @p3"
        Dim dttPrec As DataTable = OpenRecordset(strSQL & " AND tm_numdoc < @p4 ORDER BY tm_numdoc DESC LIMIT 1", strDitta, TipiNumerazione(strTipork), nAnno, strSerie, lNumdoc)
        Dim dttSucc As DataTable = OpenRecordset(strSQL & " AND tm_numdoc > @p4 ORDER BY tm_numdoc LIMIT 1", strDitta, TipiNumerazione(strTipork), nAnno, strSerie, lNumdoc)
        strTiporkPrec = ""
        strDatdocSucc = ""
        strTiporkSucc = ""
        If dttSucc.Rows.Count > 0 Then
            strTiporkSucc = CLN__STD.NTSCStr(dttSucc.Rows(0)("tm_tipork"))
            strDatdocSucc = CLN__STD.NTSCDate(dttSucc.Rows(0)("tm_datdoc")).ToShortDateString
        End If
        If dttPrec.Rows.Count = 0 Then Return CLN__STD.IntSetDate("01/01/1900")
        strTiporkPrec = CLN__STD.NTSCStr(dttPrec.Rows(0)("tm_tipork"))
        Return CLN__STD.NTSCDate(dttPrec.Rows(0)("tm_datdoc"))
    End Function

    Public Overridable Function GetQueryStampaPdf(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As String
        ' The query the print to PDF runs: the document's header with each of its rows, in row
        ' order (USING keeps one codditt column). It leaves here as text, so the key is written
        ' into it as literals (CStrSQL).
        Return "SELECT * FROM testmag INNER JOIN movmag USING (codditt)" &
               " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND tm_tipork = " & CLN__STD.CStrSQL(strTipork) &
               " AND tm_anno = " & nAnno.ToString & " AND tm_serie = " & CLN__STD.CStrSQL(strSerie) & " AND tm_numdoc = " & lNumdoc.ToString &
               " AND mm_tipork = tm_tipork AND mm_anno = tm_anno AND mm_serie = tm_serie AND mm_numdoc = tm_numdoc ORDER BY mm_riga"
    End Function
#End Region

#Region "Allegati e import/export"
    Public Overridable Function DuplicaDocAllole(ByVal strDitta As String, ByVal strTiporkOrig As String, ByVal nAnnoOrig As Integer, ByVal strSerieOrig As String, ByVal lNumdocOrig As Integer, ByVal strTiporkNew As String, ByVal nAnnoNew As Integer, ByVal strSerieNew As String, ByVal lNumdocNew As Integer) As Boolean
        ' The second and third level attachments of a stock document go to its copy.
        Esegui("INSERT INTO allole (codditt, ao_ordini, ao_tipork, ao_anno, ao_serie, ao_numdoc, ao_livello, ao_progr, ao_descr, ao_percorso) " & _
               "SELECT codditt, ao_ordini, @p5, @p6, @p7, @p8, ao_livello, ao_progr, ao_descr, ao_percorso FROM allole " & _
               "WHERE codditt = @p0 AND ao_ordini = 'N' AND ao_tipork = @p1 AND ao_anno = @p2 AND ao_serie = @p3 AND ao_numdoc = @p4 AND ao_livello IN (2, 3)", _
               strDitta, strTiporkOrig, nAnnoOrig, strSerieOrig, lNumdocOrig, strTiporkNew, nAnnoNew, strSerieNew, lNumdocNew)
        Return True
    End Function

    Public Overridable Sub DeleteDocAllole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal bOrdini As Boolean, ByVal oTrans As DbTransaction)
        ' Every attachment of the document (of an order with bOrdini).
        Esegui("DELETE FROM allole WHERE codditt = @p0 AND ao_ordini = @p1 AND ao_tipork = @p2 AND ao_anno = @p3 AND ao_serie = @p4 AND ao_numdoc = @p5", _
               strDitta, If(bOrdini, "S", "N"), strTipork, nAnno, strSerie, lNumdoc)
    End Sub

    ''' <summary>
    ''' Reverses stored document strTipork/nAnno/strSerie/lNumdoc, so that the import/export can
    ''' bring it in again: in one transaction what its rows evaded (order and picking-note rows) is
    ''' given back and the document leaves every table it is stored in. A document dated on or
    ''' before strDtIniMenoUno (the day before the current accounting year starts) belongs to a
    ''' closed year and stays: strMsg says why and the result is False. bGestImpExp is the
    ''' Import/Export module, off without a licence; nothing here depends on it.
    ''' </summary>
    Public Overridable Function DocStornaImportExport(ByVal strDitta As String, ByVal bGestImpExp As Boolean, ByVal strDtIniMenoUno As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef strMsg As String) As Boolean
        Dim bOk As Boolean = False
        Dim dtDatdoc As Date = CLN__STD.NTSCDate(OpenRecordset("SELECT tm_datdoc FROM testmag WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2" &
                                                               " AND tm_serie = @p3 AND tm_numdoc = @p4", strDitta, strTipork, nAnno, strSerie, lNumdoc).Rows(0)("tm_datdoc"))

        If dtDatdoc <= CLN__STD.NTSCDate(strDtIniMenoUno) Then
            strMsg = oApp.Tr(Me, 0, "Il documento è del |" & dtDatdoc.ToShortDateString & "|, anteriore all'inizio dell'esercizio in corso." & vbCrLf &
                                    "    Elaborazione non effettuata.")
            Return False
        End If

        IniziaTransazione()
        Try
            SalvaDocumentoEvasioni(strDitta, strTipork, nAnno, strSerie, lNumdoc, -1)
            For Each aTabella As String() In aTabelleDoc
                Dim aChiave() As String = aTabella(4).Split(","c)
                Esegui("DELETE FROM " & aTabella(1) & " WHERE codditt = @p0 AND " & aChiave(0) & " = @p1 AND " & aChiave(1) & " = @p2 AND " &
                       aChiave(2) & " = @p3 AND " & aChiave(3) & " = @p4", strDitta, strTipork, nAnno, strSerie, lNumdoc)
            Next
            bOk = True
        Finally
            ChiudiTransazione(bOk)
        End Try
        Return True
    End Function
#End Region

#Region "Letture MOVMAG"
    Public Overridable Function GetMovmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttMovmag As DataTable) As Boolean
        ' The rows of document strTipork/nAnno/strSerie/lNumdoc as stored.
        dttMovmag = OpenRecordset("SELECT * FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4" &
                                  " ORDER BY mm_riga", strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    Public Overridable Function GetMovmagRiga(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByRef dttMovmag As DataTable) As Boolean
        ' Row lRiga of document strTipork/nAnno/strSerie/lNumdoc as stored (no row when it is not there).
        dttMovmag = OpenRecordset("SELECT * FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4" &
                                  " AND mm_riga = @p5", strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga)
        Return True
    End Function

    Public Overridable Function GetMovmagPerAutoCarprod(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal bTestEsist As Boolean, ByRef dttMMOut As DataTable, ByRef dttMatrOut As DataTable, ByRef dttTCOut As DataTable) As Boolean
        ' The article rows of the stored document (movmag), with their serial numbers (movmatr) and
        ' size quantities (movmagtc), from which a production load of the same goods is made. With
        ' bTestEsist only what the stock does not cover is loaded: each row keeps the part of its
        ' quantity that its warehouse lacks for its article and phase (the rows of one article
        ' share that shortfall in row order), and a row with nothing left is dropped.
        dttMMOut = OpenRecordset("SELECT * FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4" &
                                 " AND TRIM(mm_codart) <> '' ORDER BY mm_riga", strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        If bTestEsist Then
            Dim dicMancante As New Dictionary(Of String, Decimal)
            For Each dtrMM As DataRow In dttMMOut.Rows
                Dim strChiave As String = CLN__STD.NTSCStr(dtrMM("mm_codart")) & "|" & CLN__STD.NTSCInt(dtrMM("mm_fase")) & "|" & CLN__STD.NTSCInt(dtrMM("mm_magaz"))
                If Not dicMancante.ContainsKey(strChiave) Then
                    Dim dttEsist As DataTable = OpenRecordset("SELECT TOTAL(lp_quant) AS esist FROM (" & SqlMovimentiEsist("", "@p1", " AND mm_codart = @p2 AND mm_fase = @p3") & ")",
                                                              strDitta, dtrMM("mm_magaz"), dtrMM("mm_codart"), dtrMM("mm_fase"))
                    dicMancante(strChiave) = Math.Max(-CLN__STD.NTSCDec(dttEsist.Rows(0)("esist")), 0D)
                End If
                Dim dQuant As Decimal = Math.Min(CLN__STD.NTSCDec(dtrMM("mm_quant")), dicMancante(strChiave))
                dicMancante(strChiave) -= dQuant
                If dQuant <= 0 Then
                    dtrMM.Delete()
                Else
                    dtrMM("mm_quant") = dQuant
                End If
            Next
            dttMMOut.AcceptChanges()
        End If
        dttMatrOut = OpenRecordset("SELECT * FROM movmatr WHERE codditt = @p0 AND mma_tipork = @p1 AND mma_anno = @p2 AND mma_serie = @p3 AND mma_numdoc = @p4" &
                                   " ORDER BY mma_riga, mma_rigaa", strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        dttTCOut = OpenRecordset("SELECT * FROM movmagtc WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4" &
                                 " ORDER BY mm_riga", strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>
    ''' Serial numbers of row lNpRiga of picking note nNpAnno/strNpSerie/lNpNum (a "W" document of
    ''' testmag/movmag), in mma_rigaa order, each with the quantity that the saved documents other
    ''' than strTipork/nAnno/strSerie/lNumdoc have not taken yet from that note row; serials with
    ''' nothing left are left out.
    ''' </summary>
    Public Overridable Function GetMovmatrRigaNotaPrel(ByVal strDitta As String, ByVal nNpAnno As Integer, ByVal strNpSerie As String, ByVal lNpNum As Integer, ByVal lNpRiga As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttMovmatr As DataTable) As Boolean
        Dim dttEvase As DataTable

        dttMovmatr = OpenRecordset("SELECT mma_rigaa, mma_matric, mma_note, mma_quant FROM movmatr" & _
            " WHERE codditt = @p0 AND mma_tipork = 'W' AND mma_anno = @p1 AND mma_serie = @p2 AND mma_numdoc = @p3 AND mma_riga = @p4" & _
            " ORDER BY mma_rigaa", strDitta, nNpAnno, strNpSerie, lNpNum, lNpRiga)

        'quantità delle stesse matricole già scaricate da altri documenti che evadono la riga della nota
        dttEvase = OpenRecordset("SELECT movmatr.mma_matric, movmatr.mma_quant FROM movmatr INNER JOIN movmag" & _
            " ON movmag.codditt = movmatr.codditt AND mm_tipork = mma_tipork AND mm_anno = mma_anno AND mm_serie = mma_serie AND mm_numdoc = mma_numdoc AND mm_riga = mma_riga" & _
            " WHERE movmatr.codditt = @p0 AND mm_nptipo = 'W' AND mm_npanno = @p1 AND mm_npserie = @p2 AND mm_npnum = @p3 AND mm_npriga = @p4" & _
            " AND NOT (mm_tipork = @p5 AND mm_anno = @p6 AND mm_serie = @p7 AND mm_numdoc = @p8)", _
            strDitta, nNpAnno, strNpSerie, lNpNum, lNpRiga, strTipork, nAnno, strSerie, lNumdoc)
        For Each dtrEvasa As DataRow In dttEvase.Rows
            For Each dtrMatr As DataRow In dttMovmatr.Select("mma_matric = " & CLN__STD.CStrSQL(dtrEvasa("mma_matric")))
                dtrMatr("mma_quant") = CLN__STD.NTSCDec(dtrMatr("mma_quant")) - CLN__STD.NTSCDec(dtrEvasa("mma_quant"))
            Next
        Next
        For Each dtrMatr As DataRow In dttMovmatr.Select("mma_quant <= 0")
            dtrMatr.Delete()
        Next
        dttMovmatr.AcceptChanges()
        Return True
    End Function

    ''' <summary>
    ''' Picking-note rows (movmag rows of "W" documents) not yet evaded to the full (mm_nprflevas not
    ''' 'S'), in note and row order, with the article's ar_gesfasi/ar_codiva and the order row's
    ''' mo_ultagg/mo_tctaglia/mo_tcindtagl. bDaOrdine: the note rows that evade order row strTipork/
    ''' nAnno/strSerie/lNumdoc/lRiga; otherwise the rows of note strTipork/nAnno/strSerie/lNumdoc
    ''' (lRiga 0 = all of them).
    ''' dttMovprb2 gets the size/colour rows (module TCO): none here, with the mm_riga key the
    ''' callers select on.
    ''' </summary>
    Public Overridable Function GetMovprb(ByVal strDitta As String, ByVal bDaOrdine As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByRef dttMovprb As DataTable, ByRef dttMovprb2 As DataTable, Optional ByVal bModTCO As Boolean = False) As Boolean
        Dim strSQL As String

        strSQL = "SELECT movmag.*, ar_gesfasi, ar_codiva, mo_ultagg, mo_tctaglia, mo_tcindtagl FROM movmag" & _
            " LEFT JOIN artico ON artico.codditt = movmag.codditt AND ar_codart = mm_codart" & _
            " LEFT JOIN movord ON movord.codditt = movmag.codditt AND mo_tipork = mm_ortipo AND mo_anno = mm_oranno" & _
            " AND mo_serie = mm_orserie AND mo_numord = mm_ornum AND mo_riga = mm_orriga" & _
            " WHERE movmag.codditt = @p0 AND COALESCE(mm_nprflevas, ' ') <> 'S'"
        If bDaOrdine Then
            strSQL &= " AND mm_tipork = 'W' AND mm_ortipo = @p1 AND mm_oranno = @p2 AND mm_orserie = @p3 AND mm_ornum = @p4 AND mm_orriga = @p5"
        Else
            strSQL &= " AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 AND (@p5 = 0 OR mm_riga = @p5)"
        End If
        strSQL &= " ORDER BY mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga"
        dttMovprb = OpenRecordset(strSQL, strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga)

        dttMovprb2 = New DataTable
        dttMovprb2.Columns.Add("mm_riga", GetType(Integer))
        Return True
    End Function

    Public Overridable Function GetRigheMovmagMovord(ByVal strDitta As String, ByVal dtrTestata As DataRow, ByRef dttRighe As DataTable) As Boolean
        ' The stored rows of document dtrTestata (a TESTA row) that evade an order row at a unit price
        ' other than the order's: mm_riga, mm_codart, mm_descr, PrezzoDoc, PrezzoOrd. False when none.
        dttRighe = OpenRecordset("SELECT mm_riga, mm_codart, mm_descr, mm_prezzo AS PrezzoDoc, mo_prezzo AS PrezzoOrd FROM movmag INNER JOIN movord" &
                                 " ON movord.codditt = movmag.codditt AND mo_tipork = mm_ortipo AND mo_anno = mm_oranno AND mo_serie = mm_orserie" &
                                 " AND mo_numord = mm_ornum AND mo_riga = mm_orriga WHERE movmag.codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2" &
                                 " AND mm_serie = @p3 AND mm_numdoc = @p4 AND mm_prezzo <> mo_prezzo ORDER BY mm_riga", strDitta, dtrTestata("et_tipork"),
                                 dtrTestata("et_anno"), dtrTestata("et_serie"), dtrTestata("et_numdoc"))
        Return dttRighe.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Agents of advance document strTipork/nAnno/strSerie/lNumdoc with the counterpart, commissions and
    ''' analytic codes of its first row, in dttTestmag (no rows when the document no longer exists).
    ''' </summary>
    Public Overridable Function GetContropAccontiPrimaRiga(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttTestmag As DataTable) As Boolean
        dttTestmag = OpenRecordset("SELECT testmag.tm_codagen, testmag.tm_codagen2, movmag.mm_flstat, movmag.mm_provv, movmag.mm_provv2," &
                                   " movmag.mm_controp, movmag.mm_codcfam, movmag.mm_commeca, movmag.mm_subcommeca, movmag.mm_codcena" &
                                   " FROM testmag INNER JOIN movmag ON movmag.codditt = testmag.codditt AND movmag.mm_tipork = testmag.tm_tipork" &
                                   " AND movmag.mm_anno = testmag.tm_anno AND movmag.mm_serie = testmag.tm_serie AND movmag.mm_numdoc = testmag.tm_numdoc" &
                                   " WHERE testmag.codditt = @p0 AND testmag.tm_tipork = @p1 AND testmag.tm_anno = @p2 AND testmag.tm_serie = @p3" &
                                   " AND testmag.tm_numdoc = @p4 ORDER BY movmag.mm_riga LIMIT 1", strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    Public Overridable Function GetPrezzoNetto(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer) As Decimal
        ' The net unit price of a stored row: its value (net of every discount) over its quantity,
        ' to the unit-price decimals of the account currency; 0 when the row does not exist or has
        ' no quantity.
        Dim dttRiga As DataTable = OpenRecordset("SELECT mm_valore, mm_quant FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2" &
                                                 " AND mm_serie = @p3 AND mm_numdoc = @p4 AND mm_riga = @p5", strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga)
        If dttRiga.Rows.Count = 0 OrElse CLN__STD.NTSCDec(dttRiga.Rows(0)("mm_quant")) = 0 Then Return 0
        Return CLN__STD.ArrDbl(CLN__STD.NTSCDec(dttRiga.Rows(0)("mm_valore")) / CLN__STD.NTSCDec(dttRiga.Rows(0)("mm_quant")), TrovaNdecSuPrzUn(0))
    End Function

    ''' <summary>Number and date of the cash-register receipt (testmagc tm_numsco, tm_datsco) of the taking oDoc.</summary>
    Public Overridable Function EstremiCorrispettivo(ByVal oDoc As NTSDoc) As DataTable
        Return OpenRecordset("SELECT tm_numsco, tm_datsco FROM testmagc WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2" &
                             " AND tm_serie = @p3 AND tm_numdoc = @p4", oDoc.strDitta, oDoc.strTipork, oDoc.nAnno, oDoc.strSerie, oDoc.lNumdoc)
    End Function
#End Region

#Region "Letture ordini"
    ''' <summary>
    ''' Rows still open (mo_flevas not 'S') of order strTipork/nAnno/strSerie/lNumord, or only row
    ''' lRiga when it is not 0, with the article's ar_gesfasi and ar_codiva, in dttMovord; their
    ''' size rows (movordtc) in dttMovordTC.
    ''' </summary>
    Public Overridable Function GetMovord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttMovord As DataTable, ByRef dttMovordTC As DataTable) As Boolean
        dttMovord = OpenRecordset("SELECT movord.*, ar_gesfasi, ar_codiva FROM movord" & _
            " LEFT JOIN artico ON artico.codditt = movord.codditt AND ar_codart = mo_codart" & _
            " WHERE movord.codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4" & _
            " AND (@p5 = 0 OR mo_riga = @p5) AND mo_flevas <> 'S' ORDER BY mo_riga", _
            strDitta, strTipork, nAnno, strSerie, lNumord, lRiga)
        dttMovordTC = OpenRecordset("SELECT movordtc.* FROM movordtc INNER JOIN movord ON movord.codditt = movordtc.codditt" & _
            " AND movord.mo_tipork = movordtc.mo_tipork AND movord.mo_anno = movordtc.mo_anno AND movord.mo_serie = movordtc.mo_serie" & _
            " AND movord.mo_numord = movordtc.mo_numord AND movord.mo_riga = movordtc.mo_riga" & _
            " WHERE movordtc.codditt = @p0 AND movordtc.mo_tipork = @p1 AND movordtc.mo_anno = @p2 AND movordtc.mo_serie = @p3" & _
            " AND movordtc.mo_numord = @p4 AND (@p5 = 0 OR movordtc.mo_riga = @p5) AND movord.mo_flevas <> 'S' ORDER BY movordtc.mo_riga", _
            strDitta, strTipork, nAnno, strSerie, lNumord, lRiga)
        Return True
    End Function

    ''' <summary>
    ''' For row lRiga of production order nAnno/strSerie/lNumord: its commitments still open
    ''' (order type strTipork, "Y", rows whose mo_rigaor is lRiga) in dttImpegni, and the phases of
    ''' the production order row (attivit, with the costs of the phase's work centre from assolav)
    ''' in dttLavorazioni.
    ''' </summary>
    Public Overridable Function GetMovordY(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttImpegni As DataTable, ByRef dttLavorazioni As DataTable) As Boolean
        dttImpegni = OpenRecordset("SELECT movord.*, ar_gesfasi, ar_codiva FROM movord" & _
            " LEFT JOIN artico ON artico.codditt = movord.codditt AND ar_codart = mo_codart" & _
            " WHERE movord.codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4" & _
            " AND mo_rigaor = @p5 AND mo_flevas <> 'S' ORDER BY mo_riga", _
            strDitta, strTipork, nAnno, strSerie, lNumord, lRiga)
        dttLavorazioni = OpenRecordset("SELECT attivit.*, as_codcent, as_cmacora, as_cmacoratt, as_pagaora, as_pagaoratt, as_controp, as_codcena" & _
            " FROM attivit LEFT JOIN assolav ON assolav.codditt = attivit.codditt AND as_codlavo = at_codlavo" & _
            " WHERE attivit.codditt = @p0 AND at_tipork = 'H' AND at_anno = @p1 AND at_serie = @p2 AND at_numord = @p3 AND at_riga = @p4" & _
            " ORDER BY at_fase", _
            strDitta, nAnno, strSerie, lNumord, lRiga)
        Return True
    End Function

    ''' <summary>Adds to each commitment of dttImpegni the size quantities of its movordtc row.</summary>
    Public Overridable Function GetMovordY_TC(ByRef dttImpegni As DataTable) As Boolean
        Dim dttTc As DataTable
        For Each dtrImp As DataRow In dttImpegni.Rows
            dttTc = OpenRecordset("SELECT * FROM movordtc WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3" & _
                " AND mo_numord = @p4 AND mo_riga = @p5", dtrImp("codditt"), dtrImp("mo_tipork"), dtrImp("mo_anno"), dtrImp("mo_serie"), _
                dtrImp("mo_numord"), dtrImp("mo_riga"))
            If dttTc.Rows.Count = 0 Then Continue For
            For Each dtcTc As DataColumn In dttTc.Columns
                If Not dttImpegni.Columns.Contains(dtcTc.ColumnName) Then dttImpegni.Columns.Add(dtcTc.ColumnName, dtcTc.DataType)
                dtrImp(dtcTc.ColumnName) = dttTc.Rows(0)(dtcTc.ColumnName)
            Next
        Next
        Return True
    End Function

    Public Overridable Sub GetMovordValoremmQuant(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dQuaRes As Decimal, ByRef dColRes As Decimal, ByRef strFlevas As String, ByRef dValRes As Decimal)
        ' What is left of order row strTipork/nAnno/strSerie/lNumord/lRiga: quantity and packages
        ' ordered less evaded, its flag and the value of that quantity (0 when the row is missing).
        Dim dttOrd As DataTable = OpenRecordset("SELECT CAST(mo_quant - mo_quaeva AS REAL) AS QuaRes, CAST(mo_colli - mo_coleva AS REAL) AS ColRes, mo_flevas," &
                                                " CAST(CASE WHEN mo_quant = 0 THEN 0 ELSE mo_valore * (mo_quant - mo_quaeva) / mo_quant END AS REAL) AS ValRes" &
                                                " FROM movord WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4 AND mo_riga = @p5",
                                                strDitta, strTipork, nAnno, strSerie, lNumord, lRiga)
        dQuaRes = 0 : dColRes = 0 : strFlevas = "" : dValRes = 0
        If dttOrd.Rows.Count = 0 Then Return
        dQuaRes = CLN__STD.NTSCDec(dttOrd.Rows(0)("QuaRes"))
        dColRes = CLN__STD.NTSCDec(dttOrd.Rows(0)("ColRes"))
        strFlevas = CLN__STD.NTSCStr(dttOrd.Rows(0)("mo_flevas"))
        dValRes = CLN__STD.NTSCDec(dttOrd.Rows(0)("ValRes"))
    End Sub

    ''' <summary>
    ''' Order row lRiga as the order-row search lists it: only while still open, with the
    ''' selection columns xx_quadaeva (its residual, mo_quant - mo_quaeva) and xx_flevasdaeva ("C").
    ''' </summary>
    Public Overridable Function GetRigaOrdineDaEvadereLikeHLMO(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttRiga As DataTable) As Boolean
        Dim dttTC As DataTable = Nothing
        If Not GetMovord(strDitta, strTipork, nAnno, strSerie, lNumord, lRiga, dttRiga, dttTC) Then Return False
        AggiungiColonneDaEvadere(dttRiga)
        Return True
    End Function

    ''' <summary>Adds to the order rows of dtt the selection columns of the order-row search: xx_quadaeva (mo_quant - mo_quaeva) and xx_flevasdaeva ("C").</summary>
    Private Shared Sub AggiungiColonneDaEvadere(ByVal dtt As DataTable)
        dtt.Columns.Add("xx_quadaeva", GetType(Decimal))
        dtt.Columns.Add("xx_flevasdaeva", GetType(String))
        For Each dtrRiga As DataRow In dtt.Rows
            dtrRiga("xx_quadaeva") = CLN__STD.NTSCDec(dtrRiga("mo_quant")) - CLN__STD.NTSCDec(dtrRiga("mo_quaeva"))
            dtrRiga("xx_flevasdaeva") = "C"
        Next
        dtt.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Rows still open of the customer orders ("R") of lConto in currency nValuta and VAT mode
    ''' strScorpo that order article strCodart/nFase, oldest first, with the selection columns
    ''' of the order-row search (xx_quadaeva, xx_flevasdaeva).
    ''' </summary>
    Public Overridable Function GetOrdiniPerAutoevasione(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lConto As Integer, ByVal nValuta As Integer, ByVal strScorpo As String, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT movord.*, ar_gesfasi, ar_codiva FROM movord" & _
            " INNER JOIN testord ON testord.codditt = movord.codditt AND td_tipork = mo_tipork AND td_anno = mo_anno" & _
            " AND td_serie = mo_serie AND td_numord = mo_numord" & _
            " LEFT JOIN artico ON artico.codditt = movord.codditt AND ar_codart = mo_codart" & _
            " WHERE movord.codditt = @p0 AND mo_tipork = 'R' AND mo_codart = @p1 AND mo_fase = @p2 AND td_conto = @p3" & _
            " AND td_valuta = @p4 AND td_scorpo = @p5 AND mo_flevas <> 'S'" & _
            " ORDER BY td_datord, mo_anno, mo_serie, mo_numord, mo_riga", _
            strDitta, strCodart, nFase, lConto, nValuta, strScorpo)
        AggiungiColonneDaEvadere(dttOut)
        Return True
    End Function

    ''' <summary>
    ''' Work records (lavcent rows of "G" documents) booked on phase nFase of order row
    ''' strTipork/nAnno/strSerie/lNumord/lRiga whose quantity is not yet all taken by a load.
    ''' </summary>
    Public Overridable Function GetLavcentFromOrd(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal nFase As Integer, ByRef dttLavcent As DataTable) As Boolean
        dttLavcent = OpenRecordset("SELECT * FROM lavcent WHERE codditt = @p0 AND lce_tipork = 'G' AND lce_ortipo = @p1 AND lce_oranno = @p2" & _
            " AND lce_orserie = @p3 AND lce_ornum = @p4 AND lce_orriga = @p5 AND lce_orfase = @p6 AND lce_qtaes > lce_grqtaeva" & _
            " ORDER BY lce_anno, lce_serie, lce_numdoc, lce_riga, lce_rigaa", _
            strDitta, strTipork, nAnno, strSerie, lNumord, lRiga, nFase)
        Return True
    End Function

    Public Overridable Function GetStatusEXEOrdineNetpro(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer) As Boolean
        ' An order line is being evaded (status EXE) when it still has a quantity booked for
        ' evasion and is not closed.
        Return OpenRecordset("SELECT 1 FROM movord WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4 AND mo_riga = @p5" &
                             " AND mo_quapre > 0 AND mo_flevas <> 'S'",
                             strDitta, strTipork, nAnno, strSerie, lNumord, lRiga).Rows.Count > 0
    End Function

    ''' <summary>
    ''' The picking-note rows ("W" documents) that evade order row strTipork/nAnno/strSerie/lNumord/
    ''' lRiga, with their mm_salcon and xx_evaso ('S' when the note row is evaded to the full, else 'N').
    ''' </summary>
    Public Overridable Sub GetNoteDiPrelievoDaOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttNotePrel As DataTable)
        dttNotePrel = OpenRecordset("SELECT mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_salcon," & _
            " CASE WHEN mm_nprflevas = 'S' THEN 'S' ELSE 'N' END AS xx_evaso FROM movmag" & _
            " WHERE codditt = @p0 AND mm_tipork = 'W' AND mm_ortipo = @p1 AND mm_oranno = @p2 AND mm_orserie = @p3 AND mm_ornum = @p4 AND mm_orriga = @p5", _
            strDitta, strTipork, nAnno, strSerie, lNumord, lRiga)
    End Sub

    Public Overridable Function GetDettaglioEvasioneNota(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByRef dttOut As DataTable) As Boolean
        ' The stored rows that evade row lRiga of picking note strTipork/nAnno/strSerie/lNumdoc
        ' (their mm_np* point at it), with their document's date and account, by date and number.
        dttOut = OpenRecordset("SELECT m.mm_tipork, m.mm_anno, m.mm_serie, m.mm_numdoc, m.mm_riga, t.tm_datdoc, t.tm_conto, m.mm_codart, m.mm_quant, m.mm_colli" &
                               " FROM movmag m INNER JOIN testmag t ON t.codditt = m.codditt AND t.tm_tipork = m.mm_tipork AND t.tm_anno = m.mm_anno" &
                               " AND t.tm_serie = m.mm_serie AND t.tm_numdoc = m.mm_numdoc" &
                               " WHERE m.codditt = @p0 AND m.mm_nptipo = @p1 AND m.mm_npanno = @p2 AND m.mm_npserie = @p3 AND m.mm_npnum = @p4 AND m.mm_npriga = @p5" &
                               " ORDER BY t.tm_datdoc, m.mm_tipork, m.mm_anno, m.mm_serie, m.mm_numdoc, m.mm_riga",
                               strDitta, strTipork, nAnno, strSerie, lNumdoc, lRiga)
        Return True
    End Function
#End Region

#Region "Quantita' evase"
    Public Overridable Function GetQuaevaORD(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strOrTipork As String, ByVal nOrAnno As Integer, ByVal strOrSerie As String, ByVal lOrNum As Integer, ByVal lOrRiga As Integer, ByRef dQuaRes As Decimal, ByRef dQuaEvas As Decimal, ByRef dColEvas As Decimal, ByRef dValEvas As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        ' Order row strOrTipork/nOrAnno/strOrSerie/lOrNum/lOrRiga in dttQuaEvas (no row when missing):
        ' what is left to evade (QuaDiff, ColDiff: ordered less evaded, this document's stored rows
        ' included), its value and flag. dQuaRes and dQuaEvas both get the quantity that document
        ' strTipork/nAnno/strSerie/lNumdoc evades of it as stored (callers read one or the other),
        ' dColEvas and dValEvas its packages and value.
        dttQuaEvas = OpenRecordset("SELECT CAST(mo_quant - mo_quaeva AS REAL) AS QuaDiff, CAST(mo_colli - mo_coleva AS REAL) AS ColDiff, mo_valore, mo_flevas" &
                                   " FROM movord WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4 AND mo_riga = @p5",
                                   strDitta, strOrTipork, nOrAnno, strOrSerie, lOrNum, lOrRiga)
        Dim dttDoc As DataTable = OpenRecordset("SELECT TOTAL(mm_quant) AS QuaEvas, TOTAL(mm_colli) AS ColEvas, TOTAL(mm_valore) AS ValEvas FROM movmag" &
                                                " WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4" &
                                                " AND mm_ortipo = @p5 AND mm_oranno = @p6 AND mm_orserie = @p7 AND mm_ornum = @p8 AND mm_orriga = @p9",
                                                strDitta, strTipork, nAnno, strSerie, lNumdoc, strOrTipork, nOrAnno, strOrSerie, lOrNum, lOrRiga)
        dQuaEvas = CLN__STD.NTSCDec(dttDoc.Rows(0)("QuaEvas"))
        dQuaRes = dQuaEvas
        dColEvas = CLN__STD.NTSCDec(dttDoc.Rows(0)("ColEvas"))
        dValEvas = CLN__STD.NTSCDec(dttDoc.Rows(0)("ValEvas"))
        Return True
    End Function

    Public Overridable Function GetQuaevaNOTA(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strNpTipork As String, ByVal nNpAnno As Integer, ByVal strNpSerie As String, ByVal lNpNum As Integer, ByVal lNpRiga As Integer, ByRef dQuaRes As Decimal, ByRef dQuaEvas As Decimal, ByRef dColEvas As Decimal, ByRef dValEvas As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        ' As GetQuaevaORD for row strNpTipork/nNpAnno/strNpSerie/lNpNum/lNpRiga of a picking note:
        ' what is left of it (booked less evaded), its value (mm_nprvalore) and flag (mm_nprflevas).
        dttQuaEvas = OpenRecordset("SELECT CAST(mm_quant - mm_nprquaeva AS REAL) AS QuaDiff, CAST(mm_colli - mm_nprcoleva AS REAL) AS ColDiff, mm_nprvalore, mm_nprflevas" &
                                   " FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 AND mm_riga = @p5",
                                   strDitta, strNpTipork, nNpAnno, strNpSerie, lNpNum, lNpRiga)
        Dim dttDoc As DataTable = OpenRecordset("SELECT TOTAL(mm_quant) AS QuaEvas, TOTAL(mm_colli) AS ColEvas, TOTAL(mm_valore) AS ValEvas FROM movmag" &
                                                " WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4" &
                                                " AND mm_nptipo = @p5 AND mm_npanno = @p6 AND mm_npserie = @p7 AND mm_npnum = @p8 AND mm_npriga = @p9",
                                                strDitta, strTipork, nAnno, strSerie, lNumdoc, strNpTipork, nNpAnno, strNpSerie, lNpNum, lNpRiga)
        dQuaEvas = CLN__STD.NTSCDec(dttDoc.Rows(0)("QuaEvas"))
        dQuaRes = dQuaEvas
        dColEvas = CLN__STD.NTSCDec(dttDoc.Rows(0)("ColEvas"))
        dValEvas = CLN__STD.NTSCDec(dttDoc.Rows(0)("ValEvas"))
        Return True
    End Function

    Public Overridable Function GetQuaevaORDtc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strOrTipork As String, ByVal nOrAnno As Integer, ByVal strOrSerie As String, ByVal lOrNum As Integer, ByVal lOrRiga As Integer, ByRef dQuaEva() As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        ' Per size (01..24) of order row strOrTipork/.../lOrRiga: what is left of it in dttQuaEvas
        ' (QuaDiffNN: ordered less what every stored row evading it took, with its flag FLEVAS), and in
        ' dQuaEva(NN) what document strTipork/nAnno/strSerie/lNumdoc took of it as stored.
        Return GetQuaevaRigaTc("mm_or", "mo_flevas AS FLEVAS", "movordtc.mo_quant", "movord INNER JOIN movordtc ON movordtc.codditt = movord.codditt" &
                               " AND movordtc.mo_tipork = movord.mo_tipork AND movordtc.mo_anno = movord.mo_anno AND movordtc.mo_serie = movord.mo_serie" &
                               " AND movordtc.mo_numord = movord.mo_numord AND movordtc.mo_riga = movord.mo_riga",
                               "movord.codditt = @p0 AND movord.mo_tipork = @p1 AND movord.mo_anno = @p2 AND movord.mo_serie = @p3 AND movord.mo_numord = @p4 AND movord.mo_riga = @p5",
                               strDitta, strTipork, nAnno, strSerie, lNumdoc, strOrTipork, nOrAnno, strOrSerie, lOrNum, lOrRiga, dQuaEva, dttQuaEvas)
    End Function

    Public Overridable Function GetQuaevaNOTAtc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strNpTipork As String, ByVal nNpAnno As Integer, ByVal strNpSerie As String, ByVal lNpNum As Integer, ByVal lNpRiga As Integer, ByRef dQuaEva() As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        ' As GetQuaevaORDtc for row strNpTipork/.../lNpRiga of a picking note: booked per size less
        ' what the stored rows evading it took (QuaDiffNN, with the note row's flag mm_nprflevas).
        Return GetQuaevaRigaTc("mm_np", "np.mm_nprflevas", "nptc.mm_quant", "movmag np INNER JOIN movmagtc nptc ON nptc.codditt = np.codditt" &
                               " AND nptc.mm_tipork = np.mm_tipork AND nptc.mm_anno = np.mm_anno AND nptc.mm_serie = np.mm_serie" &
                               " AND nptc.mm_numdoc = np.mm_numdoc AND nptc.mm_riga = np.mm_riga",
                               "np.codditt = @p0 AND np.mm_tipork = @p1 AND np.mm_anno = @p2 AND np.mm_serie = @p3 AND np.mm_numdoc = @p4 AND np.mm_riga = @p5",
                               strDitta, strTipork, nAnno, strSerie, lNumdoc, strNpTipork, nNpAnno, strNpSerie, lNpNum, lNpRiga, dQuaEva, dttQuaEvas)
    End Function

    ''' <summary>
    ''' GetQuaevaORDtc and GetQuaevaNOTAtc: the origin row is read from strTabOrig by its key
    ''' strChiaveOrig (@p0..@p5) with strFlag and, per size NN, QuaDiffNN (strQuantOrig & NN less
    ''' what every stored row linked to it by strPrefEva, "mm_or" or "mm_np", took); dQuaEva(NN)
    ''' gets what document strTipork/nAnno/strSerie/lNumdoc took of it as stored.
    ''' </summary>
    Private Function GetQuaevaRigaTc(ByVal strPrefEva As String, ByVal strFlag As String, ByVal strQuantOrig As String, ByVal strTabOrig As String, ByVal strChiaveOrig As String,
                                     ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer,
                                     ByVal strOrTipork As String, ByVal nOrAnno As Integer, ByVal strOrSerie As String, ByVal lOrNum As Integer, ByVal lOrRiga As Integer,
                                     ByRef dQuaEva() As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        Dim strSomme As String = ""
        Dim strDiff As String = ""
        For i As Integer = 1 To 24
            strSomme &= If(i > 1, ", ", "") & "TOTAL(movmagtc.mm_quant" & i.ToString("00") & ") AS q" & i.ToString("00")
            strDiff &= ", CAST(" & strQuantOrig & i.ToString("00") & " - eva.q" & i.ToString("00") & " AS REAL) AS QuaDiff" & i.ToString("00")
        Next
        Dim strEvasa As String = "SELECT " & strSomme & " FROM movmagtc INNER JOIN movmag ON movmag.codditt = movmagtc.codditt AND movmag.mm_tipork = movmagtc.mm_tipork" &
                                 " AND movmag.mm_anno = movmagtc.mm_anno AND movmag.mm_serie = movmagtc.mm_serie AND movmag.mm_numdoc = movmagtc.mm_numdoc AND movmag.mm_riga = movmagtc.mm_riga" &
                                 " WHERE movmag.codditt = @p0 AND " & strPrefEva & "tipo = @p1 AND " & strPrefEva & "anno = @p2 AND " & strPrefEva & "serie = @p3 AND " &
                                 strPrefEva & "num = @p4 AND " & strPrefEva & "riga = @p5"
        dttQuaEvas = OpenRecordset("SELECT " & strFlag & strDiff & " FROM " & strTabOrig & ", (" & strEvasa & ") AS eva WHERE " & strChiaveOrig,
                                   strDitta, strOrTipork, nOrAnno, strOrSerie, lOrNum, lOrRiga)
        Dim dttDoc As DataTable = OpenRecordset(strEvasa & " AND movmag.mm_tipork = @p6 AND movmag.mm_anno = @p7 AND movmag.mm_serie = @p8 AND movmag.mm_numdoc = @p9",
                                                strDitta, strOrTipork, nOrAnno, strOrSerie, lOrNum, lOrRiga, strTipork, nAnno, strSerie, lNumdoc)
        If dQuaEva Is Nothing OrElse dQuaEva.Length < 25 Then ReDim dQuaEva(25)
        For i As Integer = 1 To 24
            dQuaEva(i) = CLN__STD.NTSCDec(dttDoc.Rows(0)("q" & i.ToString("00")))
        Next
        Return True
    End Function

    Public Overridable Function GetQuaevaAttivit(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strOrTipork As String, ByVal nOrAnno As Integer, ByVal strOrSerie As String, ByVal lOrNum As Integer, ByVal lOrRiga As Integer, ByVal nOrFase As Integer, ByRef dQuaRes As Decimal, ByRef dQuaEvas As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        ' Activity (phase nOrFase of order row strOrTipork/.../lOrRiga) in dttQuaEvas: what is left of
        ' it (QuantDiff: planned less done) and its flag at_flevas. dQuaRes and dQuaEvas both get
        ' what the processing rows of document strTipork/.../lNumdoc declared on it as stored (good
        ' plus scrapped; callers read one or the other).
        dttQuaEvas = OpenRecordset("SELECT CAST(at_qtapr - at_qtaes AS REAL) AS QuantDiff, at_flevas FROM attivit WHERE codditt = @p0 AND at_tipork = @p1" &
                                   " AND at_anno = @p2 AND at_serie = @p3 AND at_numord = @p4 AND at_riga = @p5 AND at_fase = @p6",
                                   strDitta, strOrTipork, nOrAnno, strOrSerie, lOrNum, lOrRiga, nOrFase)
        Dim dttDoc As DataTable = OpenRecordset("SELECT TOTAL(lce_qtaes + lce_qtascart) AS QuaEvas FROM lavcent WHERE codditt = @p0 AND lce_tipork = @p1" &
                                                " AND lce_anno = @p2 AND lce_serie = @p3 AND lce_numdoc = @p4 AND lce_ortipo = @p5 AND lce_oranno = @p6" &
                                                " AND lce_orserie = @p7 AND lce_ornum = @p8 AND lce_orriga = @p9 AND lce_orfase = @p10",
                                                strDitta, strTipork, nAnno, strSerie, lNumdoc, strOrTipork, nOrAnno, strOrSerie, lOrNum, lOrRiga, nOrFase)
        dQuaEvas = CLN__STD.NTSCDec(dttDoc.Rows(0)("QuaEvas"))
        dQuaRes = dQuaEvas
        Return True
    End Function

    Public Overridable Function GetQuaevaLavcentG(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strGTipork As String, ByVal nGAnno As Integer, ByVal strGSerie As String, ByVal lGNumdoc As Integer, ByVal lGRiga As Integer, ByVal lGRigaa As Integer, ByRef dttQuaEvas As DataTable, ByRef dQtaevaPrec As Decimal, ByRef dQtascartPrec As Decimal, ByRef dTattEvadiPrec As Decimal, ByRef dTeseEvadiPrec As Decimal) As Boolean
        ' Processing row lGRiga/lGRigaa of progress document strGTipork/.../lGNumdoc in dttQuaEvas:
        ' what is left of its good and scrapped quantities and of its set-up and run times (declared
        ' less already taken by later documents). The Prec values get what document strTipork/.../
        ' lNumdoc took of it as stored.
        dttQuaEvas = OpenRecordset("SELECT CAST(lce_qtaes - lce_grqtaeva AS REAL) AS QuaDiff, CAST(lce_qtascart - lce_grqtaevasca AS REAL) AS QuascaDiff," &
                                   " CAST(lce_tempatte - lce_grtatteva AS REAL) AS TattDiff, CAST(lce_tempese - lce_grteseeva AS REAL) AS TeseDiff FROM lavcent" &
                                   " WHERE codditt = @p0 AND lce_tipork = @p1 AND lce_anno = @p2 AND lce_serie = @p3 AND lce_numdoc = @p4 AND lce_riga = @p5 AND lce_rigaa = @p6",
                                   strDitta, strGTipork, nGAnno, strGSerie, lGNumdoc, lGRiga, lGRigaa)
        Dim dttDoc As DataTable = OpenRecordset("SELECT TOTAL(lce_qtaes) AS Qtaeva, TOTAL(lce_qtascart) AS Qtascart, TOTAL(lce_tempatte) AS Tatt, TOTAL(lce_tempese) AS Tese" &
                                                " FROM lavcent WHERE codditt = @p0 AND lce_tipork = @p1 AND lce_anno = @p2 AND lce_serie = @p3 AND lce_numdoc = @p4" &
                                                " AND lce_gtipork = @p5 AND lce_ganno = @p6 AND lce_gserie = @p7 AND lce_gnumdoc = @p8 AND lce_griga = @p9 AND lce_grigaa = @p10",
                                                strDitta, strTipork, nAnno, strSerie, lNumdoc, strGTipork, nGAnno, strGSerie, lGNumdoc, lGRiga, lGRigaa)
        dQtaevaPrec = CLN__STD.NTSCDec(dttDoc.Rows(0)("Qtaeva"))
        dQtascartPrec = CLN__STD.NTSCDec(dttDoc.Rows(0)("Qtascart"))
        dTattEvadiPrec = CLN__STD.NTSCDec(dttDoc.Rows(0)("Tatt"))
        dTeseEvadiPrec = CLN__STD.NTSCDec(dttDoc.Rows(0)("Tese"))
        Return True
    End Function
#End Region

#Region "Anagrafiche, articoli e tabelle"
    ''' <summary>The CONAI exemption of customer lConto for the articles of subgroup nSotgru (acn_perescon), when it has one.</summary>
    Public Overridable Sub GetAnaCona(ByVal strDitta As String, ByVal lConto As Integer, ByVal nSotgru As Integer, ByRef dttAnacona As DataTable)
        dttAnacona = OpenRecordset("SELECT * FROM anacona WHERE codditt = @p0 AND acn_conto = @p1 AND acn_sotgru = @p2", strDitta, lConto, nSotgru)
    End Sub

    ''' <summary>
    ''' The CONAI components of strCodart: the rows of its structure (ARTKIT) whose component
    ''' article has CONAI management "S", in row order (ak_riga, ak_codfigli, ak_quant per unit,
    ''' ak_composiz).
    ''' </summary>
    Public Overridable Function GetArticoFigliconai(ByVal strDitta As String, ByVal strCodart As String, ByRef dttFigli As DataTable) As Boolean
        dttFigli = OpenRecordset("SELECT k.ak_riga, k.ak_codfigli, k.ak_quant, k.ak_composiz FROM artkit k INNER JOIN artico a ON a.codditt = k.codditt AND a.ar_codart = k.ak_codfigli" &
                                 " WHERE k.codditt = @p0 AND k.ak_codart = @p1 AND a.ar_gescon = 'S' ORDER BY k.ak_riga", strDitta, strCodart)
        Return True
    End Function

    Public Overridable Function GetDichint(ByVal strDitta As String, ByVal lConto As Integer, ByVal strTipodich As String, ByVal bAncheAnnullate As Boolean, ByVal bAncheScadute As Boolean, ByVal bSoloValideAData As Boolean, ByVal strDatval As String, ByRef dsHldi As DataSet) As Boolean
        ' The declarations of intent of account lConto into table DICHINT of a new dsHldi, latest
        ' first. strTipodich: "C" customers', "F" suppliers', "T" both. Cancelled ones (di_annull
        ' "S") only with bAncheAnnullate; expired ones (ended before strDatval, today when blank)
        ' only with bAncheScadute; bSoloValideAData keeps those in force at strDatval (begun by
        ' then, and not ended).
        Dim dtDatval As Date = If(strDatval.Trim = "", Date.Today, CLN__STD.NTSCDate(strDatval))
        Dim strSQL As String = "SELECT * FROM dichint WHERE codditt = @p0 AND di_conto = @p1 AND (@p2 = 'T' OR di_tipo = @p2)"
        If Not bAncheAnnullate Then strSQL &= " AND di_annull <> 'S'"
        If Not bAncheScadute Or bSoloValideAData Then strSQL &= " AND (di_datfin IS NULL OR date(di_datfin) >= date(@p3))"
        If bSoloValideAData Then strSQL &= " AND (di_datini IS NULL OR date(di_datini) <= date(@p3))"
        Dim dttDich As DataTable = OpenRecordset(strSQL & " ORDER BY di_anno DESC, di_numero DESC", strDitta, lConto, strTipodich, dtDatval)
        dttDich.TableName = "DICHINT"
        dsHldi = New DataSet
        dsHldi.Tables.Add(dttDich)
        Return True
    End Function

    Public Overridable Function GetNregivaPerNumprot(ByVal strDitta As String, ByVal strSerie As String, ByVal nAnno As Integer, ByRef strAlfpro As String) As Integer
        ' The numbering of the purchase documents (type "L") of the series and year names the VAT
        ' register of their protocol and its alphabetic part; 0 when it names none.
        Dim dttNuma As DataTable = OpenRecordset("SELECT tb_nregiva, tb_alfpro FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = 'L' AND tb_numserie = @p1 AND tb_numcodl = @p2",
                                                 strDitta, strSerie, nAnno)
        If dttNuma.Rows.Count = 0 Then Return 0
        strAlfpro = CLN__STD.NTSCStr(dttNuma.Rows(0)("tb_alfpro")).Trim
        Return CLN__STD.NTSCInt(dttNuma.Rows(0)("tb_nregiva"))
    End Function

    Public Overridable Function GetScadEffetti(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal nNumrata As Integer, ByRef dttScad As DataTable) As Boolean
        ' Instalment nNumrata of open item nAnnpar/strAlfpar/lNumpar on account lConto, with its
        ' settling state and registration.
        dttScad = OpenRecordset("SELECT sc_flsaldato, sc_datreg, sc_numreg FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 AND sc_annpar = @p2" &
                                " AND sc_alfpar = @p3 AND sc_numpar = @p4 AND sc_numrata = @p5", strDitta, lConto, nAnnpar, strAlfpar, lNumpar, nNumrata)
        Return True
    End Function

    Public Overridable Function GetTabduri(ByVal strDitta As String, ByVal strDatregef As String, ByVal lNumregef As Integer, ByRef dttTabduri As DataTable) As Boolean
        ' dttTabduri gets the rows of TABDURI for the posting (date and number); any row means the
        ' posting is already in a printed register.
        dttTabduri = OpenRecordset("SELECT * FROM tabduri WHERE codditt = @p0 AND tb_datreg = @p1 AND tb_numreg = @p2",
                                   strDitta, CLN__STD.NTSCDate(strDatregef), lNumregef)
        Return True
    End Function
#End Region

#Region " Salvataggio documento "
    ''' <summary>
    ''' The document's tables: table of ds, database table, column prefix in ds and in the database,
    ''' document key columns. CORPOIMP holds the unload rows ("U") of a production load, stored in
    ''' movmag like the rows.
    ''' </summary>
    Private Shared ReadOnly aTabelleDoc()() As String = {New String() {"TESTA", "testmag", "et_", "tm_", "tm_tipork,tm_anno,tm_serie,tm_numdoc"},
                                                         New String() {"TESTAC", "testmagc", "tm_", "tm_", "tm_tipork,tm_anno,tm_serie,tm_numdoc"},
                                                         New String() {"CORPO", "movmag", "ec_", "mm_", "mm_tipork,mm_anno,mm_serie,mm_numdoc"},
                                                         New String() {"CORPOIMP", "movmag", "ec_", "mm_", "mm_tipork,mm_anno,mm_serie,mm_numdoc"},
                                                         New String() {"CORPOTC", "movmagtc", "ec_", "mm_", "mm_tipork,mm_anno,mm_serie,mm_numdoc"},
                                                         New String() {"CORPOIMPTC", "movmagtc", "ec_", "mm_", "mm_tipork,mm_anno,mm_serie,mm_numdoc"},
                                                         New String() {"LAVCENT", "lavcent", "lce_", "lce_", "lce_tipork,lce_anno,lce_serie,lce_numdoc"},
                                                         New String() {"MOVCLA", "movcla", "mc_", "mc_", "mc_outipo,mc_ouanno,mc_ouserie,mc_ounum"},
                                                         New String() {"MOVMATR", "movmatr", "mma_", "mma_", "mma_tipork,mma_anno,mma_serie,mma_numdoc"},
                                                         New String() {"MOVCONA", "movcona", "mma_", "mma_", "mma_tipork,mma_anno,mma_serie,mma_numdoc"},
                                                         New String() {"SCHETRASP", "schetrasp", "et_", "sct_", "sct_tipork,sct_anno,sct_serie,sct_numdoc"}}

    ''' <summary>
    ''' Saves the document held in ds (TESTA, TESTAC, CORPO, ...) in one transaction. strRet gets
    ''' the message to show (a leading "*N*" means the document number changed).
    ''' bModCollaudi = company module bit 134217728, bModPlafondDich = additional module bit 2097152.
    ''' </summary>
    Public Overridable Function SalvaDocumento(ByRef ds As DataSet, ByVal strState As String, ByVal bModPM As Boolean, ByVal bModTCO As Boolean,
                                               ByVal bProgrCambiato As Boolean, ByVal bNuovoDaImportExport As Boolean, ByVal dtInizEser As Date,
                                               ByVal bCarProdInAvlavp As Boolean, ByVal bSalvaRegistro As Boolean, ByRef strRet As String,
                                               ByVal bCheckeScad As Boolean, ByVal bModCollaudi As Boolean, ByVal bTerzista As Boolean,
                                               ByVal strNetProDB As String, ByVal bFlagRielabFattDiffSuVariazioneDDT As Boolean,
                                               ByVal bModPlafondDich As Boolean, ByVal bCollega_MG_DI As Boolean) As Boolean
        Dim dtrTesta As DataRow = ds.Tables("TESTA").Rows(0)
        Dim strDitta As String = CLN__STD.NTSCStr(dtrTesta("codditt"))
        Dim strTipork As String = CLN__STD.NTSCStr(dtrTesta("et_tipork"))
        Dim nAnno As Integer = CLN__STD.NTSCInt(dtrTesta("et_anno"))
        Dim strSerie As String = CLN__STD.NTSCStr(dtrTesta("et_serie"))
        Dim lNumdoc As Integer = CLN__STD.NTSCInt(dtrTesta("et_numdoc"))
        ' The rows of a production load ("T") come with its unload rows ("U", same number).
        Dim strTipiRighe As String = If(strTipork = "T", "TU", strTipork)
        Dim strNumerazione As String = TipiNumerazione(strTipork).Substring(0, 1)
        Dim bEsiste As Boolean = False
        Dim strTipoEsiste As String = ""
        Dim bOk As Boolean = False

        IniziaTransazione()
        Try
            If strState = "N" Then
                ' A number that another session took meanwhile gives way to the next free one of the
                ' numbering, which is then advanced to the number used. A document brought in by the
                ' import/export is stored already under its number, and is written over.
                If Not bNuovoDaImportExport Then CheckEsist(strDitta, strTipork, nAnno, strSerie, lNumdoc, bEsiste, strTipoEsiste)
                While bEsiste
                    lNumdoc = LegNuma(strDitta, strNumerazione, strSerie, nAnno, True)
                    CheckEsist(strDitta, strTipork, nAnno, strSerie, lNumdoc, bEsiste, strTipoEsiste)
                End While
                SalvaDocumentoNumerazione(strDitta, strNumerazione, strSerie, nAnno, lNumdoc)
            Else
                ' What the stored document evaded is given back before its rows go.
                SalvaDocumentoEvasioni(strDitta, strTipork, nAnno, strSerie, lNumdoc, -1)
                SalvaDocumentoCorrispettivi(ds, strState, strDitta, strTipork, nAnno, strSerie, lNumdoc, False)
            End If

            ' The stored document goes (header and rows of every table), then its tables are written
            ' again from ds.
            For Each aTabella As String() In aTabelleDoc
                Dim aChiave() As String = aTabella(4).Split(","c)
                Esegui("DELETE FROM " & aTabella(1) & " WHERE codditt = @p0 AND instr(@p1, " & aChiave(0) & ") > 0 AND " & aChiave(1) & " = @p2 AND " &
                       aChiave(2) & " = @p3 AND " & aChiave(3) & " = @p4", strDitta, If(aTabella(1).StartsWith("testmag"), strTipork, strTipiRighe), nAnno, strSerie, lNumdoc)
            Next
            If strState <> "D" Then
                For Each aTabella As String() In aTabelleDoc
                    If ds.Tables(aTabella(0)) Is Nothing Then Continue For
                    If aTabella(1) = "movmagtc" AndAlso Not bModTCO Then Continue For
                    SalvaDocumentoTabella(ds.Tables(aTabella(0)), aTabella(1), aTabella(2), aTabella(3), aTabella(4).Split(","c), strDitta, strTipork, nAnno, strSerie, lNumdoc)
                Next
                SalvaDocumentoEvasioni(strDitta, strTipork, nAnno, strSerie, lNumdoc, 1)
                SalvaDocumentoCorrispettivi(ds, strState, strDitta, strTipork, nAnno, strSerie, lNumdoc, True)
                ' The protocol number of a new received document advances its register's numbering.
                If bSalvaRegistro Then
                    SalvaDocumentoNumerazione(strDitta, "P", "A" & If(CLN__STD.NTSCStr(dtrTesta("et_alfpro")) = "", " ", CLN__STD.NTSCStr(dtrTesta("et_alfpro"))) &
                                              CLN__STD.NTSCInt(dtrTesta("et_nregiva")).ToString("000"), nAnno, CLN__STD.NTSCInt(dtrTesta("et_numprot")))
                End If
            End If
            bOk = True
        Finally
            ChiudiTransazione(bOk)
        End Try
        If lNumdoc <> CLN__STD.NTSCInt(dtrTesta("et_numdoc")) Then
            strRet = "*N*" & oApp.Tr(Me, 130658021540468750, "Il numero |" & CLN__STD.NTSCInt(dtrTesta("et_numdoc")).ToString & "| era già stato utilizzato: il documento è stato salvato con il numero |" & lNumdoc.ToString & "|.")
            dtrTesta("et_numdoc") = lNumdoc
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the rows of dtt (a table of the document in memory) into strTabella: each column of the
    ''' database table takes the ds column named with prefix strPrefDs for strPrefDb (tm_flbolli and
    ''' mm_flstat are et_flboll and ec_ricimp in memory); company, type, year, series and number come
    ''' from the header, except that the rows of a production load keep their own "T" or "U".
    ''' </summary>
    Private Sub SalvaDocumentoTabella(ByVal dtt As DataTable, ByVal strTabella As String, ByVal strPrefDs As String, ByVal strPrefDb As String,
                                      ByVal aChiave() As String, ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer,
                                      ByVal strSerie As String, ByVal lNumdoc As Integer)
        Dim dttDb As DataTable = OpenRecordset("SELECT * FROM " & strTabella & " WHERE 0")
        For Each dtrRiga As DataRow In dtt.Rows
            If dtrRiga.RowState = DataRowState.Deleted Then Continue For
            Dim lstColonne As New List(Of String)
            Dim lstValori As New List(Of Object)
            For Each dtcDb As DataColumn In dttDb.Columns
                Dim strColonna As String = dtcDb.ColumnName
                Dim strColonnaDs As String = strColonna
                If strColonna.StartsWith(strPrefDb) Then strColonnaDs = strPrefDs & strColonna.Substring(strPrefDb.Length)
                If strColonna = "tm_flbolli" Then strColonnaDs = "et_flboll"
                If strColonna = "mm_flstat" Then strColonnaDs = "ec_ricimp"
                If strColonna = "codditt" Then
                    lstValori.Add(strDitta)
                ElseIf strColonna = aChiave(0) Then
                    lstValori.Add(If(strTipork = "T" AndAlso dtt.Columns.Contains(strColonnaDs) AndAlso {"T", "U"}.Contains(CLN__STD.NTSCStr(dtrRiga(strColonnaDs))), dtrRiga(strColonnaDs), strTipork))
                ElseIf strColonna = aChiave(1) Then
                    lstValori.Add(nAnno)
                ElseIf strColonna = aChiave(2) Then
                    lstValori.Add(strSerie)
                ElseIf strColonna = aChiave(3) Then
                    lstValori.Add(lNumdoc)
                ElseIf dtt.Columns.Contains(strColonnaDs) Then
                    lstValori.Add(dtrRiga(strColonnaDs))
                Else
                    Continue For
                End If
                lstColonne.Add(strColonna)
            Next
            Esegui("INSERT INTO " & strTabella & " (" & String.Join(", ", lstColonne) & ") VALUES (" &
                   String.Join(", ", lstColonne.Select(Function(s, i) "@p" & i.ToString)) & ")", lstValori.ToArray())
        Next
    End Sub

    ''' <summary>Advances numbering strTipo/strSerie/nAnno (tabnuma) to lNumero when it is behind.</summary>
    Private Sub SalvaDocumentoNumerazione(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer,
                                          ByVal lNumero As Integer)
        Esegui("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES (@p0, @p1, @p2, @p3, @p4)" &
               " ON CONFLICT (codditt, tb_numtipo, tb_numserie, tb_numcodl) DO UPDATE SET tb_numprog = max(tb_numprog, excluded.tb_numprog)",
               strDitta, strTipo, strSerie, nAnno, lNumero)
    End Sub

    ''' <summary>
    ''' Hook of SalvaDocumento for what the rows of document strTipork/nAnno/strSerie/lNumdoc, as
    ''' stored in movmag, evade: order rows (movord) and picking-note rows. It runs inside the save's
    ''' transaction, with nSegno -1 before the stored rows are removed (what they evaded is given
    ''' back) and +1 once the new rows are written.
    ''' </summary>
    Protected Overridable Sub SalvaDocumentoEvasioni(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                                     ByVal lNumdoc As Integer, ByVal nSegno As Integer)
        SalvaDocumentoEvasioniOrdini(strDitta, strTipork, nAnno, strSerie, lNumdoc, nSegno)
        SalvaDocumentoEvasioniNote(strDitta, strTipork, nAnno, strSerie, lNumdoc, nSegno)
    End Sub

    ''' <summary>
    ''' Part of SalvaDocumentoEvasioni for the order rows: each stored row of the document (with
    ''' its "U" rows for a production load) that evades an order row adds (nSegno 1) or gives back
    ''' (nSegno -1) its quantity and packages to mo_quaeva / mo_coleva; a row evading to the full
    ''' (mm_salcon "S") closes the order row (mo_flevas "S") or, given back, opens it again ("C").
    ''' A row that came from a picking note also takes its quantity off what the note had booked
    ''' (mo_quapre / mo_colpre). The rows of a picking note ("W") only book: mo_quapre / mo_colpre,
    ''' and mo_flevapre "S" (booked to the full) or, given back, "N".
    ''' </summary>
    Protected Overridable Sub SalvaDocumentoEvasioniOrdini(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                                           ByVal lNumdoc As Integer, ByVal nSegno As Integer)
        Dim strSQL As String
        Dim dttRighe As DataTable = OpenRecordset("SELECT mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga, mm_quant, mm_colli, mm_salcon, mm_npnum FROM movmag" & _
            " WHERE codditt = @p0 AND instr(@p1, mm_tipork) > 0 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 AND mm_ornum > 0", _
            strDitta, If(strTipork = "T", "TU", strTipork), nAnno, strSerie, lNumdoc)
        For Each dtrRiga As DataRow In dttRighe.Rows
            If strTipork = "W" Then
                strSQL = "UPDATE movord SET mo_quapre = mo_quapre + @p0, mo_colpre = mo_colpre + @p1, mo_flevapre = CASE WHEN @p2 = 'S' THEN @p3 ELSE mo_flevapre END"
            ElseIf CLN__STD.NTSCInt(dtrRiga!mm_npnum) > 0 Then
                strSQL = "UPDATE movord SET mo_quaeva = mo_quaeva + @p0, mo_coleva = mo_coleva + @p1, mo_flevas = CASE WHEN @p2 = 'S' THEN @p3 ELSE mo_flevas END," & _
                    " mo_quapre = mo_quapre - @p0, mo_colpre = mo_colpre - @p1"
            Else
                strSQL = "UPDATE movord SET mo_quaeva = mo_quaeva + @p0, mo_coleva = mo_coleva + @p1, mo_flevas = CASE WHEN @p2 = 'S' THEN @p3 ELSE mo_flevas END"
            End If
            Esegui(strSQL & " WHERE codditt = @p4 AND mo_tipork = @p5 AND mo_anno = @p6 AND mo_serie = @p7 AND mo_numord = @p8 AND mo_riga = @p9", _
                nSegno * CLN__STD.NTSCDec(dtrRiga!mm_quant), nSegno * CLN__STD.NTSCDec(dtrRiga!mm_colli), CLN__STD.NTSCStr(dtrRiga!mm_salcon), _
                If(nSegno > 0, "S", If(strTipork = "W", "N", "C")), strDitta, dtrRiga!mm_ortipo, dtrRiga!mm_oranno, dtrRiga!mm_orserie, _
                dtrRiga!mm_ornum, dtrRiga!mm_orriga)
        Next
    End Sub

    ''' <summary>
    ''' Part of SalvaDocumentoEvasioni for the picking-note rows (movmag rows of "W" documents): each
    ''' stored row of the document that evades a note row adds (nSegno 1) or gives back (nSegno -1)
    ''' its quantity and packages to mm_nprquaeva / mm_nprcoleva; a row evading to the full
    ''' (mm_npsalcon "S") closes the note row (mm_nprflevas "S") or, given back, opens it again ("C").
    ''' </summary>
    Protected Overridable Sub SalvaDocumentoEvasioniNote(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                                         ByVal lNumdoc As Integer, ByVal nSegno As Integer)
        Dim dttRighe As DataTable = OpenRecordset("SELECT mm_nptipo, mm_npanno, mm_npserie, mm_npnum, mm_npriga, mm_quant, mm_colli, mm_npsalcon FROM movmag" & _
            " WHERE codditt = @p0 AND instr(@p1, mm_tipork) > 0 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 AND mm_npnum > 0", _
            strDitta, If(strTipork = "T", "TU", strTipork), nAnno, strSerie, lNumdoc)
        For Each dtrRiga As DataRow In dttRighe.Rows
            Esegui("UPDATE movmag SET mm_nprquaeva = mm_nprquaeva + @p0, mm_nprcoleva = mm_nprcoleva + @p1, mm_nprflevas = CASE WHEN @p2 = 'S' THEN @p3 ELSE mm_nprflevas END" & _
                " WHERE codditt = @p4 AND mm_tipork = @p5 AND mm_anno = @p6 AND mm_serie = @p7 AND mm_numdoc = @p8 AND mm_riga = @p9", _
                nSegno * CLN__STD.NTSCDec(dtrRiga!mm_quant), nSegno * CLN__STD.NTSCDec(dtrRiga!mm_colli), CLN__STD.NTSCStr(dtrRiga!mm_npsalcon), _
                If(nSegno > 0, "S", "C"), strDitta, dtrRiga!mm_nptipo, dtrRiga!mm_npanno, dtrRiga!mm_npserie, dtrRiga!mm_npnum, dtrRiga!mm_npriga)
        Next
    End Sub

    ''' <summary>
    ''' Hook of SalvaDocumento for the takings ("C") that a figurative invoice imports, inside the
    ''' save's transaction. Before the stored document goes (bMarca False) the takings linked to it
    ''' (tm_tiporkfat, tm_annfat, tm_alffat its series, tm_numfat) are given back: tm_flfatt "N" and
    ''' the link emptied. Once its rows are written (bMarca True) each taking that a row names
    ''' (xx_rifcorr: type|year|series|number|VAT code) is marked invoiced by it (tm_flfatt "S", the
    ''' link and tm_datfat). xx_rifcorr is not stored: the rows of a reopened invoice name no taking,
    ''' and while a row names none a re-save leaves the links as they are.
    ''' </summary>
    Protected Overridable Sub SalvaDocumentoCorrispettivi(ByVal ds As DataSet, ByVal strState As String, ByVal strDitta As String, ByVal strTipork As String,
                                                          ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal bMarca As Boolean)
        Dim dttCorpo As DataTable = ds.Tables("CORPO")
        Dim bRifcorr As Boolean = dttCorpo IsNot Nothing AndAlso dttCorpo.Columns.Contains("xx_rifcorr")
        If Not bMarca Then
            If strState <> "D" AndAlso (Not bRifcorr OrElse dttCorpo.Select("ISNULL(xx_rifcorr, '') = ''").Length > 0) Then Return
            Esegui("UPDATE testmag SET tm_flfatt = 'N', tm_tiporkfat = ' ', tm_annfat = 0, tm_alffat = ' ', tm_numfat = 0, tm_datfat = NULL" &
                   " WHERE codditt = @p0 AND tm_tipork = 'C' AND tm_tiporkfat = @p1 AND tm_annfat = @p2 AND tm_alffat = @p3 AND tm_numfat = @p4",
                   strDitta, strTipork, nAnno, strSerie, lNumdoc)
        ElseIf bRifcorr Then
            For Each dtrRiga As DataRow In dttCorpo.Select("ISNULL(xx_rifcorr, '') <> ''")
                Dim aRif() As String = CLN__STD.NTSCStr(dtrRiga("xx_rifcorr")).Split("|"c)
                Esegui("UPDATE testmag SET tm_flfatt = 'S', tm_tiporkfat = @p0, tm_annfat = @p1, tm_alffat = @p2, tm_numfat = @p3, tm_datfat = @p4" &
                       " WHERE codditt = @p5 AND tm_tipork = @p6 AND tm_anno = @p7 AND tm_serie = @p8 AND tm_numdoc = @p9",
                       strTipork, nAnno, strSerie, lNumdoc, CLN__STD.NTSCDate(ds.Tables("TESTA").Rows(0)("et_datdoc")), strDitta,
                       aRif(0), CLN__STD.NTSCInt(aRif(1)), aRif(2), CLN__STD.NTSCInt(aRif(3)))
            Next
        End If
    End Sub

    ''' <summary>bModCA = company module bit 128. Checks the competence dates for contropartita nControp; bRifBoi comes back True when they apply.</summary>
    Public Overridable Function SalvaDocumentoTestDataComp(ByVal strDitta As String, ByVal nControp As Integer, ByVal bModCA As Boolean,
                                                           ByRef bRifBoi As Boolean) As Boolean
        ' The account of counterpart nControp requires the competence period when its general
        ' account (an_flrifboi) or, with analytic accounting, its analytic account (ac_flrifboi) says so.
        Dim dttConto As DataTable = OpenRecordset("SELECT an_flrifboi, (SELECT ac_flrifboi FROM anagca WHERE anagca.codditt = anagra.codditt AND ac_conto = an_conto) AS ac_flrifboi" &
                                                  " FROM tabcove INNER JOIN anagra ON anagra.codditt = @p0 AND an_conto = tb_concove WHERE tb_codcove = @p1", strDitta, nControp)
        bRifBoi = False
        If dttConto.Rows.Count > 0 Then
            bRifBoi = CLN__STD.NTSCStr(dttConto.Rows(0)("an_flrifboi")) = "S" OrElse (bModCA AndAlso CLN__STD.NTSCStr(dttConto.Rows(0)("ac_flrifboi")) = "S")
        End If
        Return True
    End Function

    ''' <summary>Gives the columns of table strTabella in ds the defaults of the database table strTabella.</summary>
    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByRef ds As DataSet)
        SetTableDefaultValueFromDB(strTabella, strTabella, ds)
    End Sub

    ''' <summary>As above, for the table named strTabellaDs in ds (e.g. MOVMAG defaults into MOVMAGIMP).</summary>
    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByVal strTabellaDs As String, ByRef ds As DataSet)
        ' The DEFAULT of each column in Schema.sql ('text' or a number) becomes the DefaultValue of
        ' the column of the same name in ds.Tables(strTabellaDs).
        Dim dttColonne As DataTable = OpenRecordset("SELECT name, dflt_value FROM pragma_table_info(@p0)", strTabella.ToLower)
        With ds.Tables(strTabellaDs)
            For Each dtrCol As DataRow In dttColonne.Rows
                Dim strDefault As String = CLN__STD.NTSCStr(dtrCol("dflt_value"))
                Dim strCol As String = dtrCol("name").ToString
                If strDefault = "" Or Not .Columns.Contains(strCol) Then Continue For
                If strDefault.StartsWith("'") Then strDefault = strDefault.Substring(1, strDefault.Length - 2).Replace("''", "'")
                .Columns(strCol).DefaultValue = Convert.ChangeType(strDefault, .Columns(strCol).DataType, Globalization.CultureInfo.InvariantCulture)
            Next
        End With
    End Sub
#End Region

#Region " Testata documento "
    Public Overridable Function GetTimeStampTestmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                                    ByVal lNumdoc As Integer) As Date
        ' tm_ultagg, the moment of the last save; a document not found gives the empty date.
        Dim dttTm As DataTable = OpenRecordset("SELECT tm_ultagg FROM testmag WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4",
                                               strDitta, strTipork, nAnno, strSerie, lNumdoc)
        If dttTm.Rows.Count = 0 Then Return CLN__STD.NTSCDate(DBNull.Value)
        Return CLN__STD.NTSCDate(dttTm.Rows(0)("tm_ultagg"))
    End Function

    ''' <summary>Rows of dttCorpo whose source order changed since they were read come back in dttOut.</summary>
    Public Overridable Function GetTimeStampTestmagOrdin(ByVal strDitta As String, ByVal dttCorpo As DataTable, ByRef dttOut As DataTable) As Boolean
        ' The order rows evaded by dttCorpo whose mo_ultagg is no longer the one read with them
        ' (xxo_orultagg); rows that carry no timestamp are not checked.
        Return GetTimeStampFonti(strDitta, dttCorpo, "ec_or", "xxo_orultagg", "movord", "mo_tipork,mo_anno,mo_serie,mo_numord,mo_riga", "mo_ultagg", dttOut)
    End Function

    ''' <summary>Rows of dttCorpo whose source picking note changed since they were read come back in dttOut.</summary>
    Public Overridable Function GetTimeStampTestmagNotePrel(ByVal strDitta As String, ByVal dttCorpo As DataTable, ByRef dttOut As DataTable) As Boolean
        ' The picking-note rows evaded by dttCorpo whose mm_ultagg is no longer the one read with them
        ' (xxo_npultagg); rows that carry no timestamp are not checked.
        Return GetTimeStampFonti(strDitta, dttCorpo, "ec_np", "xxo_npultagg", "movmag", "mm_tipork,mm_anno,mm_serie,mm_numdoc,mm_riga", "mm_ultagg", dttOut)
    End Function

    ''' <summary>Rows of dttCorpo whose source fiscal receipt changed since they were read come back in dttOut.</summary>
    Public Overridable Function GetTimeStampTestmagRicFisc(ByVal strDitta As String, ByVal dttCorpo As DataTable, ByRef dttOut As DataTable) As Boolean
        ' The fiscal receipts re-issued by dttCorpo whose tm_ultagg is no longer the one read with
        ' them (xxo_orultagg); rows that carry no timestamp are not checked.
        Return GetTimeStampFonti(strDitta, dttCorpo, "ec_pr", "xxo_orultagg", "testmag", "tm_tipork,tm_anno,tm_serie,tm_numdoc", "tm_ultagg", dttOut)
    End Function

    ''' <summary>
    ''' GetTimeStampTestmag*: the rows of dttCorpo that name a source row of strTabella through
    ''' strPrefCorpo & tipo, anno, serie, num (not 0), riga (as far as its key strChiave goes) are
    ''' checked; dttOut gets the key of each source row whose strUltagg is no longer the one read
    ''' with it (strCampoUltagg). Rows that carry no timestamp are not checked.
    ''' </summary>
    Private Function GetTimeStampFonti(ByVal strDitta As String, ByVal dttCorpo As DataTable, ByVal strPrefCorpo As String, ByVal strCampoUltagg As String,
                                       ByVal strTabella As String, ByVal strChiave As String, ByVal strUltagg As String, ByRef dttOut As DataTable) As Boolean
        Dim aChiave() As String = strChiave.Split(","c)
        Dim aCampiCorpo() As String = {"tipo", "anno", "serie", "num", "riga"}
        Dim strWhere As String = ""
        For i As Integer = 0 To aChiave.Length - 1
            strWhere &= " AND " & aChiave(i) & " = @p" & (i + 1).ToString
        Next
        dttOut = OpenRecordset("SELECT " & strChiave & " FROM " & strTabella & " WHERE 0")
        For Each dtrRiga As DataRow In dttCorpo.Select(strPrefCorpo & "num > 0")
            If Not dttCorpo.Columns.Contains(strCampoUltagg) OrElse IsDBNull(dtrRiga(strCampoUltagg)) Then Continue For
            Dim aValori(aChiave.Length) As Object
            aValori(0) = strDitta
            For i As Integer = 0 To aChiave.Length - 1
                aValori(i + 1) = dtrRiga(strPrefCorpo & aCampiCorpo(i))
            Next
            Dim dttFonte As DataTable = OpenRecordset("SELECT " & strChiave & ", " & strUltagg & " FROM " & strTabella & " WHERE codditt = @p0" & strWhere, aValori)
            If dttFonte.Rows.Count > 0 AndAlso CLN__STD.NTSCDate(dttFonte.Rows(0)(strUltagg)) <> CLN__STD.NTSCDate(dtrRiga(strCampoUltagg)) Then
                dttOut.Rows.Add(dttFonte.Rows(0).ItemArray.Take(aChiave.Length).ToArray())
            End If
        Next
        Return True
    End Function

    Public Overridable Function IsDocRetail(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                            ByVal lNumdoc As Integer) As Boolean
        ' A document made by the retail programs carries tm_retail 'S' in TESTMAGC.
        Return OpenRecordset("SELECT 1 FROM testmagc WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4 AND tm_retail = 'S'",
                             strDitta, strTipork, nAnno, strSerie, lNumdoc).Rows.Count > 0
    End Function

    Public Overridable Function IsFatturaFigurativa(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String) As Boolean
        ' A figurative invoice is an immediate invoice ("A") of a series whose numbering is marked
        ' as figurative.
        If strTipork <> "A" Then Return False
        Return OpenRecordset("SELECT 1 FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = 'A' AND tb_numserie = @p1 AND tb_numcodl = @p2 AND tb_fattfigur = 'S'",
                             strDitta, strSerie, nAnno).Rows.Count > 0
    End Function

    Public Overridable Function VerificaInEvasioneFattFigurativa(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer,
                                                                 ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        ' True when documents (receipts) are linked to the figurative invoice: their tm_tiporkfat,
        ' tm_annfat, tm_alffat (its series) and tm_numfat name it.
        Return OpenRecordset("SELECT 1 FROM testmag WHERE codditt = @p0 AND tm_tiporkfat = @p1 AND tm_annfat = @p2 AND tm_alffat = @p3 AND tm_numfat = @p4 LIMIT 1",
                             strDitta, strTipork, nAnno, strSerie, lNumdoc).Rows.Count > 0
    End Function

    Public Overridable Function VerificaMovimentoGiftCard(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer,
                                                          ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        ' True when the document moved a gift card (movgift).
        Return OpenRecordset("SELECT mg_numdoc FROM movgift WHERE codditt = @p0 AND mg_tipork = @p1 AND mg_anno = @p2 AND mg_serie = @p3 AND mg_numdoc = @p4",
                             strDitta, strTipork, nAnno, strSerie, lNumdoc).Rows.Count > 0
    End Function

    Public Overridable Function VerificaMovimentoPunti(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer,
                                                       ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        ' True when the document moved fidelity points (movpunti).
        Return OpenRecordset("SELECT mp_numdoc FROM movpunti WHERE codditt = @p0 AND mp_tipork = @p1 AND mp_anno = @p2 AND mp_serie = @p3 AND mp_numdoc = @p4",
                             strDitta, strTipork, nAnno, strSerie, lNumdoc).Rows.Count > 0
    End Function

    Public Overridable Function TestCa2InCG(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                            ByVal lNumdoc As Integer) As Boolean
        ' True when the document has analytic movements posted to general accounting (movanal).
        Return OpenRecordset("SELECT mn_numdoc FROM movanal WHERE codditt = @p0 AND mn_tipork = @p1 AND mn_anno = @p2 AND mn_serie = @p3 AND mn_numdoc = @p4",
                             strDitta, strTipork, nAnno, strSerie, lNumdoc).Rows.Count > 0
    End Function

    ''' <summary>Next number of numbering strTipo/strSerie/nAnno; bAggiorna stores it.</summary>
    Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer,
                                        ByVal bAggiorna As Boolean) As Integer
        ' TABNUMA keeps the last number used; a numbering without a row starts from 1.
        Dim dttNuma As DataTable = OpenRecordset("SELECT tb_numprog FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numcodl = @p3",
                                                 strDitta, strTipo, strSerie, nAnno)
        Dim lNumero As Integer = If(dttNuma.Rows.Count = 0, 0, CLN__STD.NTSCInt(dttNuma.Rows(0)("tb_numprog"))) + 1
        If bAggiorna Then
            Esegui("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES (@p0, @p1, @p2, @p3, @p4)" &
                   " ON CONFLICT (codditt, tb_numtipo, tb_numserie, tb_numcodl) DO UPDATE SET tb_numprog = excluded.tb_numprog",
                   strDitta, strTipo, strSerie, nAnno, lNumero)
        End If
        Return lNumero
    End Function
#End Region

#Region " Ordini e acconti "
    ''' <summary>Header of order strTipork/nAnno/strSerie/lNumord in dttOut; False when there is none.</summary>
    Public Overridable Function GetTestord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                           ByVal lNumord As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT * FROM testord WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", _
            strDitta, strTipork, nAnno, strSerie, lNumord)
        Return dttOut.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Advance document strActipo/nAcanno/strAcserie/lAcnum as used by document
    ''' strTipork/nAnno/strSerie/lNumdoc: its residual in dttOut (Resid, Residv: the value of its rows
    ''' plus the negative rows of every document that deducted it; no row when it is not stored), the
    ''' amount this document deducted as stored in dValEva (account currency) and dValEvav (document
    ''' currency).
    ''' </summary>
    Public Overridable Function GetValevaAcconti(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                                 ByVal lNumdoc As Integer, ByVal strActipo As String, ByVal nAcanno As Integer, ByVal strAcserie As String,
                                                 ByVal lAcnum As Integer, ByRef dttOut As DataTable, ByRef dValEva As Decimal, ByRef dValEvav As Decimal) As Boolean
        dttOut = OpenRecordset("SELECT CAST(" & SqlResiduoAcconto("mm_valore") & " AS REAL) AS Resid, CAST(" & SqlResiduoAcconto("mm_valorev") & " AS REAL) AS Residv" &
                               " FROM testmag WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4",
                               strDitta, strActipo, nAcanno, strAcserie, lAcnum)
        Dim dttDoc As DataTable = OpenRecordset("SELECT TOTAL(mm_valore) AS ValEva, TOTAL(mm_valorev) AS ValEvav FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1" &
                                                " AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4 AND mm_actipo = @p5 AND mm_acanno = @p6 AND mm_acserie = @p7" &
                                                " AND mm_acnum = @p8", strDitta, strTipork, nAnno, strSerie, lNumdoc, strActipo, nAcanno, strAcserie, lAcnum)
        dValEva = CLN__STD.NTSCDec(dttDoc.Rows(0)("ValEva"))
        dValEvav = CLN__STD.NTSCDec(dttDoc.Rows(0)("ValEvav"))
        Return True
    End Function

    ''' <summary>
    ''' Where clause (on testmag) of the advance documents that a document of account lConto, currency
    ''' nValuta, scorporo strScorpo and date strDatdoc may deduct: invoices or fiscal receipts (received
    ''' invoices when not bDocEmesso) whose delivery type is an advance (tb_flacconto "S"), of the same
    ''' job order when lCommeca is set, dated up to strDatdoc, with a residual left: the value of their
    ''' rows plus the (negative) rows of the documents that already deducted them.
    ''' </summary>
    Public Overridable Function GetWhereHltmAcconti(ByVal strDitta As String, ByVal bDocEmesso As Boolean, ByVal nValuta As Integer, ByVal lConto As Integer,
                                                    ByVal strScorpo As String, ByVal lCommeca As Integer, ByVal strDatdoc As String) As String
        Dim strWhere As String = "testmag.codditt = " & CLN__STD.CStrSQL(strDitta) &
            " AND testmag.tm_tipork IN (" & If(bDocEmesso, "'A', 'F', 'S'", "'L'") & ")" &
            " AND testmag.tm_conto = " & lConto.ToString &
            " AND testmag.tm_valuta = " & nValuta.ToString &
            " AND testmag.tm_scorpo = " & CLN__STD.CStrSQL(strScorpo) &
            " AND date(testmag.tm_datdoc) <= " & CLN__STD.CStrSQL(CLN__STD.NTSCDate(strDatdoc).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)) &
            " AND testmag.tm_tipobf IN (SELECT tabtpbf.tb_codtpbf FROM tabtpbf WHERE tabtpbf.tb_flacconto = 'S')"
        If lCommeca <> 0 Then strWhere &= " AND testmag.tm_commeca = " & lCommeca.ToString
        strWhere &= " AND " & SqlResiduoAcconto("mm_valore") & " > 0"
        Return strWhere
    End Function

    ''' <summary>
    ''' SQL of the residual of the advance document of the testmag row in the query: strColonna
    ''' totalled over its rows and the rows of the documents that deducted it.
    ''' </summary>
    Private Shared Function SqlResiduoAcconto(ByVal strColonna As String) As String
        Return "(SELECT TOTAL(movmag." & strColonna & ") FROM movmag WHERE movmag.codditt = testmag.codditt" &
            " AND ((movmag.mm_tipork = testmag.tm_tipork AND movmag.mm_anno = testmag.tm_anno AND movmag.mm_serie = testmag.tm_serie AND movmag.mm_numdoc = testmag.tm_numdoc)" &
            " OR (movmag.mm_actipo = testmag.tm_tipork AND movmag.mm_acanno = testmag.tm_anno AND movmag.mm_acserie = testmag.tm_serie AND movmag.mm_acnum = testmag.tm_numdoc)))"
    End Function

    ''' <summary>
    ''' Where clause (on testmag) of the takings (type "C") that a figurative invoice of account lConto,
    ''' year nAnno and scorporo strScorpo may import: those of that account, year and scorporo not yet invoiced.
    ''' </summary>
    Public Overridable Function GetWhereHltmFatturaFigurativa(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnno As Integer,
                                                              ByVal strScorpo As String) As String
        Return "testmag.codditt = " & CLN__STD.CStrSQL(strDitta) &
            " AND testmag.tm_tipork = 'C'" &
            " AND testmag.tm_conto = " & lConto.ToString &
            " AND testmag.tm_anno = " & nAnno.ToString &
            " AND testmag.tm_scorpo = " & CLN__STD.CStrSQL(strScorpo) &
            " AND testmag.tm_flfatt <> 'S'"
    End Function

    ''' <summary>
    ''' Where clause (on testmag) of the fiscal receipts (types "F" and "S") that an invoice of account
    ''' lConto, currency nValuta, scorporo strScorpo and date strDatdoc may re-issue: those of the same
    ''' account, currency and scorporo, dated up to strDatdoc, whose delivery type has the same services
    ''' flag (tb_prestserv) and that no row of another document re-issues yet.
    ''' </summary>
    Public Overridable Function GetWhereHlri(ByVal strDitta As String, ByVal nValuta As Integer, ByVal lConto As Integer, ByVal strScorpo As String,
                                             ByVal strDatdoc As String, ByVal strPrestserv As String) As String
        Return "testmag.codditt = " & CLN__STD.CStrSQL(strDitta) &
            " AND testmag.tm_tipork IN ('F', 'S')" &
            " AND testmag.tm_conto = " & lConto.ToString &
            " AND testmag.tm_valuta = " & nValuta.ToString &
            " AND testmag.tm_scorpo = " & CLN__STD.CStrSQL(strScorpo) &
            " AND date(testmag.tm_datdoc) <= " & CLN__STD.CStrSQL(CLN__STD.NTSCDate(strDatdoc).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)) &
            " AND testmag.tm_tipobf IN (SELECT tabtpbf.tb_codtpbf FROM tabtpbf WHERE tabtpbf.tb_prestserv = " & CLN__STD.CStrSQL(strPrestserv) & ")" &
            " AND NOT EXISTS (SELECT 1 FROM movmag WHERE movmag.codditt = testmag.codditt AND movmag.mm_prtipo = testmag.tm_tipork" &
            " AND movmag.mm_pranno = testmag.tm_anno AND movmag.mm_prserie = testmag.tm_serie AND movmag.mm_prnum = testmag.tm_numdoc)"
    End Function
#End Region

#Region " Tabelle e anagrafiche "
    ''' <summary>True when causale nCausale moves no stock progressives (no company argument at the call site).</summary>
    Public Overridable Function IsCausaleNulla(ByVal nCausale As Integer) As Boolean
        Dim dttCaum As DataTable = OpenRecordset("SELECT tb_esist FROM tabcaum WHERE tb_codcaum = @p0", nCausale)
        Return dttCaum.Rows.Count = 0 OrElse CLN__STD.NTSCInt(dttCaum.Rows(0)("tb_esist")) = 0
    End Function

    Public Overridable Function IsClientePrivato(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
        ' True when the account is a private customer (an_privato "S").
        Return OpenRecordset("SELECT an_conto FROM anagra WHERE codditt = @p0 AND an_conto = @p1 AND an_privato = 'S'", strDitta, lConto).Rows.Count > 0
    End Function

    Public Overridable Function IsSoggettoconDichiarazioni(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
        ' True when the account has declarations of intent.
        Return OpenRecordset("SELECT di_numero FROM dichint WHERE codditt = @p0 AND di_conto = @p1 LIMIT 1", strDitta, lConto).Rows.Count > 0
    End Function

    ''' <summary>True when declaration of intent nDianno/lDinumero exists for an account of type strTipoConto ("C"/"F").</summary>
    Public Overridable Function TestDichint(ByVal strDitta As String, ByVal strTipoConto As String, ByVal nDianno As Integer, ByVal lDinumero As Integer) As Boolean
        Return OpenRecordset("SELECT di_numero FROM dichint WHERE codditt = @p0 AND di_tipo = @p1 AND di_anno = @p2 AND di_numero = @p3",
                             strDitta, strTipoConto, nDianno, lDinumero).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Plafond data of declaration nDianno/lDinumero: dsOut gets tables DICHINT and PRINOT;
    ''' bDichInt comes back False when the usage must be computed.
    ''' </summary>
    Public Overridable Function LeggiDatiPlafondDich(ByVal strDitta As String, ByVal strTipoConto As String, ByVal nDianno As Integer, ByVal lDinumero As Integer,
                                                     ByVal bCollega_MG_DI As Boolean, ByRef bDichInt As Boolean, ByRef dsOut As DataSet) As Boolean
        ' DICHINT: the declaration; PRINOT: the journal rows that used it; TESTMAG: the stored
        ' documents that refer to it (testmagc tm_dianno/tm_dinumero) with their totals. The usage is
        ' computed (bDichInt False) only when stock documents are linked to declarations and it exists.
        dsOut = New DataSet
        Dim dttDich As DataTable = OpenRecordset("SELECT * FROM dichint WHERE codditt = @p0 AND di_tipo = @p1 AND di_anno = @p2 AND di_numero = @p3",
                                                 strDitta, strTipoConto, nDianno, lDinumero)
        dttDich.TableName = "DICHINT"
        Dim dttPrinot As DataTable = OpenRecordset("SELECT pn_imponib FROM prinot WHERE codditt = @p0 AND pn_dianno = @p1 AND pn_dinumero = @p2", strDitta, nDianno, lDinumero)
        dttPrinot.TableName = "PRINOT"
        Dim dttTestmag As DataTable = OpenRecordset("SELECT testmag.tm_tipork, testmag.tm_anno, testmag.tm_serie, testmag.tm_numdoc, testmag.tm_totdoc FROM testmag" &
                                                    " INNER JOIN testmagc ON testmagc.codditt = testmag.codditt AND testmagc.tm_tipork = testmag.tm_tipork" &
                                                    " AND testmagc.tm_anno = testmag.tm_anno AND testmagc.tm_serie = testmag.tm_serie AND testmagc.tm_numdoc = testmag.tm_numdoc" &
                                                    " WHERE testmag.codditt = @p0 AND testmagc.tm_dianno = @p1 AND testmagc.tm_dinumero = @p2", strDitta, nDianno, lDinumero)
        dttTestmag.TableName = "TESTMAG"
        dsOut.Tables.Add(dttDich)
        dsOut.Tables.Add(dttPrinot)
        dsOut.Tables.Add(dttTestmag)
        bDichInt = Not bCollega_MG_DI OrElse dttDich.Rows.Count = 0
        Return True
    End Function

    ''' <summary>True when the open item of header dtrTesta already exists; its row(s) come back in dttOut.</summary>
    Public Overridable Function PartitaGiàEsistente(ByVal strDitta As String, ByVal dtrTesta As DataRow, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_annpar, tm_alfpar, tm_numpar, an_descr1 FROM testmag LEFT JOIN anagra" &
                               " ON anagra.codditt = testmag.codditt AND an_conto = tm_conto WHERE testmag.codditt = @p0 AND tm_conto = @p1 AND tm_annpar = @p2" &
                               " AND tm_alfpar = @p3 AND tm_numpar = @p4 AND NOT (tm_tipork = @p5 AND tm_anno = @p6 AND tm_serie = @p7 AND tm_numdoc = @p8)",
                               strDitta, dtrTesta("et_conto"), dtrTesta("et_annpar"), dtrTesta("et_alfpar"), dtrTesta("et_numpar"), dtrTesta("et_tipork"),
                               dtrTesta("et_anno"), dtrTesta("et_serie"), dtrTesta("et_numdoc"))
        Return dttOut.Rows.Count > 0
    End Function

    ''' <summary>Cost-centre type of centre nCodcena.</summary>
    Public Overridable Function GetTipcenaCa2(ByVal strDitta As String, ByVal nCodcena As Integer) As String
        ' Type of cost centre nCodcena ("P" main, ...); "" when it does not exist.
        Dim dttCena As DataTable = OpenRecordset("SELECT tb_tipcena FROM tabcena WHERE codditt = @p0 AND tb_codcena = @p1", strDitta, nCodcena)
        If dttCena.Rows.Count = 0 Then Return ""
        Return CLN__STD.NTSCStr(dttCena.Rows(0)("tb_tipcena"))
    End Function

    Public Overridable Function GetTipoBfProdInterna(ByVal strDitta As String) As Integer
        ' The first bill/invoice type with a commitment warehouse (tb_magimp not 0) whose warehouse
        ' (tb_magaz) holds own goods (tabmaga tb_flclavo ' '); 0 when there is none.
        Dim dttTpbf As DataTable = OpenRecordset("SELECT tabtpbf.tb_codtpbf FROM tabtpbf JOIN tabmaga ON tabmaga.tb_codmaga = tabtpbf.tb_magaz" &
                                                 " WHERE tabtpbf.tb_magimp <> 0 AND tabmaga.tb_flclavo = ' ' ORDER BY tabtpbf.tb_codtpbf LIMIT 1")
        If dttTpbf.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCInt(dttTpbf.Rows(0)("tb_codtpbf"))
    End Function

    Public Overridable Function TrovaContoDaContrEConto(ByVal strDitta As String, ByVal nContreff As Integer, ByVal lConeff As Integer) As Integer
        ' The account lConeff when given, otherwise the account of counterpart nContreff (tabcove).
        If lConeff <> 0 Then Return lConeff
        Dim dttCove As DataTable = OpenRecordset("SELECT tb_concove FROM tabcove WHERE tb_codcove = @p0", nContreff)
        If dttCove.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCInt(dttCove.Rows(0)("tb_concove"))
    End Function

    Public Overridable Function RitornaCodicePagamentoPerScaglioni(ByVal strDitta As String, ByVal strTipork As String, ByVal nCodtpbf As Integer,
                                                                   ByVal lConto As Integer, ByVal dImportoIn As Decimal, ByRef dImportoOut As Decimal,
                                                                   ByVal nCodpagaIn As Integer, ByRef nCodpagaOut As Integer, ByRef strDespagaOut As String,
                                                                   ByRef bInferioreAImportoMinimo As Boolean, ByRef dImportoOut2 As Decimal,
                                                                   ByRef bInferioreAImportoMassimo As Boolean, ByVal bDocArtDeterior As Boolean) As Boolean
        ' The bands (PAGSCAG) of payment code nCodpagaIn that fit the document (its type, bill type
        ' and account, or any; those for perishable goods when bDocArtDeterior): the band with the
        ' highest start not above dImportoIn gives nCodpagaOut and its description strDespagaOut,
        ' and its start dImportoOut. Below the first band the code stays nCodpagaIn,
        ' bInferioreAImportoMinimo is set and dImportoOut is that first start. dImportoOut2 is the
        ' next start above dImportoIn (where the code changes again), bInferioreAImportoMassimo
        ' telling there is one. False (and nCodpagaIn) when the code has no bands for the document.
        Dim dttBande As DataTable = OpenRecordset("SELECT ps_impda, ps_codpagasc, IFNULL(tb_despaga, '') AS xx_despaga FROM pagscag LEFT JOIN tabpaga ON tb_codpaga = ps_codpagasc" &
                                                  " WHERE codditt = @p0 AND ps_codpaga = @p1 AND ps_tipork IN (@p2, ' ') AND ps_codtpbf IN (@p3, 0) AND ps_conto IN (@p4, 0)" &
                                                  " AND ps_deterior = @p5 ORDER BY ps_impda, ps_conto <> 0, ps_codtpbf <> 0, ps_tipork <> ' '",
                                                  strDitta, nCodpagaIn, strTipork, nCodtpbf, lConto, If(bDocArtDeterior, "S", "N"))
        Dim dttPaga As DataTable = Nothing
        nCodpagaOut = nCodpagaIn
        strDespagaOut = ""
        If ValCodiceDb(nCodpagaIn.ToString, strDitta, "TABPAGA", "N", "", dttPaga) Then strDespagaOut = CLN__STD.NTSCStr(dttPaga.Rows(0)("tb_despaga"))
        dImportoOut = 0
        dImportoOut2 = 0
        bInferioreAImportoMinimo = False
        bInferioreAImportoMassimo = False
        If dttBande.Rows.Count = 0 Then Return False

        dImportoOut = CLN__STD.NTSCDec(dttBande.Rows(0)("ps_impda"))
        bInferioreAImportoMinimo = dImportoIn < dImportoOut
        For Each dtrBanda As DataRow In dttBande.Rows
            If CLN__STD.NTSCDec(dtrBanda("ps_impda")) <= dImportoIn Then
                dImportoOut = CLN__STD.NTSCDec(dtrBanda("ps_impda"))
                nCodpagaOut = CLN__STD.NTSCInt(dtrBanda("ps_codpagasc"))
                strDespagaOut = CLN__STD.NTSCStr(dtrBanda("xx_despaga"))
            ElseIf Not bInferioreAImportoMassimo Then
                dImportoOut2 = CLN__STD.NTSCDec(dtrBanda("ps_impda"))
                bInferioreAImportoMassimo = True
            End If
        Next
        Return True
    End Function

    ''' <summary>Stock of warehouse nMagaz into dttOut.</summary>
    Public Overridable Function ScaricaMagazGetEsist(ByVal strDitta As String, ByVal nMagaz As Integer, ByRef dttOut As DataTable) As Boolean
        ' One row per article, phase, job, lot and location in stock in warehouse nMagaz (lp_esist
        ' not 0): the quantities of the stock movements signed by the tb_esist of their causale, a
        ' movement's second warehouse (mm_magaz2) with its second causale; ar_codtagl of the article.
        dttOut = OpenRecordset("SELECT lp_codart, lp_fase, lp_commeca, lp_lotto, lp_ubicaz, TOTAL(lp_quant) AS lp_esist, artico.ar_codtagl FROM (" &
                               SqlMovimentiEsist("mm_codart AS lp_codart, mm_fase AS lp_fase, mm_commeca AS lp_commeca, mm_lotto AS lp_lotto, mm_ubicaz AS lp_ubicaz, ", "@p1", "") & ")" &
                               " LEFT JOIN artico ON artico.codditt = @p0 AND artico.ar_codart = lp_codart" &
                               " GROUP BY lp_codart, lp_fase, lp_commeca, lp_lotto, lp_ubicaz HAVING TOTAL(lp_quant) <> 0" &
                               " ORDER BY lp_codart, lp_fase, lp_commeca, lp_lotto, lp_ubicaz", strDitta, nMagaz)
        Return True
    End Function
#End Region

#Region " Picking e ricevimento "
    Public Overridable Function PickingConPiuNote(ByVal strDitta As String, ByVal lIdPick As Integer, ByRef dttOut As DataTable) As Boolean
        ' dttOut gets the picking notes (documents) that share the picking.
        dttOut = OpenRecordset("SELECT tm_tipork, tm_anno, tm_serie, tm_numdoc FROM testmag WHERE codditt = @p0 AND tm_idpick = @p1",
                               strDitta, lIdPick)
        Return True
    End Function

    Public Overridable Function StatoPickingRicevimento(ByVal strDitta As String, ByVal lIdPick As Integer, ByRef dttOut As DataTable) As Boolean
        ' dttOut gets the picking with its state (tb_chiuso).
        dttOut = OpenRecordset("SELECT * FROM tabpick WHERE codditt = @p0 AND tb_idpick = @p1", strDitta, lIdPick)
        Return True
    End Function

    Public Overridable Function RicevimentoEtichetteGenerate(ByVal strDitta As String, ByVal dttTesta As DataTable, ByRef dttOut As DataTable) As Boolean
        ' The load-unit labels printed for the goods receipt of document dttTesta (its TESTA table).
        With dttTesta.Rows(0)
            dttOut = OpenRecordset("SELECT eu_codudc FROM etiudc WHERE codditt = @p0 AND eu_tipork = @p1 AND eu_anno = @p2 AND eu_serie = @p3 AND eu_numdoc = @p4",
                                   strDitta, .Item("et_tipork"), .Item("et_anno"), .Item("et_serie"), .Item("et_numdoc"))
        End With
        Return True
    End Function

    ''' <summary>
    ''' Size rows (movordtc) of the order row that document row dtrRow evades (ec_ortipo, ec_oranno,
    ''' ec_orserie, ec_ornum, ec_orriga; company from its codditt), into dttOut.
    ''' </summary>
    Public Overridable Function TCOOrdiniCollegati(ByVal dtrRow As DataRow, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT * FROM movordtc WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3" & _
            " AND mo_numord = @p4 AND mo_riga = @p5", dtrRow("codditt"), dtrRow("ec_ortipo"), dtrRow("ec_oranno"), dtrRow("ec_orserie"), _
            dtrRow("ec_ornum"), dtrRow("ec_orriga"))
        Return True
    End Function
#End Region

#Region " Commesse (project management) "
    ''' <summary>Cost-management code of the parent task of lTaskid in project lCommessa (the caller tests "2").</summary>
    Public Overridable Function LegGestCostPadreDao(ByVal strDitta As String, ByVal lCommessa As Integer, ByVal lTaskid As Integer) As String
        Dim dttPadre As DataTable = OpenRecordset("SELECT padre.ta_gestcost FROM tasks INNER JOIN tasks padre ON padre.codditt = tasks.codditt" & _
            " AND padre.ta_commeca = tasks.ta_commeca AND padre.ta_taskid = tasks.ta_taskpadre" & _
            " WHERE tasks.codditt = @p0 AND tasks.ta_commeca = @p1 AND tasks.ta_taskid = @p2", strDitta, lCommessa, lTaskid)
        If dttPadre.Rows.Count = 0 Then Return ""
        Return CLN__STD.NTSCStr(dttPadre.Rows(0)("ta_gestcost"))
    End Function

    ''' <summary>
    ''' Reads task strTaskid of project strCommeca from table strTabella. lIITabella and bOpz:
    ''' every caller passes 0 and False; dttOut: every caller passes Nothing.
    ''' </summary>
    Public Overridable Function LegTaskGr(ByVal strDitta As String, ByVal strCommeca As String, ByVal strTaskid As String, ByVal strTabella As String,
                                          ByVal lIITabella As Integer, ByVal bOpz As Boolean, ByRef strOut As String, ByRef strDarave As String,
                                          ByRef strSalcon As String, ByRef strGestcost As String, ByRef strPrevgrup As String, ByRef strGrup As String,
                                          ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT * FROM tasks WHERE codditt = @p0 AND ta_commeca = @p1 AND ta_taskid = @p2", _
            strDitta, CLN__STD.NTSCInt(strCommeca), CLN__STD.NTSCInt(strTaskid))
        If dttOut.Rows.Count = 0 Then Return False
        With dttOut.Rows(0)
            strOut = CLN__STD.NTSCStr(!ta_codtask)
            strDarave = CLN__STD.NTSCStr(!ta_darave)
            strSalcon = CLN__STD.NTSCStr(!ta_tiporeg)
            strGestcost = CLN__STD.NTSCStr(!ta_gestcost)
            strPrevgrup = CLN__STD.NTSCStr(!ta_prevgrup)
            strGrup = CLN__STD.NTSCStr(!ta_grup)
        End With
        Return True
    End Function

    ''' <summary>
    ''' Reads task lTaskid of project lCommeca with its residual quantity and costs, using the
    ''' work tables strTabProeseb (instance lIIttproesebappo) and lIItttasks. bOpz: every caller
    ''' passes False.
    ''' </summary>
    Public Overridable Function LegTasksCompleteDao(ByVal strDitta As String, ByVal strTabProeseb As String, ByVal lIIttproesebappo As Integer,
                                                    ByVal lIItttasks As Integer, ByVal lCommeca As Integer, ByVal lTaskid As Integer,
                                                    ByVal lEseddaes As Integer, ByVal dtDataFine As Date, ByVal bControllaBaseCostMG As Boolean,
                                                    ByRef strTaskid As String, ByRef strDarave As String, ByRef strSalcon As String,
                                                    ByRef strGestcost As String, ByRef dQtares As Decimal, ByRef dCostres As Decimal,
                                                    ByRef dCosstres As Decimal, ByRef dCostpro As Decimal, ByRef dCosstpro As Decimal,
                                                    ByRef dCostprores As Decimal, ByRef dCosstprores As Decimal, ByRef strPrevgrup As String,
                                                    ByVal bOpz As Boolean, ByRef strRilasciato As String) As Boolean
        Dim dttTask As DataTable = OpenRecordset("SELECT * FROM tasks WHERE codditt = @p0 AND ta_commeca = @p1 AND ta_taskid = @p2", _
            strDitta, lCommeca, lTaskid)
        If dttTask.Rows.Count = 0 Then Return False
        ' What the task has used so far: the records of its progress loaded in the work table, up to dtDataFine.
        Dim dttProg As DataTable = OpenRecordset("SELECT COUNT(*) AS xx_num, SUM(pe_quant) AS xx_quant, SUM(pe_valore) AS xx_valore FROM ttproesec" & _
            " WHERE codditt = @p0 AND pe_instid = @p1 AND pe_commeca = @p2 AND pe_taskid = @p3 AND pe_datdoc <= @p4", _
            strDitta, lIIttproesebappo, lCommeca, lTaskid, dtDataFine)
        With dttTask.Rows(0)
            strTaskid = CLN__STD.NTSCStr(!ta_codtask)
            strDarave = CLN__STD.NTSCStr(!ta_darave)
            strSalcon = CLN__STD.NTSCStr(!ta_tiporeg)
            strGestcost = CLN__STD.NTSCStr(!ta_gestcost)
            strPrevgrup = CLN__STD.NTSCStr(!ta_prevgrup)
            strRilasciato = CLN__STD.NTSCStr(!ta_rilasciato)
            dCostpro = CLN__STD.NTSCDec(dttProg.Rows(0)!xx_valore)
            dCosstpro = dCostpro
            dQtares = CLN__STD.NTSCDec(!ta_qtaprev) - CLN__STD.NTSCDec(dttProg.Rows(0)!xx_quant)
            dCostres = CLN__STD.NTSCDec(!ta_costprev) - dCostpro
            dCosstres = dCostres
            dCostprores = dCostres
            dCosstprores = dCostres
        End With
        Return True
    End Function
#End Region

#Region " IVA "
    ''' <summary>Splits dImporto (VAT included) by VAT code nCodiva into dImponibile and dIva, rounded to nDecimali (-1 = default).</summary>
    Public Overridable Sub Scorporo(ByVal dImporto As Decimal, ByVal nCodiva As Integer, ByRef dImponibile As Decimal, ByRef dIva As Decimal,
                                    ByVal nDecimali As Integer)
        If nDecimali < 0 Then nDecimali = TrovaNdec(0)
        dImponibile = CLN__STD.ArrDbl(dImporto * 100 / (100 + AliquotaIva(nCodiva)), nDecimali)
        dIva = dImporto - dImponibile
    End Sub
#End Region

End Class
