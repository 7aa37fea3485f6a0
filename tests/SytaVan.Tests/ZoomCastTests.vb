Imports SytaVan

''' <summary>
''' The look-ups a host runs on the open document (subcontracting balances, evasion detail, print
''' query, payment code by amount bands, declarations of intent, the blocks and inspection checks)
''' and the contropartite and DEMO grids with their column handlers.
''' </summary>
Public Class ZoomCastTests

    ''' <summary>
    ''' Every seeded row and each ApriDoc call use this company code, so the documents opened and
    ''' the tables seeded belong to the same company.
    ''' </summary>
    Private Const DITTA As String = "D1"
    ''' <summary>
    ''' Year of every seeded document and of every document opened or numbered; the one 2023
    ''' declaration is built with its own year.
    ''' </summary>
    Private Const ANNO As Integer = 2024

    ''' <summary>
    ''' Customer 1001 (Rossi Spa, payment 5), article A1, causale 1 (sale) and 2 (load), and the
    ''' stored documents given as (type, number, rows); each row (article, quantity, value) goes to
    ''' warehouse 1 with causale 1.
    ''' </summary>
    Private Shared Sub Prepara(ByVal db As TestDb, ByVal ParamArray aDoc As Object()())
        ' Customer 1001 carries payment code 5, which is the code the band look-up starts from.
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_codpag) VALUES (@p0, 1001, 'C', 'Rossi Spa', 5)", DITTA)
        ' Codes 6 and 7 are reached only through the pagscag bands; their descriptions are what
        ' the band test reads back.
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga) VALUES (5, 'Rimessa diretta'), (6, 'Ri.Ba. 30 gg'), (7, 'Ri.Ba. 30-60 gg')")
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_gescomm, ar_codiva) VALUES (@p0, 'A1', 'Uno', 'S', 22)", DITTA)
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_aliq) VALUES (22, 22)")
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_esist) VALUES (1, 'Vendita', 'S', -1), (2, 'Carico c/lavoro', 'E', 1)")
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'DDT')")
        ' Each aDoc entry is (tipork, numdoc, row, row, ...): indexes 0 and 1 make the header and
        ' the rows start at index 2; with no aDoc only the master data is inserted.
        For Each aTesta As Object() In aDoc
            ' Every header gets account 1001 and 1 February whatever its type; a test that needs
            ' another account updates it afterwards, as the production load does.
            db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc) VALUES (@p0, @p1, @p2, ' ', @p3, 1001, @p4)",
                      DITTA, aTesta(0), ANNO, aTesta(1), New Date(ANNO, 2, 1))
            ' nRiga starts at 2, so mm_riga is nRiga - 1 and the first row of each document is row
            ' 1.
            For nRiga As Integer = 2 To aTesta.Length - 1
                Dim aRiga As Object() = CType(aTesta(nRiga), Object())
                ' Every row goes to warehouse 1 with causale 1 and mm_perqta 1; the subcontracting
                ' test moves its loads to causale 2 afterwards.
                db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_valore, mm_magaz, mm_causale, mm_perqta)" &
                          " VALUES (@p0, @p1, @p2, ' ', @p3, @p4, @p5, @p6, @p7, 1, 1, 1)", DITTA, aTesta(0), ANNO, aTesta(1), nRiga - 1, aRiga(0), aRiga(1), aRiga(2))
            Next
        Next
    End Sub

    ''' <summary>Stored document strTipork/lNumdoc opened as the host does.</summary>
    Private Shared Function Apri(ByVal db As TestDb, ByVal strTipork As String, ByVal lNumdoc As Integer) As CLEVEBOLL
        ' Entita hooks the message collector before Init, so messages raised while the document
        ' opens already land in db.Messaggi.
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        ' False with a real number opens the stored document, unlike the True and 0 pair used
        ' before NuovoDocumento for a new one.
        Assert.True(oCleBoll.ApriDoc(DITTA, False, strTipork, ANNO, " ", lNumdoc, New DataSet))
        Return oCleBoll
    End Function

    <Fact>
    Public Sub SaldiContoLavoro_CaricoApertoConRiferimentiLottoCommessaEPrezzoNetto()
        Using db As New TestDb
            ' Load M 3 row 1: 10 of A1 worth 25,00 (job order 5, lot 3) into warehouse 1; delivery note 8 has taken 4 of it.
            ' Production load T 4 row 1 (no account): 8 of A1 into warehouse 1.
            Prepara(db, New Object() {"M", 3, New Object() {"A1", 10, 25}}, New Object() {"B", 8, New Object() {"A1", 4, 0}}, New Object() {"T", 4, New Object() {"A1", 8, 0}})
            ' These come back in the balance row as xx_riferim "DDT 45" and xx_numpar "12".
            db.Esegui("UPDATE testmag SET tm_riferim = 'DDT 45', tm_numpar = 12 WHERE tm_tipork = 'M'")
            db.Esegui("UPDATE testmag SET tm_conto = 0 WHERE tm_tipork = 'T'")
            ' Job order 5 and lot 3 on both loads come back as xx_commeca, via the commess row
            ' below, and as xx_lottox "3".
            db.Esegui("UPDATE movmag SET mm_causale = 2, mm_commeca = 5, mm_lotto = 3, mm_descr = 'Grezzo' WHERE mm_tipork IN ('M', 'T')")
            ' Pointing the delivery note's row at M 3 row 1 through mm_cl* makes its 4 count
            ' against that load: 10 - 4 leaves the expected 6.
            db.Esegui("UPDATE movmag SET mm_cltipo = 'M', mm_clanno = @p0, mm_clnum = 3, mm_clriga = 1 WHERE mm_tipork = 'B'", ANNO)
            db.Esegui("INSERT INTO commess (codditt, co_comme, co_descr1) VALUES (@p0, 5, 'Commessa cinque')", DITTA)
            ' Warehouse 1 holds others' goods; the note gives them back worked (causale 2, type 'E').
            db.Esegui("INSERT INTO tabmaga (tb_codmaga, tb_desmaga, tb_flclavo) VALUES (1, 'Merce altrui', 'C')")
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            ' LegNuma gives the next number for type B, series blank, so the new note does not
            ' clash with the stored B 8.
            Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", oCleBoll.LegNuma("B", " ", ANNO)))
            With oCleBoll.dttET.Rows(0)
                ' Causale 2 (type 'E') on a header in warehouse 1 (tb_flclavo 'C') is the case
                ' both look-ups are checked against.
                .Item("et_conto") = 1001 : .Item("et_magaz") = 1 : .Item("et_tipobf") = 1 : .Item("et_causale") = 2
            End With
            ' Quantity 1 at price 0: the first look-up only needs the row's article and the
            ' header.
            oCleBoll.AggiungiRigaCorpo(False, "A1", 0, 1, 0, 0)
            Dim dtrEc As DataRow = oCleBoll.dttEC.Rows(0)
            ' dttMcla and nMagaz are filled by reference by the look-ups below.
            Dim dttMcla As DataTable = Nothing
            Dim nMagaz As Integer = 0

            Assert.True(oCleBoll.CreaSalClPerZoom(dtrEc, dttMcla, nMagaz))

            Assert.Equal(1, nMagaz)
            Dim dtrSaldo As DataRow = Assert.Single(dttMcla.Select())
            ' 10 loaded less the 4 taken by delivery note 8 is 6.
            Assert.Equal(6D, CDec(dtrSaldo("xx_saldo")))
            ' xx_prznet 2,5 is the value 25 over the quantity 10, written with the it-IT comma;
            ' Trim drops any padding of the text values.
            Assert.Equal({"DDT 45", "12", "Rossi Spa", "Commessa cinque", "3", "Grezzo", "2,5"},
                         {dtrSaldo("xx_riferim"), dtrSaldo("xx_numpar"), dtrSaldo("xx_desconto"), dtrSaldo("xx_commeca"), dtrSaldo("xx_lottox"), dtrSaldo("mm_descr"), dtrSaldo("xx_prznet")}.Select(Function(o) CStr(o).Trim).ToArray())

            ' A phase-managed row in others' goods has no subcontracting balances.
            dtrEc("ec_fase") = 1
            ' A non-zero ec_fase with a 'C' warehouse makes the call fail with a message instead
            ' of a table.
            Assert.False(oCleBoll.CreaSalClPerZoom(dtrEc, dttMcla, nMagaz))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("articoli gestiti a fase, in magazzini di tipo merce altrui"))
            ' Reset so the later look-ups and the save treat the row as not phase-managed.
            dtrEc("ec_fase") = 0

            ' Only production loads are listed for a row whose causale is a worked return ('E') to others' goods ('C').
            dttMcla = Nothing
            ' The collected messages become the failure text, so a refusal shows its reason.
            Assert.True(oCleBoll.CreaSalCPPerZoom(dtrEc, dttMcla, nMagaz), String.Join(" | ", db.Messaggi))
            dtrSaldo = Assert.Single(dttMcla.Select())
            ' Only T 4 is listed, with its full 8 still open and job order 5.
            Assert.Equal({"T", "4", "8", "5", "Commessa cinque"}, {dtrSaldo("mm_cltipo"), dtrSaldo("mm_clnum"), dtrSaldo("xx_saldo"), dtrSaldo("mm_commeca"), dtrSaldo("xx_commeca")}.Select(Function(o) CStr(o).Trim).ToArray())

            ' The note gives back 3 of it worked (ec_cc*): once saved, 5 are left on the load.
            dtrEc("ec_quant") = 3 : dtrEc("ec_commeca") = 5 : dtrEc("ec_controp") = 1
            ' Copying the listed load's mm_cl* key into ec_cc* ties the note's row to T 4 row 1.
            For Each strCol As String In {"tipo", "anno", "serie", "num", "riga"}
                dtrEc("ec_cc" & strCol) = dtrSaldo("mm_cl" & strCol)
            Next
            ' The row is saved into the body before the document is saved, in the same order
            ' NuovaBolla uses.
            Assert.True(oCleBoll.RecordSalva(0, False), String.Join(" | ", db.Messaggi))
            Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))
            ' Run again after the save: 8 - 3 gives the 5 left on the load.
            Assert.True(oCleBoll.CreaSalCPPerZoom(dtrEc, dttMcla, nMagaz))
            Assert.Equal(5D, CDec(Assert.Single(dttMcla.Select())("xx_saldo")))
        End Using
    End Sub

    <Fact>
    Public Sub DettaglioEvasione_LeRigheCheEvadonoLaRigaDellaNota()
        Using db As New TestDb
            ' Note W 7 row 1 (10 of A1) is evaded by 6 on delivery note 8 and 4 on note 9; row 2 by note 9.
            Prepara(db, New Object() {"W", 7, New Object() {"A1", 10, 0}, New Object() {"A1", 2, 0}},
                        New Object() {"B", 8, New Object() {"A1", 6, 0}}, New Object() {"B", 9, New Object() {"A1", 2, 0}, New Object() {"A1", 4, 0}})
            ' Each triple is (delivery note number, its row, row of note W 7 that it evades).
            For Each aEvas As Integer() In {New Integer() {8, 1, 1}, New Integer() {9, 1, 2}, New Integer() {9, 2, 1}}
                ' Parameters go by position: @p1 is the note number, @p2 its row and @p3 the
                ' evaded W row, so the SQL may name @p3 before @p1.
                db.Esegui("UPDATE movmag SET mm_nptipo = 'W', mm_npanno = @p0, mm_npnum = 7, mm_npriga = @p3 WHERE mm_tipork = 'B' AND mm_numdoc = @p1 AND mm_riga = @p2",
                          ANNO, aEvas(0), aEvas(1), aEvas(2))
            Next
            ' A picking note is opened only with its TESTMAGC row.
            db.Esegui("INSERT INTO testmagc (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc) VALUES (@p0, 'W', @p1, ' ', 7)", DITTA, ANNO)
            Dim oCleBoll As CLEVEBOLL = Apri(db, "W", 7)
            Dim dttEvas As DataTable = Nothing

            ' For row 1 only B 8 row 1 (6) and B 9 row 2 (4) qualify, 10 in all; B 9 row 1 evades
            ' row 2 and is left out.
            Assert.True(oCleBoll.GetDettaglioEvasione(1, dttEvas))

            Assert.Equal({"B 8 1 6", "B 9 2 4"}, dttEvas.Select().Select(Function(r) r("mm_tipork") & " " & r("mm_numdoc") & " " & r("mm_riga") & " " & CDec(r("mm_quant"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub QueryStampaPdf_TestataConLeSueRigheInOrdine()
        Using db As New TestDb
            Prepara(db, New Object() {"B", 7, New Object() {"A1", 1, 1}, New Object() {"A1", 2, 2}}, New Object() {"B", 8, New Object() {"A1", 3, 3}})
            Dim oCleBoll As CLEVEBOLL = Apri(db, "B", 7)

            ' The query is only built here; running it through oCldBoll shows which rows it
            ' selects.
            Dim strQuery As String = oCleBoll.GetQueryStampaPdf()

            Dim dttStampa As DataTable = oCleBoll.oCldBoll.OpenRecordset(strQuery)
            ' Only document 7's two rows appear, in row order; document 8's row does not.
            Assert.Equal({"7 1 1", "7 2 2"}, dttStampa.Select().Select(Function(r) r("tm_numdoc") & " " & r("mm_riga") & " " & CDec(r("mm_quant"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub CodicePagamentoPerScaglioni_LaFasciaDellImportoDaIlCodice()
        Using db As New TestDb
            Prepara(db)
            ' Payment 5: from 1000 code 6, from 5000 code 7; the bands for perishable goods are others (none here).
            db.Esegui("INSERT INTO pagscag (codditt, ps_codpaga, ps_impda, ps_codpagasc) VALUES (@p0, 5, 1000, 6), (@p0, 5, 5000, 7)", DITTA)
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            ' All outputs are passed by reference and rewritten on each call below.
            Dim dMin, dMax As Decimal, nCodpaga As Integer, strDespaga As String = "", bSottoMin, bSottoMax As Boolean

            ' 2000 lies in 1000..5000: code 6, bSottoMin False since 2000 >= 1000, bSottoMax True
            ' since 2000 < 5000.
            Assert.True(oCleBoll.RitornaCodicePagamentoPerScaglioni("B", 1, 1001, 2000D, dMin, 5, nCodpaga, strDespaga, bSottoMin, dMax, bSottoMax))
            Assert.Equal("6 Ri.Ba. 30 gg 1000 5000 False True", String.Join(" ", nCodpaga, strDespaga, dMin, dMax, bSottoMin, bSottoMax))

            ' 500 is under the first band, so code 5 stays, with 1000 as the minimum and bSottoMin
            ' True.
            Assert.True(oCleBoll.RitornaCodicePagamentoPerScaglioni("B", 1, 1001, 500D, dMin, 5, nCodpaga, strDespaga, bSottoMin, dMax, bSottoMax))
            Assert.Equal("5 Rimessa diretta 1000 True", String.Join(" ", nCodpaga, strDespaga, dMin, bSottoMin))

            ' 5000 reaches the last band, code 7, which has no upper bound: dMax 0 and bSottoMax
            ' False.
            Assert.True(oCleBoll.RitornaCodicePagamentoPerScaglioni("B", 1, 1001, 5000D, dMin, 5, nCodpaga, strDespaga, bSottoMin, dMax, bSottoMax))
            Assert.Equal("7 0 False", String.Join(" ", nCodpaga, dMax, bSottoMax))

            ' The trailing True asks for the bands of the other kind; none are seeded, so the call
            ' fails and the code stays 5.
            Assert.False(oCleBoll.RitornaCodicePagamentoPerScaglioni("B", 1, 1001, 2000D, dMin, 5, nCodpaga, strDespaga, bSottoMin, dMax, bSottoMax, True))
            Assert.Equal(5, nCodpaga)
        End Using
    End Sub

    <Fact>
    Public Sub Dichiarazioni_SoloQuelleInVigoreAllaData()
        Using db As New TestDb
            Prepara(db)
            ' 2024/1 for the year; 2024/2 cancelled; 2023/5 ended in 2023; 2024/3 from June.
            For Each aDich As Object() In {New Object() {ANNO, 1, New Date(ANNO, 1, 1), New Date(ANNO, 12, 31), "N"}, New Object() {ANNO, 2, New Date(ANNO, 1, 1), New Date(ANNO, 12, 31), "S"},
                                           New Object() {2023, 5, New Date(2023, 1, 1), New Date(2023, 12, 31), "N"}, New Object() {ANNO, 3, New Date(ANNO, 6, 1), New Date(ANNO, 12, 31), "N"}}
                ' All four are customer ('C') declarations of account 1001; only dates and the
                ' cancelled flag tell them apart.
                db.Esegui("INSERT INTO dichint (codditt, di_tipo, di_anno, di_numero, di_conto, di_datini, di_datfin, di_annull) VALUES (@p0, 'C', @p1, @p2, 1001, @p3, @p4, @p5)",
                          DITTA, aDich(0), aDich(1), aDich(2), aDich(3), aDich(4))
            Next
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            Dim dsHldi As DataSet = Nothing

            Assert.True(oCleBoll.IsSoggettoconDichiarazioni(1001))
            ' The date is given as it-IT text; on 1 March 2024 only 2024/1 remains: 2 is
            ' cancelled, 5 ended in 2023, 3 starts in June.
            Assert.True(oCleBoll.GetDichint(dsHldi, 1001, "01/03/2024"))

            Assert.Equal(1, CInt(Assert.Single(dsHldi.Tables("DICHINT").Select())("di_numero")))
        End Using
    End Sub

    <Fact>
    Public Sub TestaBlocchi_DocumentoContabilizzatoSuRegistroStampato_NonModificabile()
        Using db As New TestDb
            Prepara(db, New Object() {"B", 7, New Object() {"A1", 1, 1}})
            ' Posted with registration 12 of 5 March, already in a printed register.
            db.Esegui("UPDATE testmag SET tm_flcont = 'S', tm_datregef = @p0, tm_numregef = 12", New Date(ANNO, 3, 5))
            ' A tabduri row with the document's registration date and number is what marks it as
            ' in a printed register.
            db.Esegui("INSERT INTO tabduri (codditt, tb_datreg, tb_numreg) VALUES (@p0, @p1, 12)", DITTA, New Date(ANNO, 3, 5))

            Dim oCleBoll As CLEVEBOLL = Apri(db, "B", 7)

            ' Opening alone sets the flag and raises the message; no edit is attempted.
            Assert.True(oCleBoll.bDocNonModificabile)
            Assert.Contains(db.Messaggi, Function(m) m.Contains("già stampata su Libro Giornale"))
        End Using
    End Sub

    <Fact>
    Public Sub EsisteCollaudo_SoloPerLaRigaConLaScheda()
        Using db As New TestDb
            Prepara(db, New Object() {"B", 7, New Object() {"A1", 1, 1}, New Object() {"A1", 1, 1}})
            ' The inspection card exists for row 2 only.
            db.Esegui("INSERT INTO collaudi (codditt, co_tipork, co_anno, co_serie, co_numdoc, co_riga) VALUES (@p0, 'B', @p1, ' ', 7, 2)", DITTA, ANNO)
            Dim oCleBoll As CLEVEBOLL = Apri(db, "B", 7)

            Assert.Equal({False, True}, {oCleBoll.EsisteCollaudo(1), oCleBoll.EsisteCollaudo(2)})
        End Using
    End Sub

    <Fact>
    Public Sub Contropartite_ModificheSegnalateECodiciControllatiAlSalvataggio()
        Using db As New TestDb
            ' Codes 40 and 41 exist; 99 is used later as a code that does not.
            db.Esegui("INSERT INTO tabcove (tb_codcove, tb_concove) VALUES (40, 4001), (41, 4002)")
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            ' The host's CONTROP grid: 20 rows with its column handlers.
            Dim dttCast As New DataTable("CONTROP")
            ' The grid mirrors the host's four columns: id, code and two amounts.
            dttCast.Columns.Add("xx_id", GetType(Integer)) : dttCast.Columns.Add("xx_ccontr", GetType(Integer))
            dttCast.Columns.Add("xx_impcont", GetType(Decimal)) : dttCast.Columns.Add("xx_impcontv", GetType(Decimal))
            For nId As Integer = 1 To 20
                dttCast.Rows.Add(nId, 0, 0D, 0D)
            Next
            ' The grid is placed in dsCastShared before the handlers are attached, so the handlers
            ' see the entity's copy.
            oCleBoll.dsCastShared = New DataSet
            oCleBoll.dsCastShared.Tables.Add(dttCast)
            ' AcceptChanges makes the 20 rows start unchanged, so only the writes below count as
            ' edits.
            dttCast.AcceptChanges()
            AddHandler dttCast.ColumnChanging, AddressOf oCleBoll.CastBeforeColUpdateCONTROP
            AddHandler dttCast.ColumnChanged, AddressOf oCleBoll.CastAfterColUpdateCONTROP

            ' Writing the value already there leaves bDemoHasChanges False: the handlers compare
            ' old and new values.
            dttCast.Rows(0)("xx_ccontr") = 0
            Assert.False(oCleBoll.bDemoHasChanges)
            ' A real change sets the flag and sends the grid and column as "CONTROP§xx_ccontr".
            dttCast.Rows(0)("xx_ccontr") = 40 : dttCast.Rows(0)("xx_impcont") = 100D
            Assert.True(oCleBoll.bDemoHasChanges)
            Assert.Contains("CONTROP§xx_ccontr", db.Messaggi)
            ' Only the first row is filled, with the known code 40, so the save check passes.
            Assert.True(oCleBoll.CastSalvaControp(False))

            ' A code in the third row while the second is empty leaves a gap.
            dttCast.Rows(2)("xx_ccontr") = 41
            Assert.False(oCleBoll.CastSalvaControp(False))
            Assert.Contains("Manca consecutività nel castelletto CONTROPARTITE.", db.Messaggi)
            ' Filling the gap with 99 restores the sequence but the code is unknown.
            dttCast.Rows(1)("xx_ccontr") = 99
            Assert.False(oCleBoll.CastSalvaControp(False))
            Assert.Contains("Codice Contropartita 99 inesistente", db.Messaggi)
            dttCast.Rows(1)("xx_ccontr") = 41
            ' With 40 and 41 in consecutive rows the check passes again.
            Assert.True(oCleBoll.CastSalvaControp(False))
        End Using
    End Sub

    <Fact>
    Public Sub DemoApri_LeModificheDellaGrigliaSonoSegnalateQuelleUgualiNo()
        Using db As New TestDb
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Dim dsDemo As New DataSet
            ' A one-column, one-row DEMO grid is enough for the change tracking.
            dsDemo.Tables.Add("DEMO").Columns.Add("xx_descr", GetType(String))
            dsDemo.Tables("DEMO").Rows.Add("uno")

            Assert.True(oCleBoll.DemoApri(dsDemo))
            ' Rewriting the same text leaves no change and an empty strDemoPrevCelValue.
            dsDemo.Tables("DEMO").Rows(0)("xx_descr") = "uno"
            Assert.False(oCleBoll.bDemoHasChanges)
            Assert.Equal("", oCleBoll.strDemoPrevCelValue)
            ' A different value is the first real edit of the cell.
            dsDemo.Tables("DEMO").Rows(0)("xx_descr") = "due"

            Assert.True(oCleBoll.bDemoHasChanges)
            ' Exactly one message: the earlier write of an equal value raised none.
            Assert.Equal({"DEMO§xx_descr"}, db.Messaggi.ToArray())
        End Using
    End Sub

End Class
