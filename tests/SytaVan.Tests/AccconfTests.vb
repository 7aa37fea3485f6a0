Imports SytaVan

''' <summary>
''' The blocks that the access configuration (ACCCONF) sets for the user on a type of document, as
''' the host meets them on a delivery note.
''' </summary>
Public Class AccconfTests

    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024

    <Fact>
    Public Sub BlocchiDellUtente_CausaleAzzerataECancellazioneRifiutata()
        Using db As New TestDb
            db.oApp.Ditta = DITTA
            db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum) VALUES (1, 'Vendita')")
            db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum) VALUES (2, 'Omaggio')")
            db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc) VALUES (@p0, 'B', @p1, ' ', 7, @p2)", DITTA, ANNO, New Date(ANNO, 3, 1))
            ' User test may not use causale 2 nor delete notes; causale 1 is blocked only for another user.
            db.Esegui("INSERT INTO accconf (codditt, ac_tipork, ac_opnome, ac_tipo, ac_codice) VALUES (@p0, 'B', 'test', 'CA', 2)", DITTA)
            db.Esegui("INSERT INTO accconf (codditt, ac_tipork, ac_opnome, ac_tipo) VALUES (@p0, 'B', 'test', 'CANC')", DITTA)
            db.Esegui("INSERT INTO accconf (codditt, ac_tipork, ac_opnome, ac_tipo, ac_codice) VALUES (@p0, 'B', 'altro', 'CA', 1)", DITTA)

            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", oCleBoll.LegNuma("B", " ", ANNO)))
            oCleBoll.dttET.Rows(0)("et_causale") = 1
            Assert.Equal(1, CInt(oCleBoll.dttET.Rows(0)("et_causale")))
            oCleBoll.dttET.Rows(0)("et_causale") = 2
            Assert.Equal(0, CInt(oCleBoll.dttET.Rows(0)("et_causale")))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Causale di magazzino 2 non consentita all'utente test"))

            oCleBoll = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", 7, New DataSet))
            Assert.False(oCleBoll.SalvaDocumento("D"))
            Assert.Equal(1, CInt(db.Valore("SELECT COUNT(*) FROM testmag")))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Cancellazione del documento non consentita all'utente test"))
        End Using
    End Sub

End Class
