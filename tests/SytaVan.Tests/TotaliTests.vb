Imports SytaVan

''' <summary>
''' The rules of a save that the saved document alone does not show: the tax of each VAT code is
''' taken on its summed taxable and the due dates split what is due, and a row below its cost is
''' refused when the option blocks it.
''' </summary>
Public Class TotaliTests

    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024

    ''' <summary>Customer 1001 paying with code 5 (two instalments at 30 and 60 days, at month end), articles A1 (VAT 22) and A2 (VAT 10).</summary>
    Private Shared Sub InserisciAnagrafiche(ByVal db As TestDb)
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_codpag) VALUES (@p0, 1001, 'C', 'Rossi Spa', 5)", DITTA)
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_tippaga, tb_numrate, tb_decpaga, tb_ggprimarata, tb_ggtrarate) VALUES (5, 3, 2, 2, 30, 30)")
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_codiva) VALUES (@p0, 'A1', 'Uno', 22), (@p0, 'A2', 'Due', 10)", DITTA)
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_aliq) VALUES (22, 22), (10, 10)")
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_esist) VALUES (1, 'Vendita', 'S', -1)")
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'DDT')")
    End Sub

    ''' <summary>A new delivery note of 1 March for customer 1001, with a row per article (code, quantity, price, discount).</summary>
    Private Shared Function NuovaBolla(ByVal db As TestDb, ByVal aRighe As Object()()) As CLEVEBOLL
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
        Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", oCleBoll.LegNuma("B", " ", ANNO)))
        With oCleBoll.dttET.Rows(0)
            .Item("et_datdoc") = New Date(ANNO, 3, 1)
            .Item("et_conto") = 1001
            .Item("et_magaz") = 1 : .Item("et_tipobf") = 1 : .Item("et_causale") = 1
        End With
        For Each aRiga As Object() In aRighe
            oCleBoll.AggiungiRigaCorpo(False, CStr(aRiga(0)), 0, CDec(aRiga(1)), 0, CDec(aRiga(2)))
            Dim dtrRiga As DataRow = oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)
            dtrRiga("ec_scont1") = aRiga(3)
            dtrRiga("ec_controp") = 40
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
        Next
        Return oCleBoll
    End Function

    <Fact>
    Public Sub Salva_ImpostaPerCodiceIvaSulTotaleEScadenzeDalPagamento()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' Three rows of 1,02 at 22%: 22% of 3,06 is 0,67 (0,22 a row would give 0,66); 10% of 10,05 rounds up to 1,01.
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, {New Object() {"A1", 1, 1.02D, 0}, New Object() {"A2", 1, 10.05D, 0},
                                                        New Object() {"A1", 1, 1.02D, 0}, New Object() {"A1", 1, 1.02D, 0}})

            Assert.True(oCleBoll.SalvaDocumento("N"))

            Dim strIva As String = "tm_codiva_1 || ' ' || tm_imponib_1 || ' ' || tm_imposta_1 || ' ' || tm_codiva_2 || ' ' || tm_imponib_2 || ' ' || tm_imposta_2 || ' ' || tm_codiva_3"
            Assert.Equal("22 3.06 0.67 10 10.05 1.01 0", CStr(db.Valore("SELECT " & strIva & " FROM testmag")))
            Assert.Equal(14.79D, CDec(db.Valore("SELECT tm_totdoc FROM testmag")))
            ' 14,79 in two instalments at the end of the month 30 and 60 days on; the last takes the rounding.
            Assert.Equal("2024-03-31 7.4 2024-04-30 7.39 0", CStr(db.Valore("SELECT substr(tm_datsca_1, 1, 10) || ' ' || tm_impsca_1 || ' ' || substr(tm_datsca_2, 1, 10) || ' ' || tm_impsca_2 || ' ' || tm_impsca_3 FROM testmag")))
        End Using
    End Sub

    <Fact>
    Public Sub Salva_RigaSottoIlCostoDellUltimoCarico_RifiutataSeBloccata()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            For Each strNome As String In {"TestSottoCosto", "TestSottoCostoQuando"}
                db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_tipodoc, rg_valore) VALUES (@p0, 'Bsveboll', 'Opzioni', '.', @p1, ' ', 'B')", DITTA, strNome)
            Next
            ' Loads of A1 (causale 2 updates the last cost): 10 at 6,00 in January, 10 at 8,00 in February.
            db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_esist, tb_ultcos) VALUES (2, 1, 'S')")
            For nMese As Integer = 1 To 2
                db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc) VALUES (@p0, 'K', @p1, ' ', @p2, @p3)", DITTA, ANNO, nMese, New Date(ANNO, nMese, 1))
                db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_causale, mm_quant, mm_valore) VALUES (@p0, 'K', @p1, ' ', @p2, 1, 'A1', 2, 10, @p3)",
                          DITTA, ANNO, nMese, 40 + 20 * nMese)
            Next
            ' 10,00 less 25% is 7,50: below the last cost, 8,00 (not the average, 7,00).
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, {New Object() {"A1", 1, 10D, 25D}})

            Assert.False(oCleBoll.SalvaDocumento("N"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("Riga 1: l'articolo A1 ha il prezzo netto (7,50000) sotto il costo (8,00000)"))
            Assert.Equal(0L, CLng(db.Valore("SELECT count(*) FROM testmag WHERE tm_tipork = 'B'")))
        End Using
    End Sub

    <Fact>
    Public Sub SpeseIncasso_SenzaAddebito_RifiutateEFuoriDalTotale()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            db.Esegui("UPDATE tabpeve SET tb_ivainc = 22")
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, {New Object() {"A1", 1, 10D, 0}})
            oCleBoll.dttET.Rows(0)("et_flspinc") = "N"

            oCleBoll.dttET.Rows(0)("et_speinc") = 5D

            Assert.Contains(db.Messaggi, Function(m) m.StartsWith("Le spese incasso devono essere a 0"))
            Assert.Equal({0D, 12.2D}, {CDec(oCleBoll.dttET.Rows(0)("et_speinc")), CDec(oCleBoll.dttET.Rows(0)("et_totdoc"))})
        End Using
    End Sub

End Class
