Imports SytaVan

''' <summary>
''' The data-layer rules the open and new jobs rest on: documents load with the types the schema
''' declares and its defaults, options fall back to the default given, a code not found is a miss.
''' </summary>
Public Class DataLayerTests

    Private Shared Function DataLayer(ByVal db As TestDb) As CLDVEBOLL
        Dim oCldBoll As New CLDVEBOLL
        oCldBoll.Init(db.oApp)
        Return oCldBoll
    End Function

    <Fact>
    Public Sub ApriDocumento_TipiDelloSchemaRigheDelDocumentoUeDefault()
        Using db As New TestDb
            db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc, tm_totdoc) VALUES ('D1', 'T', 2024, ' ', 7, @p0, 12.5)", New Date(2024, 3, 1))
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_quant) VALUES ('D1', 'T', 2024, ' ', 7, 1, 2.5)")
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_quant) VALUES ('D1', 'U', 2024, ' ', 7, 1, 4)")
            Dim oCldBoll As CLDVEBOLL = DataLayer(db)
            Dim ds As DataSet = Nothing

            Assert.True(oCldBoll.ApriDocumento("D1", False, "T", 2024, " ", 7, ds, False, False, 0))
            oCldBoll.SetTableDefaultValueFromDB("TESTMAG", ds)
            oCldBoll.SetTableDefaultValueFromDB("MOVMAG", "MOVMAGIMP", ds)

            Dim dtrTesta As DataRow = ds.Tables("TESTMAG").Rows(0)
            Assert.Equal(New Date(2024, 3, 1), CDate(dtrTesta("tm_datdoc")))
            Assert.Equal(12.5D, CDec(dtrTesta("tm_totdoc")))
            Assert.IsType(Of Date)(dtrTesta("tm_datdoc"))
            Assert.Equal(2.5D, CDec(ds.Tables("MOVMAG").Rows(0)("mm_quant")))
            ' The rows of the "U" document that goes with a "T" one are in MOVMAGIMP.
            Assert.Equal(4D, CDec(ds.Tables("MOVMAGIMP").Rows(0)("mm_quant")))
            Assert.Equal(" ", CStr(ds.Tables("TESTMAG").Columns("tm_serie").DefaultValue))
            Assert.IsType(Of Decimal)(ds.Tables("MOVMAGIMP").Columns("mm_prezzo").DefaultValue)
            ' Number 0 gives the same tables, empty.
            Assert.True(oCldBoll.ApriDocumento("D1", True, "T", 2024, " ", 0, ds, False, False, 0))
            Assert.Equal(0, ds.Tables("TESTMAG").Rows.Count + ds.Tables("MOVMAG").Rows.Count + ds.Tables("MOVMAGIMP").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub GetSettingBusDitt_ValoreDellaDittaAltrimentiDefault()
        Using db As New TestDb
            db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_tipodoc, rg_valore) VALUES ('D1', 'BSVEBOLL', 'OPZIONI', '.', 'Calc_pesi_in_doc', ' ', 'S')")
            db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_tipodoc, rg_valore) VALUES ('D1', 'BSVEBOLL', 'OPZIONIDOC', '.', 'Calc_pesi_in_doc', 'B', 'X')")
            Dim oCldBoll As CLDVEBOLL = DataLayer(db)

            ' Names are matched whatever their case.
            Assert.Equal("S", oCldBoll.GetSettingBusDitt("D1", "Bsveboll", "Opzioni", ".", "Calc_pesi_in_doc", "N", , "N"))
            Assert.Equal("N", oCldBoll.GetSettingBusDitt("D2", "Bsveboll", "Opzioni", ".", "Calc_pesi_in_doc", "N", , "N"))
            ' Per document type: the type's value, else the last argument (the value read without a type).
            Assert.Equal("X", oCldBoll.GetSettingBusDitt("D1", "Bsveboll", "OpzioniDoc", ".", "Calc_pesi_in_doc", "N", "B", "S"))
            Assert.Equal("S", oCldBoll.GetSettingBusDitt("D1", "Bsveboll", "OpzioniDoc", ".", "Calc_pesi_in_doc", "N", "A", "S"))
            ' Options of every company are not those of one company.
            Assert.Equal("0", oCldBoll.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Calc_pesi_in_doc", "0", , "0"))
        End Using
    End Sub

    <Fact>
    Public Sub ValCodiceDb_CodiceAssenteOContoNonClienteFornitore_NonTrovato()
        Using db As New TestDb
            db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1) VALUES ('D1', 1001, 'C', 'ROSSI SPA')")
            db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1) VALUES ('D1', 4001, 'S', 'RICAVI')")
            Dim oCldBoll As CLDVEBOLL = DataLayer(db)
            Dim dttOut As DataTable = Nothing
            Dim strDescr As String = ""

            Assert.True(oCldBoll.ValCodiceDb("1001", "D1", "ANAGRACF", "N", strDescr, dttOut))
            Assert.Equal("ROSSI SPA", strDescr)
            Assert.False(oCldBoll.ValCodiceDb("1001", "D2", "ANAGRA", "N", strDescr, dttOut))
            Assert.Equal("", strDescr)
            Assert.Equal(0, dttOut.Rows.Count)
            ' A ledger account is in ANAGRA but is not a customer or supplier.
            Assert.True(oCldBoll.ValCodiceDb("4001", "D1", "ANAGRA", "N"))
            Assert.False(oCldBoll.ValCodiceDb("4001", "D1", "ANAGRACF", "N"))
        End Using
    End Sub

End Class
