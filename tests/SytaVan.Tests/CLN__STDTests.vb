Imports System.Globalization
Imports SytaVan

''' <summary>
''' The conversions, filter literals and groupings of CLN__STD and CLEGROUPBY that the jobs rest
''' on, in the host's culture (it-IT).
''' </summary>
Public Class CLN__STDTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test runs with it-IT as the culture.
    ''' Comma decimals and day/month dates then parse as on the host.
    ''' </summary>
    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("it-IT")
    End Sub

    ''' <summary>
    ''' Row 2's code contains an apostrophe for the quoting test, rows 3 to 5 have no date, and row
    ''' 5 has no value. AcceptChanges leaves every row Unchanged, so a later Delete marks a row
    ''' deleted instead of removing it.
    ''' </summary>
    Private Shared Function CreaCorpo() As DataTable
        Dim dtt As New DataTable("CORPO")
        dtt.Columns.Add("ec_riga", GetType(Integer))
        dtt.Columns.Add("ec_codart", GetType(String))
        dtt.Columns.Add("ec_codiva", GetType(Integer))
        dtt.Columns.Add("ec_valore", GetType(Decimal))
        dtt.Columns.Add("ec_datcons", GetType(Date))
        dtt.Rows.Add(1, "A", 22, 10.5D, New Date(2024, 3, 1))
        dtt.Rows.Add(2, "L'ART", 10, 3.25D, New Date(2024, 3, 15))
        dtt.Rows.Add(3, "A", 22, 4.5D, DBNull.Value)
        dtt.Rows.Add(4, "B", 0, 99D, DBNull.Value)
        dtt.Rows.Add(5, "C", 10, DBNull.Value, DBNull.Value)
        dtt.AcceptChanges()
        Return dtt
    End Function

    <Fact>
    Public Sub ValoriVuotiEDBNull_DannoZeroTestoVuotoEData1900()
        ' Blank and whitespace-only text convert like DBNull: 0, 0 and 01/01/1900.
        For Each oVuoto As Object In New Object() {DBNull.Value, Nothing, "", "  "}
            Assert.Equal(0, CLN__STD.NTSCInt(oVuoto))
            Assert.Equal(0D, CLN__STD.NTSCDec(oVuoto))
            Assert.Equal(New Date(1900, 1, 1), CLN__STD.NTSCDate(oVuoto))
        Next
        Assert.Equal("", CLN__STD.NTSCStr(DBNull.Value))
        Assert.Equal("", CLN__STD.NTSCStr(Nothing))
        ' unreadable text does not throw
        Assert.Equal(0, CLN__STD.NTSCInt("abc"))
        Assert.Equal(0D, CLN__STD.NTSCDec("abc"))
        Assert.Equal(New Date(1900, 1, 1), CLN__STD.NTSCDate("abc"))
        ' Long.MaxValue does not fit an Integer and converts to 0 rather than raising an overflow.
        Assert.Equal(0, CLN__STD.NTSCInt(Long.MaxValue))
    End Sub

    <Fact>
    Public Sub TestoItaliano_VirgolaDecimaleEDataGiornoMese()
        Assert.Equal(1.5D, CLN__STD.NTSCDec("1,5"))
        ' The time formatted as "14,35" reads as the decimal 14.35 under the comma separator.
        Assert.Equal(14.35D, CLN__STD.NTSCDec(New Date(2024, 1, 1, 14, 35, 0).ToString("HH,mm")))
        ' The dot acts as a thousands separator, so "1.234,5" reads as 1234.5.
        Assert.Equal(1234.5D, CLN__STD.NTSCDec("1.234,5"))
        Assert.Equal(12, CLN__STD.NTSCInt("12"))
        Assert.Equal("1,5", CLN__STD.NTSCStr(1.5D))
        Assert.Equal(New Date(2099, 12, 31), CLN__STD.NTSCDate("31/12/2099"))
        ' The two-digit year 24 is read as 2024.
        Assert.Equal(New Date(2024, 3, 1), CLN__STD.IntSetDate("01/03/24"))
        Assert.Equal(New Date(1900, 1, 1), CLN__STD.IntSetDate("01/01/1900"))
    End Sub

    <Fact>
    Public Sub ArrDbl_ArrotondaMetaLontanoDaZero()
        ' Midpoints round away from zero: 2.345 gives 2.35, -2.345 gives -2.35 and 2.5 gives 3,
        ' where banker's rounding would give 2.
        Assert.Equal(2.35D, CLN__STD.ArrDbl(2.345D, 2))
        Assert.Equal(-2.35D, CLN__STD.ArrDbl(-2.345D, 2))
        Assert.Equal(3D, CLN__STD.ArrDbl(2.5D, 0))
        Assert.Equal(0.001D, CLN__STD.ArrDbl(0.0005D, 3))
    End Sub

    <Fact>
    Public Sub CStrSQLeCDataSQL_FunzionanoNeiFiltriSelect()
        Dim dtt As DataTable = CreaCorpo()
        ' The apostrophe is doubled and the whole text is wrapped in quotes; DBNull gives an empty
        ' literal.
        Assert.Equal("'L''ART'", CLN__STD.CStrSQL("L'ART"))
        Assert.Equal("''", CLN__STD.CStrSQL(DBNull.Value))
        Assert.Equal(2, dtt.Select("ec_codart = " & CLN__STD.CStrSQL(dtt.Rows(1)("ec_codart")))(0)("ec_riga"))
        ' CDataSQL yields a date literal that DataTable.Select accepts; only row 2 is dated
        ' 15/03/2024.
        Dim dtr() As DataRow = dtt.Select("ec_datcons = " & CLN__STD.CDataSQL(CLN__STD.NTSCDate("15/03/2024")))
        Assert.Single(dtr)
        Assert.Equal(2, dtr(0)("ec_riga"))
    End Sub

    <Fact>
    Public Sub NTSGroupBy_SommaConteggioMinimoPerGruppo()
        Dim dtt As DataTable = CreaCorpo()
        dtt.Rows(0).Delete() ' a deleted row is not grouped
        Dim dttRis As New DataTable
        ' The arguments are the select list, the row filter and the group-by list. Min(ec_riga)
        ' has no alias and comes back as a column named ec_riga.
        Assert.True(New CLEGROUPBY().NTSGroupBy(dtt, dttRis, "ec_codiva AS CODIVA, Sum(ec_valore) AS IMPONIBILE, Count(ec_valore) AS NRIGHE, Min(ec_riga)",
                                                 "ec_codiva <> 0", "ec_codiva"))

        ' Row 1 is deleted and the filter drops row 4 (code 0). That leaves group 22 with row 3
        ' and group 10 with rows 2 and 5.
        Assert.Equal(2, dttRis.Rows.Count)
        Dim dtr22 As DataRow = dttRis.Select("CODIVA = 22")(0)
        Assert.Equal(4.5D, dtr22("IMPONIBILE"))
        Assert.Equal(1, dtr22("NRIGHE"))
        Assert.Equal(3, dtr22("ec_riga"))
        ' Sum and Count skip the DBNull value of row 5
        Dim dtr10 As DataRow = dttRis.Select("CODIVA = 10")(0)
        Assert.Equal(3.25D, dtr10("IMPONIBILE"))
        Assert.Equal(1, dtr10("NRIGHE"))
        Assert.Equal(2, dtr10("ec_riga"))
    End Sub

    <Fact>
    Public Sub NTSGroupBy_FiltroSenzaRighe()
        Dim dtt As DataTable = CreaCorpo()
        Dim dttRis As New DataTable
        Dim oGroup As New CLEGROUPBY

        ' grouped by a column: no group, no row
        Assert.True(oGroup.NTSGroupBy(dtt, dttRis, "ec_codart, Sum(ec_valore) AS Valore", "ec_codart = 'Z'", "ec_codart"))
        Assert.Empty(dttRis.Rows)

        ' totals only: one row, with a DBNull sum and a zero count; the reused table gets the new fields
        dttRis.Clear()
        ' With no group-by list, a single totals row comes back even though no source row matches.
        ' The reused table is rebuilt with just these two columns.
        Assert.True(oGroup.NTSGroupBy(dtt, dttRis, "Sum(ec_valore) AS Acconti, Count(ec_riga) AS NRIGHE", "ec_codart = 'Z'", ""))
        Assert.Single(dttRis.Rows)
        Assert.Equal(2, dttRis.Columns.Count)
        Assert.Equal(DBNull.Value, dttRis.Rows(0)("Acconti"))
        Assert.Equal(0D, CLN__STD.NTSCDec(dttRis.Rows(0)("Acconti")))
        Assert.Equal(0, dttRis.Rows(0)("NRIGHE"))

        ' a column the source does not have is an error, not a silent empty result
        Assert.Throws(Of NTSException)(Function() oGroup.NTSGroupBy(dtt, dttRis, "Sum(ec_nonce) AS X", "", ""))
        ' SOLNONEXGroupBy raises its own exception type for the same unknown column.
        Assert.Throws(Of SOLNONEXException)(Function() oGroup.SOLNONEXGroupBy(dtt, dttRis, "Sum(ec_nonce) AS X", "", ""))
    End Sub

End Class
