Imports SytaVan

''' <summary>
''' A warehouse emptied into a transfer (ScaricaMagaz), the instalments opened for editing
''' (ApriScadenze), the production load made from an issued document (GetMovmagPerAutoCarprod,
''' CreaCarprodDaDocEmesso) and the references of its components,
''' phase-managed returns of worked goods linked to the customer's loads
''' (AggMovcla) and a saved invoice posted to accounting (option CallPnfa).
''' </summary>
Public Class ScaricoPnfaTests

    ''' <summary>
    ''' Company code written into every codditt column the helpers fill and passed to every ApriDoc
    ''' and NuovoDocumento call, so all rows and documents in a test belong to one company.
    ''' </summary>
    Private Const DITTA As String = "D1"
    ''' <summary>
    ''' Year used for every document key, for the fiscal year in InserisciContabilita, and for the
    ''' dates the tests expect.
    ''' </summary>
    Private Const ANNO As Integer = 2024

    ''' <summary>Customer 1001, articles A1..A4 at VAT 22%, warehouses 1 and 2, causale 1 loading, 10 transferring (its second causale 11 loading), 20 selling.</summary>
    Private Shared Sub InserisciAnagrafiche(ByVal db As TestDb)
        ' The customer's payment code 5 is the three-instalment term inserted next; ApriScadenze
        ' later spreads a document total over it.
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_codpag) VALUES (@p0, 1001, 'C', 'Rossi Spa', 5)", DITTA)
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga, tb_numrate, tb_ggprimarata, tb_ggtrarate) VALUES (5, 'Tre rate', 3, 30, 30)")
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'Iva 22%', 22)")
        ' The sign in tb_esist is what the stock checks below sum: loads count +1, sales -1.
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_esist) VALUES (1, 'Carico', 1), (11, 'Carico da trasferimento', 1), (20, 'Vendita', -1)")
        ' Inserted on its own because only causale 10 fills tb_causec; its second causale 11 is
        ' the loading side that ScaricaMagaz copies into ec_causale2.
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_esist, tb_causec) VALUES (10, 'Trasferimento', -1, 11)")
        db.Esegui("INSERT INTO tabmaga (tb_codmaga, tb_desmaga) VALUES (1, 'Sede'), (2, 'Filiale')")
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'Bolla')")
        For Each strCodart As String In {"A1", "A2", "A3", "A4"}
            ' @p1 is bound twice, so each article's description equals its code.
            db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, @p1, @p1, 'PZ', 22)", DITTA, strCodart)
        Next
    End Sub

    ''' <summary>A stored movement of lQuant x strCodart in warehouse nMagaz with causale nCausale (row nRiga of document T/1).</summary>
    Private Shared Sub Movimento(ByVal db As TestDb, ByVal nRiga As Integer, ByVal strCodart As String, ByVal nMagaz As Integer, ByVal nCausale As Integer, ByVal dQuant As Decimal)
        ' Every call writes into document T/1, so callers must pass a distinct nRiga to keep the
        ' rows apart.
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_magaz, mm_causale, mm_quant)" &
                  " VALUES (@p0, 'T', @p1, ' ', 1, @p2, @p3, @p4, @p5, @p6)", DITTA, ANNO, nRiga, strCodart, nMagaz, nCausale, dQuant)
    End Sub

    ''' <summary>A new document of type strTipork dated 1 March, as the host opens it.</summary>
    Private Shared Function NuovoDoc(ByVal db As TestDb, ByVal strTipork As String) As CLEVEBOLL
        ' ApriDoc is called with True and number 0, then NuovoDocumento takes the next number from
        ' LegNuma; both must succeed before the header row exists.
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        Assert.True(oCleBoll.ApriDoc(DITTA, True, strTipork, ANNO, " ", 0, New DataSet))
        Assert.True(oCleBoll.NuovoDocumento(DITTA, strTipork, ANNO, " ", oCleBoll.LegNuma(strTipork, " ", ANNO)))
        ' The date is set after NuovoDocumento, so 1 March overrides whatever date the new header
        ' got; the due dates and the accounting date in later tests start from it.
        oCleBoll.dttET.Rows(0)("et_datdoc") = New Date(ANNO, 3, 1)
        Return oCleBoll
    End Function

    <Fact>
    Public Sub ScaricaMagaz_TrasferisceLaGiacenzaDelMagazzinoInRighe()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' Warehouse 1 holds 5 A1 and 3 A2 (4 loaded, 1 sold), and is short of 1 A4; A3 is in warehouse 2.
            Movimento(db, 1, "A1", 1, 1, 5)
            Movimento(db, 2, "A2", 1, 1, 4)
            Movimento(db, 3, "A2", 1, 20, 1)
            Movimento(db, 4, "A3", 2, 1, 7)
            Movimento(db, 5, "A4", 1, 20, 1)
            ' A transfer document "Z" from warehouse 1 to warehouse 2, with causale 10 whose
            ' linked causale is 11.
            Dim oCleBoll As CLEVEBOLL = NuovoDoc(db, "Z")
            oCleBoll.dttET.Rows(0)("et_conto") = 1001
            oCleBoll.dttET.Rows(0)("et_causale") = 10
            oCleBoll.dttET.Rows(0)("et_magaz") = 1
            oCleBoll.dttET.Rows(0)("et_magaz2") = 2

            Assert.True(oCleBoll.ScaricaMagaz(), String.Join(" | ", db.Messaggi))

            ' A4's balance of -1 is reported rather than turned into a row.
            Assert.Contains(db.Messaggi, Function(m) m.Contains("articoli con esistenza negativa"))
            ' Two articles, A1 and A2, because A3 is in the other warehouse and A4 is negative.
            Assert.Contains("Elaborazione completata: trattati 2 articoli", db.Messaggi)
            Dim aRighe() As DataRow = oCleBoll.dttEC.Select("", "ec_riga")
            Assert.Equal({"A1", "A2"}, aRighe.Select(Function(r) CStr(r("ec_codart"))).ToArray())
            Assert.Equal({5D, 3D}, aRighe.Select(Function(r) CDec(r("ec_quant"))).ToArray())
            ' Each row carries the header's two warehouses, causale 10 and its second causale 11
            ' from tb_causec.
            Assert.All(aRighe, Sub(r) Assert.Equal({1, 2, 10, 11}, {CInt(r("ec_magaz")), CInt(r("ec_magaz2")), CInt(r("ec_causale")), CInt(r("ec_causale2"))}))
        End Using
    End Sub

    <Fact>
    Public Sub ApriScadenze_SenzaPagamentoRifiutate_ConPagamentoCalcolate()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim oCleBoll As CLEVEBOLL = NuovoDoc(db, "B")
            oCleBoll.dttET.Rows(0)("et_conto") = 1001
            oCleBoll.dttET.Rows(0)("et_tipobf") = 1
            oCleBoll.dttET.Rows(0)("et_totdoc") = 300D
            ' Payment code 0 makes ApriScadenze refuse, and the first instalment amount must stay
            ' 0.
            oCleBoll.dttET.Rows(0)("et_codpaga") = 0

            Assert.False(oCleBoll.ApriScadenze())
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Inserire il codice pagamento"))
            Assert.Equal(0D, CDec(oCleBoll.dttET.Rows(0)("et_impsca_1")))

            ' Code 5 means 3 instalments, the first after 30 days, the rest 30 days apart. The
            ' first due date is emptied so the retry has to compute it.
            oCleBoll.dttET.Rows(0)("et_codpaga") = 5
            oCleBoll.dttET.Rows(0)("et_datsca_1") = DBNull.Value
            Assert.True(oCleBoll.ApriScadenze(), String.Join(" | ", db.Messaggi))

            Dim dtrET As DataRow = oCleBoll.dttET.Rows(0)
            ' From 1 March: +30 days = 31 March, +30 = 30 April, +30 = 30 May.
            Assert.Equal({New Date(ANNO, 3, 31), New Date(ANNO, 4, 30), New Date(ANNO, 5, 30)}, {CDate(dtrET("et_datsca_1")), CDate(dtrET("et_datsca_2")), CDate(dtrET("et_datsca_3"))})
            ' 300 split over 3 instalments gives 100 each; the fourth slot has no instalment and
            ' stays 0.
            Assert.Equal({100D, 100D, 100D, 0D}, {CDec(dtrET("et_impsca_1")), CDec(dtrET("et_impsca_2")), CDec(dtrET("et_impsca_3")), CDec(dtrET("et_impsca_4"))})
        End Using
    End Sub

    ''' <summary>Issued note B/7 for customer 1001 from warehouse 1: 2 x A1 (serial numbers M1, M2) and 3 x A2; the own-goods warehouse 1 belongs to account 1001, bill type 3 loads it.</summary>
    Private Shared Sub InserisciDocEmesso(ByVal db As TestDb)
        ' Warehouse 1 is tied to account 1001, the customer of note B/7.
        db.Esegui("UPDATE tabmaga SET tb_magconto = 1001 WHERE tb_codmaga = 1")
        ' Bill type 3 names warehouse 1 both as tb_magaz and as tb_magimp; the production load is
        ' expected to take type 3 instead of the note's type 1.
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf, tb_magaz, tb_magimp) VALUES (3, 'Produzione', 1, 1)")
        db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc, tm_magaz, tm_causale, tm_codpaga, tm_tipobf)" &
                  " VALUES (@p0, 'B', @p1, ' ', 7, 1001, @p2, 1, 20, 5, 1)", DITTA, ANNO, New Date(ANNO, 2, 20))
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_unmis, mm_magaz, mm_causale, mm_quant)" &
                  " VALUES (@p0, 'B', @p1, ' ', 7, 1, 'A1', 'PZ', 1, 20, 2), (@p0, 'B', @p1, ' ', 7, 2, 'A2', 'PZ', 1, 20, 3)", DITTA, ANNO)
        ' Two serials on row 1 of the note, one piece each, matching its 2 x A1.
        db.Esegui("INSERT INTO movmatr (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa, mma_matric, mma_quant)" &
                  " VALUES (@p0, 'B', @p1, ' ', 7, 1, 1, 'M1', 1), (@p0, 'B', @p1, ' ', 7, 1, 2, 'M2', 1)", DITTA, ANNO)
    End Sub

    <Fact>
    Public Sub CaricoDiProduzioneDaDocumentoEmesso_RigheETestataDalDocumento_SalvatoERisalvato()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            InserisciDocEmesso(db)
            Dim oEmesso As CLEVEBOLL = db.Entita()
            ' The issued note is opened read-only (False, number 7) so its header table can be
            ' passed to CreaCarprodDaDocEmesso.
            Assert.True(oEmesso.ApriDoc(DITTA, False, "B", ANNO, " ", 7, New DataSet))
            Dim oCarico As CLEVEBOLL = NuovoDoc(db, "T")
            oCarico.dttET.Rows(0)("et_causale") = 1
            Dim dttMM As DataTable = Nothing
            Dim dttMatr As DataTable = Nothing

            ' False skips the stock test, so every row of the note is returned in dttMM, with its
            ' serials in dttMatr.
            Assert.True(oCarico.GetMovmagPerAutoCarprod("B", ANNO, " ", 7, False, dttMM, dttMatr))
            Assert.True(oCarico.CreaCarprodDaDocEmesso("B", ANNO, " ", 7, 0, oEmesso.dttET, dttMM, dttMatr), String.Join(" | ", db.Messaggi))

            Dim dtrET As DataRow = oCarico.dttET.Rows(0)
            ' The reference is built from type, year, series and number of the note, here "B",
            ' 2024, " " and 7, joined by "-".
            Assert.Equal("B-2024- -7", CStr(dtrET("et_riferim")))
            ' Account 1001 comes from the note, bill type 3 is the one that loads warehouse 1, and
            ' warehouse 1 is the note's.
            Assert.Equal({1001, 3, 1}, {CInt(dtrET("et_conto")), CInt(dtrET("et_tipobf")), CInt(dtrET("et_magaz"))})
            ' The note's date of 20 February replaces the 1 March set by NuovoDoc.
            Assert.Equal(New Date(ANNO, 2, 20), CDate(dtrET("et_datdoc")))
            Dim aRighe() As DataRow = oCarico.dttEC.Select("", "ec_riga")
            Assert.Equal({"A1", "A2"}, aRighe.Select(Function(r) CStr(r("ec_codart"))).ToArray())
            Assert.Equal({2D, 3D}, aRighe.Select(Function(r) CDec(r("ec_quant"))).ToArray())
            ' The note's serials M1 and M2 are copied under the load.
            Assert.Equal({"M1", "M2"}, oCarico.dttMOVMATR.Select("", "mma_rigaa").Select(Function(r) CStr(r("mma_matric"))).ToArray())

            ' Saved, reopened and saved again: the serials stay under the load, the note keeps its own,
            ' and the load gives back to warehouse 1 what the note took.
            dtrET("et_causcap") = 20
            ' Saved as new ("N"), then reopened by its number and saved again as an update ("U").
            Assert.True(oCarico.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))
            Dim lNumdoc As Integer = CInt(dtrET("et_numdoc"))
            Assert.True(oCarico.ApriDoc(DITTA, False, "T", ANNO, " ", lNumdoc, New DataSet))
            Assert.True(oCarico.SalvaDocumento("U"), String.Join(" | ", db.Messaggi))
            ' Ordering by type descending puts the load's T rows before the note's B rows; after
            ' the update the serials exist once per document, not duplicated.
            Assert.Equal($"T{lNumdoc}M1 T{lNumdoc}M2 B7M1 B7M2", db.Valore("SELECT GROUP_CONCAT(mma_tipork || mma_numdoc || mma_matric, ' ') FROM (SELECT * FROM movmatr ORDER BY mma_tipork DESC, mma_rigaa)").ToString)
            ' The note took 2 + 3 pieces out of warehouse 1 with causale 20 (-1) and the load
            ' gives back 5 with causale 1 (+1), so the signed total there is 0.
            Assert.Equal(0D, Convert.ToDecimal(db.Valore("SELECT TOTAL(mm_quant * tb_esist) FROM movmag JOIN tabcaum ON tb_codcaum = mm_causale WHERE mm_magaz = 1")))
        End Using
    End Sub

    <Fact>
    Public Sub CaricoDiProduzione_ConTestEsistenza_SoloQuantoMancaInMagazzino()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            InserisciDocEmesso(db)
            ' After the note, warehouse 1 holds 1 A1 (3 loaded, 2 sold) and lacks 3 A2, of which 1 is loaded later.
            Movimento(db, 1, "A1", 1, 1, 3)
            Movimento(db, 2, "A2", 1, 1, 1)
            Dim oCarico As CLEVEBOLL = NuovoDoc(db, "T")
            Dim dttMM As DataTable = Nothing
            Dim dttMatr As DataTable = Nothing

            ' True turns on the stock test: only articles short in stock are returned, each with
            ' its shortfall.
            Assert.True(oCarico.GetMovmagPerAutoCarprod("B", ANNO, " ", 7, True, dttMM, dttMatr))

            ' A1 still has 1 piece, so it is left out; A2 is short by 2.
            Assert.Equal({"A2"}, dttMM.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("mm_codart"))).ToArray())
            Assert.Equal(2D, CDec(dttMM.Rows(0)("mm_quant")))
        End Using
    End Sub

    <Fact>
    Public Sub CaricoDiProduzione_ComponenteDallaMerceAltruiSenzaCaricoInContoLavoro_RifiutatoPoiSalvato()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' Warehouse 3 holds the customer's goods, where load M 1 brought 5 A2; causale 21 unloads components.
            db.Esegui("INSERT INTO tabmaga (tb_codmaga, tb_desmaga, tb_flclavo) VALUES (3, 'Merce altrui', 'C')")
            db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_esist) VALUES (21, 'Scarico componenti', 'S', -1)")
            db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc) VALUES (@p0, 'M', @p1, ' ', 1, 1001, @p2)", DITTA, ANNO, New Date(ANNO, 2, 1))
            ' Load M/1 row 1 puts 5 A2 into warehouse 3 with causale 1; it is the load the
            ' component must later name.
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_magaz, mm_causale, mm_quant) VALUES (@p0, 'M', @p1, ' ', 1, 1, 'A2', 3, 1, 5)", DITTA, ANNO)
            Dim oCarico As CLEVEBOLL = NuovoDoc(db, "T")
            With oCarico.dttET.Rows(0)
                ' Header of a load into warehouse 3 whose components are unloaded from warehouse 3
                ' (et_magimp) with causale 21.
                .Item("et_conto") = 1001 : .Item("et_causale") = 1 : .Item("et_magaz") = 3 : .Item("et_tipobf") = 1
                .Item("et_magimp") = 3 : .Item("et_causcap") = 21
            End With
            ' The body row must be saved with RecordSalva before a component can point at it
            ' through ec_prriga = 1.
            oCarico.AggiungiRigaCorpo(False, "A1", 0, 1, 0, 0)
            Assert.True(oCarico.RecordSalva(0, False), String.Join(" | ", db.Messaggi))
            ' The load's component: 2 A2 unloaded from the customer's goods for row 1, with no load of theirs named.
            Dim dtrImp As DataRow = oCarico.dttECIMP.NewRow()
            dtrImp("ec_codart") = "A2" : dtrImp("ec_quant") = 2 : dtrImp("ec_magaz") = 3 : dtrImp("ec_causale") = 21 : dtrImp("ec_prriga") = 1
            oCarico.dttECIMP.Rows.Add(dtrImp)
            Assert.True(oCarico.CorpoImpRecordSalva(0, False, Nothing))

            ' The component is unloaded from a customer's-goods warehouse without a reference to
            ' one of their loads, so the save is refused with a message naming row 1.
            Assert.False(oCarico.SalvaDocumento("N"))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Mancano i riferimenti alla bolla di carico in conto lavoro per la riga 1 dello scarico di produzione"))

            ' The reference points at row 1 of M/1, where the 5 A2 were loaded.
            dtrImp("ec_cltipo") = "M" : dtrImp("ec_clanno") = ANNO : dtrImp("ec_clserie") = " " : dtrImp("ec_clnum") = 1 : dtrImp("ec_clriga") = 1
            ' The edited component row goes back through CorpoImpRecordSalva before the retry.
            Assert.True(oCarico.CorpoImpRecordSalva(0, False, Nothing))
            Assert.True(oCarico.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))
            ' Components are stored as type 'U' movements and keep the named load, read here as
            ' "M" and 1.
            Assert.Equal("M1", CStr(db.Valore("SELECT mm_cltipo || mm_clnum FROM movmag WHERE mm_tipork = 'U' AND mm_codart = 'A2'")))
        End Using
    End Sub

    ''' <summary>A new return B of dQuant x A1, phase 1, job order 5, to others' goods in warehouse 1 with causale 31 (type 'E'), saved.</summary>
    Private Shared Sub SalvaResoAFase(ByVal db As TestDb, ByVal dQuant As Decimal)
        Dim oCleBoll As CLEVEBOLL = NuovoDoc(db, "B")
        With oCleBoll.dttET.Rows(0)
            .Item("et_conto") = 1001 : .Item("et_causale") = 31 : .Item("et_magaz") = 1 : .Item("et_tipobf") = 1
        End With
        ' The last argument is the price and is 0 here; SalvaFattura shows it carrying the unit
        ' price.
        oCleBoll.AggiungiRigaCorpo(False, "A1", 1, dQuant, 0, 0)
        oCleBoll.dttEC.Rows(0)("ec_commeca") = 5
        Assert.True(oCleBoll.RecordSalva(0, False))
        ' The save itself must succeed even when stock messages are raised; the second return in
        ' the test relies on this.
        Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))
    End Sub

    ''' <summary>Warehouse 1 holds others' goods; production load T/1 of 8 x A1 phase 1 of job order 5 (from 16 x A2); the customer's load M/3 of 20 x A2 into warehouse 1.</summary>
    Private Shared Sub InserisciCaricoDelCliente(ByVal db As TestDb)
        InserisciAnagrafiche(db)
        ' A1 is made by phases from 2 x A2 each.
        db.Esegui("UPDATE tabmaga SET tb_flclavo = 'C' WHERE tb_codmaga = 1")
        db.Esegui("UPDATE artico SET ar_gesfasi = 'S', ar_gescomm = 'S' WHERE ar_codart = 'A1'")
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_esist) VALUES (30, 'Carico c/lavoro', 'C', 1), (31, 'Reso lavorato', 'E', -1)")
        ' Production load T/1: 8 x A1 phase 1 of job order 5, made from 16 x A2 (U/1 row 1).
        Movimento(db, 1, "A1", 2, 1, 8)
        ' This UPDATE has no WHERE, so it must run while T/1 is the only movmag row; moved later,
        ' it would also put phase 1 on the U and M rows.
        db.Esegui("UPDATE movmag SET mm_fase = 1, mm_commeca = 5")
        ' Component row of load T/1: 16 A2 tied by mm_prriga to its row 1 of 8 A1, which is 2 A2
        ' per A1.
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_magaz, mm_causale, mm_quant, mm_prriga)" &
                  " VALUES (@p0, 'U', @p1, ' ', 1, 1, 'A2', 2, 20, 16, 1)", DITTA, ANNO)
        ' The customer's load M/3 of 20 x A2 into warehouse 1.
        db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc, tm_magaz, tm_causale) VALUES (@p0, 'M', @p1, ' ', 3, 1001, @p2, 1, 30)", DITTA, ANNO, New Date(ANNO, 2, 1))
        ' Load M/3 brings 20 A2 into warehouse 1 with causale 30, the loading causale of type 'C'.
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_magaz, mm_causale, mm_quant) VALUES (@p0, 'M', @p1, ' ', 3, 1, 'A2', 1, 30, 20)", DITTA, ANNO)
    End Sub

    <Fact>
    Public Sub ResoAFaseInMagazzinoMerceAltrui_CollegatoAlCaricoDelCliente_IlSecondoSaQuantoGiaReso()
        Using db As New TestDb
            InserisciCaricoDelCliente(db)

            ' 3 A1 fit within the 8 loaded, so no shortage message is expected.
            SalvaResoAFase(db, 3)

            Assert.DoesNotContain(db.Messaggi, Function(m) m.Contains("non ci sono sufficienti carichi"))
            ' 3 x A1 took 6 x A2 of the customer's load.
            Assert.Equal("M3 1 A2 6 B1 1 A1 3", CStr(db.Valore("SELECT GROUP_CONCAT(mc_intipo || mc_innum || ' ' || mc_inriga || ' ' || mc_incodart || ' ' || CAST(mc_inquant AS TEXT) || ' ' ||" &
                                                               " mc_outipo || mc_ounum || ' ' || mc_ouriga || ' ' || mc_oucodart || ' ' || CAST(mc_ouquant AS TEXT), ' | ') FROM movcla")))

            ' 6 more of the 8 loaded: 3 were already given back.
            SalvaResoAFase(db, 6)

            Assert.Contains(db.Messaggi, Function(m) m.Contains("non ci sono sufficienti carichi di produzione") AndAlso m.Contains("quantità già resa 3"))
        End Using
    End Sub

    <Fact>
    Public Sub CaricoDelClienteUsatoDaUnReso_ConAlertBloccanti_CancellazioneRifiutata()
        Using db As New TestDb
            InserisciCaricoDelCliente(db)
            ' Return B/1 now draws on load M/3, so M/3 is in use.
            SalvaResoAFase(db, 3)
            ' The option row is stored for company D1 under program Bsveboll, and the
            ' application's company is set to the same code on the next line.
            db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_tipodoc, rg_valore) VALUES (@p0, 'Bsveboll', 'Opzioni', '.', 'RendiBloccantiAlertCLavoro', ' ', '-1')", DITTA)
            db.oApp.Ditta = DITTA
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "M", ANNO, " ", 3, New DataSet))

            ' "D" asks for deletion; with this option set, the link to the return makes it fail
            ' instead of only warning.
            Assert.False(oCleBoll.SalvaDocumento("D"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("Impossibile procedere alla cancellazione."))
            ' The header of M/3 is still stored after the refused deletion.
            Assert.Equal(1, CInt(db.Valore("SELECT COUNT(*) FROM testmag WHERE tm_tipork = 'M' AND tm_numdoc = 3")))
        End Using
    End Sub

    ''' <summary>Posting on (CallPnfa S), accounting year ANNO, sales VAT account 2201, counterpart 1 on revenue account 4001.</summary>
    Private Shared Sub InserisciContabilita(ByVal db As TestDb, ByVal lContoIva As Integer)
        ' Stored with a blank company code, unlike the other registro row in this file.
        db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_tipodoc, rg_valore) VALUES (' ', 'OPZIONI', '.', '.', 'CallPnfa', ' ', 'S')")
        ' The fiscal year spans the whole of ANNO, so the 1 March invoice falls inside it.
        db.Esegui("INSERT INTO tabesco (codditt, tb_codesco, tb_dtineser, tb_dtfieser) VALUES (@p0, @p1, @p2, @p3)", DITTA, ANNO, New Date(ANNO, 1, 1), New Date(ANNO, 12, 31))
        ' Sets the sales VAT account on every tabpecg row; the log test passes 0.
        db.Esegui("UPDATE tabpecg SET tb_conivav = @p0", lContoIva)
        ' Counterpart 1, used by every invoice row, posts to revenue account 4001.
        db.Esegui("INSERT INTO tabcove (tb_codcove, tb_concove) VALUES (1, 4001)")
    End Sub

    ''' <summary>A new immediate invoice for customer 1001 with 2 x A1 at 10,00 and 3 x A2 at 5,00 on counterpart 1, saved; its number.</summary>
    Private Shared Function SalvaFattura(ByVal db As TestDb) As Integer
        Dim oCleBoll As CLEVEBOLL = NuovoDoc(db, "A")
        ' The number is read before saving, from the one NuovoDocument assigned.
        Dim lNumdoc As Integer = CInt(oCleBoll.dttET.Rows(0)("et_numdoc"))
        oCleBoll.dttET.Rows(0)("et_conto") = 1001
        oCleBoll.dttET.Rows(0)("et_causale") = 20
        oCleBoll.dttET.Rows(0)("et_magaz") = 1
        oCleBoll.dttET.Rows(0)("et_tipobf") = 1
        For Each oRiga As Object() In {New Object() {"A1", 2D, 10D}, New Object() {"A2", 3D, 5D}}
            oCleBoll.AggiungiRigaCorpo(False, CStr(oRiga(0)), 0, CDec(oRiga(1)), 0, CDec(oRiga(2)))
            ' The counterpart goes on the newest row, the one just added, before that row is
            ' saved.
            oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_controp") = 1
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
        Next
        Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))
        Return lNumdoc
    End Function

    ''' <summary>The journal rows of the registrations: account, side, amount, VAT code, taxable.</summary>
    Private Shared Function Prinot(ByVal db As TestDb) As String
        ' Each row reads registration:account, side, amount, VAT code, taxable; ordering by
        ' registration and row makes the string stable.
        Return CStr(db.Valore("SELECT GROUP_CONCAT(pn_numreg || ':' || pn_conto || pn_darave || CAST(pn_importo AS TEXT) || '/' || pn_codiva || '/' || CAST(pn_imponib AS TEXT), ' ')" &
                              " FROM (SELECT * FROM prinot ORDER BY pn_numreg, pn_riga)"))
    End Function

    <Fact>
    Public Sub FatturaSalvata_ContabilizzataConNumeroRegistrazioneSulDocumento()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            InserisciContabilita(db, 2201)

            Dim lNumdoc As Integer = SalvaFattura(db)

            ' 35,00 taxable + 7,70 VAT = 42,70 owed by the customer.
            Assert.Equal("1:1001D42.7/0/0 1:4001A35/0/0 1:2201A7.7/22/35", Prinot(db))
            ' The invoice records registration 1, flag S and the registration date, equal to its
            ' own 1 March date.
            Assert.Equal(1, CInt(db.Valore("SELECT tm_numregef FROM testmag WHERE tm_numdoc = @p0", lNumdoc)))
            Assert.Equal("S", CStr(db.Valore("SELECT tm_flcont FROM testmag WHERE tm_numdoc = @p0", lNumdoc)))
            Assert.Equal(New Date(ANNO, 3, 1), CDate(db.Valore("SELECT tm_datregef FROM testmag WHERE tm_numdoc = @p0", lNumdoc)))
        End Using
    End Sub

    <Fact>
    Public Sub FatturaModificata_RegistrazioneSostituita()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            InserisciContabilita(db, 2201)
            Dim lNumdoc As Integer = SalvaFattura(db)
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "A", ANNO, " ", lNumdoc, New DataSet))

            ' A1 goes from 2 to 4 pieces: 55,00 + 12,10 of VAT.
            oCleBoll.dttEC.Select("ec_riga = 1")(0)("ec_quant") = 4D
            ' The row is found by ec_riga and its index is passed, since RecordSalva takes a
            ' position in dttEC.
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.IndexOf(oCleBoll.dttEC.Select("ec_riga = 1")(0)), False))
            Assert.True(oCleBoll.SalvaDocumento("U"), String.Join(" | ", db.Messaggi))

            ' Taxable 4 x 10 + 15 = 55, VAT 12.10, total 67.10; still registration 1, so the old
            ' registration is replaced, not added to.
            Assert.Equal("1:1001D67.1/0/0 1:4001A55/0/0 1:2201A12.1/22/55", Prinot(db))
        End Using
    End Sub

    <Fact>
    Public Sub FatturaSenzaContoIva_NonContabilizzata_MessaggioNelLog()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            InserisciContabilita(db, 0)
            ' Set before the save; SalvaFattura still asserts that the save succeeds.
            db.Risposta = "NO"

            Dim lNumdoc As Integer = SalvaFattura(db)

            ' With no VAT account nothing is posted and the invoice stays flagged N.
            Assert.Equal(0, CInt(db.Valore("SELECT COUNT(*) FROM prinot")))
            Assert.Equal("N", CStr(db.Valore("SELECT tm_flcont FROM testmag WHERE tm_numdoc = @p0", lNumdoc)))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Esistono dei messaggi nel file di log"))
            ' The reason is written to BEVEPNFA.log in the application's NetDir, and a message
            ' only points to the log.
            Assert.Contains("conto IVA mancante", System.IO.File.ReadAllText(System.IO.Path.Combine(db.oApp.NetDir, "BEVEPNFA.log")))
        End Using
    End Sub

End Class
