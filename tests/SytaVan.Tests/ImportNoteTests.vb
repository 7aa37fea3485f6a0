Imports SytaVan

''' <summary>
''' Picking notes ("W" documents) imported into a new delivery note as the host does it
''' (ImportaNote with the selected note headers), what saving the delivery note leaves on the note
''' rows, and the note rows that are refused.
''' </summary>
Public Class ImportNoteTests

    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024

    ''' <summary>
    ''' Customer 1001 and picking note W/ANNO/lNumdoc for it, paid with code 5, to destination
    ''' nCoddest: row 1 article A1 10 x 2,50, row 2 article A2 4 x 7,00.
    ''' </summary>
    Private Shared Sub InserisciNota(ByVal db As TestDb, ByVal lNumdoc As Integer, ByVal nCoddest As Integer)
        db.Esegui("INSERT OR IGNORE INTO anagra (codditt, an_conto, an_tipo, an_descr1) VALUES (@p0, 1001, 'C', 'Cliente')", DITTA)
        db.Esegui("INSERT OR IGNORE INTO tabpaga (tb_codpaga, tb_despaga, tb_tippaga) VALUES (5, 'Rimessa diretta', 3)")
        db.Esegui("INSERT OR IGNORE INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'Iva 22%', 22)")
        db.Esegui("INSERT OR IGNORE INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'Bolla')")
        db.Esegui("INSERT OR IGNORE INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_testci, tb_esist) VALUES (1, 'Vendita', 'S', 'D', -1)")
        db.Esegui("INSERT OR IGNORE INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'A1', 'Articolo uno', 'PZ', 22)", DITTA)
        db.Esegui("INSERT OR IGNORE INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'A2', 'Articolo due', 'PZ', 22)", DITTA)
        db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc, tm_conto, tm_tipobf, tm_magaz, tm_codpaga, tm_coddest, tm_riferim) VALUES (@p0, 'W', @p1, ' ', @p2, @p3, 1001, 1, 1, 5, @p4, 'Rif. nota')",
                  DITTA, ANNO, lNumdoc, New Date(ANNO, 2, 1), nCoddest)
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_descr, mm_unmis, mm_ump, mm_codiva, mm_quant, mm_prezzo, mm_perqta, mm_controp)" &
                  " VALUES (@p0, 'W', @p1, ' ', @p2, 1, 'A1', 'Articolo uno', 'PZ', 'PZ', 22, 10, 2.5, 1, 1)", DITTA, ANNO, lNumdoc)
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_descr, mm_unmis, mm_ump, mm_codiva, mm_quant, mm_prezzo, mm_perqta, mm_controp)" &
                  " VALUES (@p0, 'W', @p1, ' ', @p2, 2, 'A2', 'Articolo due', 'PZ', 'PZ', 22, 4, 7, 1, 1)", DITTA, ANNO, lNumdoc)
    End Sub

    ''' <summary>A new delivery note of ANNO, as the host opens it: causale 1 and warehouse 1, no customer yet.</summary>
    Private Shared Function NuovaBolla(ByVal db As TestDb) As CLEVEBOLL
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        Dim ds As New DataSet
        Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, ds))
        Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", oCleBoll.LegNuma("B", " ", ANNO)))
        oCleBoll.dttET.Rows(0)("et_datdoc") = New Date(ANNO, 3, 1)
        oCleBoll.dttET.Rows(0)("et_causale") = 1
        oCleBoll.dttET.Rows(0)("et_magaz") = 1
        Return oCleBoll
    End Function

    ''' <summary>The note headers the host selects and hands to ImportaNote.</summary>
    Private Shared Function Note(ByVal db As TestDb, ByVal ParamArray aNumdoc() As Integer) As DataTable
        Dim oCld As New CLD__BASE
        oCld.Init(db.oApp)
        Return oCld.OpenRecordset("SELECT * FROM testmag WHERE codditt = @p0 AND tm_tipork = 'W' AND tm_numdoc IN (" & String.Join(", ", aNumdoc) & ") ORDER BY tm_numdoc", DITTA)
    End Function

    <Fact>
    Public Sub ImportaNote_TestataERigheDellaNota_IlSalvataggioLeEvade()
        Using db As New TestDb
            InserisciNota(db, 7, 3)
            db.Esegui("INSERT INTO movmatr (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa, mma_matric, mma_quant) VALUES (@p0, 'W', @p1, ' ', 7, 2, 1, 'M1', 4)", DITTA, ANNO)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db)

            Assert.True(oCleBoll.ImportaNote(Note(db, 7)))

            ' The note gives the delivery note its customer, payment, destination and reference.
            Assert.Equal(1001, CInt(oCleBoll.dttET.Rows(0)("et_conto")))
            Assert.Equal(5, CInt(oCleBoll.dttET.Rows(0)("et_codpaga")))
            Assert.Equal(3, CInt(oCleBoll.dttET.Rows(0)("et_coddest")))
            Assert.Equal("Rif. nota", CStr(oCleBoll.dttET.Rows(0)("et_riferim")))
            Dim aRighe() As DataRow = oCleBoll.dttEC.Select("", "ec_riga")
            Assert.Equal({"A1", "A2"}, aRighe.Select(Function(r) CStr(r("ec_codart"))).ToArray())
            Assert.Equal({10D, 4D}, aRighe.Select(Function(r) CDec(r("ec_quant"))).ToArray())
            Assert.Equal({2.5D, 7D}, aRighe.Select(Function(r) CDec(r("ec_prezzo"))).ToArray())
            For nI As Integer = 0 To 1
                Assert.Equal("W", CStr(aRighe(nI)("ec_nptipo")))
                Assert.Equal(7, CInt(aRighe(nI)("ec_npnum")))
                Assert.Equal(nI + 1, CInt(aRighe(nI)("ec_npriga")))
                ' The whole residual of the note row is taken, so it is evaded to the full.
                Assert.Equal("S", CStr(aRighe(nI)("ec_npsalcon")))
            Next
            ' The serial number picked on note row 2 goes with the row that evades it.
            Dim aMatr() As DataRow = oCleBoll.dttMOVMATR.Select()
            Assert.Single(aMatr)
            Assert.Equal("M1", CStr(aMatr(0)("mma_matric")))
            Assert.Equal(4D, CDec(aMatr(0)("mma_quant")))
            Assert.Equal(CInt(aRighe(1)("ec_riga")), CInt(aMatr(0)("mma_riga")))

            Assert.True(oCleBoll.SalvaDocumento("N"))

            Assert.Equal(10D, CDec(db.Valore("SELECT mm_nprquaeva FROM movmag WHERE mm_tipork = 'W' AND mm_numdoc = 7 AND mm_riga = 1")))
            Assert.Equal(4D, CDec(db.Valore("SELECT mm_nprquaeva FROM movmag WHERE mm_tipork = 'W' AND mm_numdoc = 7 AND mm_riga = 2")))
            Assert.Equal(2L, CLng(db.Valore("SELECT COUNT(*) FROM movmag WHERE mm_tipork = 'W' AND mm_numdoc = 7 AND mm_nprflevas = 'S'")))
        End Using
    End Sub

    <Fact>
    Public Sub SecondaNotaConAltraDestinazione_DifferenzaSegnalataERigheImportate()
        Using db As New TestDb
            InserisciNota(db, 7, 3)
            InserisciNota(db, 8, 4)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db)

            Assert.True(oCleBoll.ImportaNote(Note(db, 7, 8)))

            ' The first note sets the header; the second one's destination is reported and, answered
            ' YES, its rows come in while the header keeps the first destination.
            Assert.Contains(db.Messaggi, Function(m) m.Contains("numero 8") AndAlso m.Contains("Codice 1° destinazione 4"))
            Assert.Equal(3, CInt(oCleBoll.dttET.Rows(0)("et_coddest")))
            Assert.Equal({7, 7, 8, 8}, oCleBoll.dttEC.Select("", "ec_riga").Select(Function(r) CInt(r("ec_npnum"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub RigaDiNotaImportataDueVolte_Rifiutata()
        Using db As New TestDb
            InserisciNota(db, 7, 3)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db)
            Assert.True(oCleBoll.ImportaNote(Note(db, 7)))

            ' Again into the same delivery note: its rows are already there.
            Assert.True(oCleBoll.ImportaNote(Note(db, 7)))
            Assert.Equal(2, oCleBoll.dttEC.Rows.Count)

            ' Into another delivery note once the first is saved: the rows are evaded already.
            Assert.True(oCleBoll.SalvaDocumento("N"))
            Dim oAltra As CLEVEBOLL = NuovaBolla(db)
            Assert.True(oAltra.ImportaNote(Note(db, 7)))
            Assert.Equal(0, oAltra.dttEC.Rows.Count)
        End Using
    End Sub

End Class
