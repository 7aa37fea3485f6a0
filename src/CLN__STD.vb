Imports System.Globalization

''' <summary>
''' Shared helpers of the framework: null-safe conversions (NTSCInt, NTSCDec, NTSCStr, NTSCDate),
''' the quoting of values for DataTable.Select filters (CStrSQL, CDataSQL), rounding (ArrDbl),
''' the error text (GestError) and the checks used by the column-change handlers.
''' The conversions behave like CInt, CDec, CStr and CDate (text in the current culture, it-IT on
''' the host) but never throw: DBNull, Nothing, empty or unreadable text give 0, "" or the empty
''' date 01/01/1900.
''' </summary>
Public Class CLN__STD

#Region " Costanti "
    ''' <summary>
    ''' Standard mode: the Intrastat defaults (rectification flag, delivery code) and the combined
    ''' nomenclature check stay active. No setting turns it on.
    ''' </summary>
    Public Shared ReadOnly FRIENDLY As Boolean = False

    ''' <summary>Date that stands for "no date" in the tables (the default of the *_ultagg columns).</summary>
    Private Shared ReadOnly dtDataVuota As New Date(1900, 1, 1)
#End Region

#Region " Conversioni "
    ''' <summary>
    ''' Like CInt (half-even rounding, text in the current culture), but DBNull, Nothing, empty or
    ''' unreadable text and out-of-range values give 0.
    ''' </summary>
    Public Shared Function NTSCInt(ByVal oValore As Object) As Integer
        If oValore Is Nothing OrElse TypeOf oValore Is DBNull Then Return 0
        If TypeOf oValore Is Integer Then Return DirectCast(oValore, Integer)
        If TypeOf oValore Is String AndAlso DirectCast(oValore, String).Trim = "" Then Return 0
        If TypeOf oValore Is Date Then Return 0
        Try
            Return CInt(oValore)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Like CDec (text in the current culture: "1,5" is 1.5 in it-IT), but DBNull, Nothing, empty
    ''' or unreadable text and values out of range give 0.
    ''' </summary>
    Public Shared Function NTSCDec(ByVal oValore As Object) As Decimal
        If oValore Is Nothing OrElse TypeOf oValore Is DBNull Then Return 0D
        If TypeOf oValore Is Decimal Then Return DirectCast(oValore, Decimal)
        If TypeOf oValore Is String AndAlso DirectCast(oValore, String).Trim = "" Then Return 0D
        If TypeOf oValore Is Date Then Return 0D
        Try
            Return CDec(oValore)
        Catch
            Return 0D
        End Try
    End Function

    ''' <summary>Like CStr (numbers and dates in the current culture), but DBNull and Nothing give "".</summary>
    Public Shared Function NTSCStr(ByVal oValore As Object) As String
        If oValore Is Nothing OrElse TypeOf oValore Is DBNull Then Return ""
        If TypeOf oValore Is String Then Return DirectCast(oValore, String)
        Try
            Return CStr(oValore)
        Catch
            Return oValore.ToString
        End Try
    End Function

    ''' <summary>
    ''' Like CDate (text in the current culture: "31/12/2099" in it-IT), but DBNull, Nothing, empty
    ''' or unreadable text give the empty date 01/01/1900.
    ''' </summary>
    Public Shared Function NTSCDate(ByVal oValore As Object) As Date
        If oValore Is Nothing OrElse TypeOf oValore Is DBNull Then Return dtDataVuota
        If TypeOf oValore Is Date Then Return DirectCast(oValore, Date)
        If TypeOf oValore Is String Then
            Dim dtRis As Date
            If Date.TryParse(DirectCast(oValore, String).Trim, CultureInfo.CurrentCulture, DateTimeStyles.None, dtRis) Then Return dtRis
            Return dtDataVuota
        End If
        Return dtDataVuota
    End Function

    ''' <summary>
    ''' Turns a date written in the Italian form (dd/MM/yyyy or dd/MM/yy, whatever the culture)
    ''' into a Date. Other text is read in the current culture.
    ''' </summary>
    Public Shared Function IntSetDate(ByVal strData As String) As Date
        Dim dtRis As Date
        Dim strFormati() As String = {"dd/MM/yyyy", "d/M/yyyy", "dd/MM/yy", "d/M/yy", "dd/MM/yyyy HH:mm:ss", "d/M/yyyy H:mm:ss"}
        If Date.TryParseExact(strData.Trim, strFormati, CultureInfo.GetCultureInfo("it-IT"), DateTimeStyles.None, dtRis) Then Return dtRis
        Return Date.Parse(strData, CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Rounds to nDecimali decimals, halves away from zero (2,345 -> 2,35). A negative nDecimali
    ''' rounds to tens, hundreds, ...
    ''' </summary>
    Public Shared Function ArrDbl(ByVal dValore As Decimal, ByVal nDecimali As Integer) As Decimal
        If nDecimali >= 0 Then
            Return Math.Round(dValore, Math.Min(nDecimali, 28), MidpointRounding.AwayFromZero)
        End If
        Dim dFattore As Decimal = CDec(10 ^ (-nDecimali))
        Return Math.Round(dValore / dFattore, 0, MidpointRounding.AwayFromZero) * dFattore
    End Function
#End Region

#Region " Filtri DataTable.Select "
    ''' <summary>
    ''' A text value as a quoted literal of a DataTable.Select filter: 'O''Brien'. DBNull and
    ''' Nothing give ''.
    ''' </summary>
    Public Shared Function CStrSQL(ByVal oValore As Object) As String
        Return "'" & NTSCStr(oValore).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' A date as a literal of a DataTable.Select filter: #MM/dd/yyyy# (the expression parser reads
    ''' it in the invariant culture), with the time only when it is not midnight.
    ''' </summary>
    Public Shared Function CDataSQL(ByVal dtData As Date) As String
        If dtData.TimeOfDay = TimeSpan.Zero Then
            Return "#" & dtData.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "#"
        End If
        Return "#" & dtData.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#"
    End Function
#End Region

#Region " Gestione errori "
    ''' <summary>
    ''' Whether a caught error is rethrown (as NTSException) or reported through a RemoteEvent with
    ''' the function returning False. Errors are reported, not rethrown: the host sees them as
    ''' messages and the refused operation comes back as False.
    ''' </summary>
    Public Shared Function GestErrorCallThrow() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Builds the text of an error: the class of oOggetto and the function of that class where it
    ''' happened, the message, then strMsgAgg and strInfoError when given. An NTSException (already
    ''' built by an inner GestError, or a message thrown on purpose) keeps its text. When bScriviLog
    ''' is set the text and the stack trace are appended to strFileLog. It never throws.
    ''' </summary>
    Public Shared Function GestError(ByVal ex As Exception, ByVal oOggetto As Object, Optional ByVal strMsgAgg As String = "", Optional ByVal strInfoError As String = "", Optional ByVal strFileLog As String = "", Optional ByVal bScriviLog As Boolean = False) As String
        Dim strErrore As String = ""
        Dim exOrig As Exception = ex
        Try
            ' Handlers called by reflection wrap the real error
            While TypeOf exOrig Is System.Reflection.TargetInvocationException AndAlso exOrig.InnerException IsNot Nothing
                exOrig = exOrig.InnerException
            End While

            If exOrig Is Nothing Then
                strErrore = "Errore non specificato"
            ElseIf TypeOf exOrig Is NTSException Then
                strErrore = exOrig.Message
            Else
                Dim strOggetto As String = ""
                Dim strFunzione As String = ""
                If oOggetto IsNot Nothing Then strOggetto = oOggetto.GetType.Name
                ' The innermost function of the object's class that the error went through
                Dim oStack As New System.Diagnostics.StackTrace(exOrig, False)
                For Each oFrame As System.Diagnostics.StackFrame In oStack.GetFrames
                    Dim oMetodo As System.Reflection.MethodBase = oFrame.GetMethod
                    If oMetodo Is Nothing OrElse oMetodo.DeclaringType Is Nothing Then Continue For
                    If oOggetto IsNot Nothing AndAlso oMetodo.DeclaringType.IsAssignableFrom(oOggetto.GetType) Then
                        strFunzione = oMetodo.Name
                        Exit For
                    End If
                Next
                If strFunzione = "" AndAlso exOrig.TargetSite IsNot Nothing Then strFunzione = exOrig.TargetSite.Name

                strErrore = "Errore"
                If strOggetto <> "" Then strErrore &= " in " & strOggetto & If(strFunzione <> "", "." & strFunzione, "")
                strErrore &= ": " & exOrig.Message
                If strMsgAgg <> "" Then strErrore &= vbCrLf & strMsgAgg
                If strInfoError <> "" Then strErrore &= vbCrLf & strInfoError
            End If
        Catch
            If exOrig IsNot Nothing Then strErrore = exOrig.Message
        End Try

        If bScriviLog AndAlso strFileLog <> "" Then
            Try
                System.IO.File.AppendAllText(strFileLog, Date.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & " " & strErrore & vbCrLf &
                                             If(exOrig IsNot Nothing, exOrig.ToString & vbCrLf, "") & vbCrLf)
            Catch
                ' a log that cannot be written does not hide the error
            End Try
        End If

        Return strErrore
    End Function
#End Region

#Region " DataTable e celle "
    ''' <summary>
    ''' Renames a loaded table (strNomeOld -> strNomeNew) and the prefix of its columns
    ''' (strPrefOld -> strPrefNew, e.g. "mm_" -> "ec_"); columns without the prefix (codditt) keep
    ''' their name. A missing table or a name clash throws NTSException.
    ''' </summary>
    Public Shared Function CambiaPrefissoCampiDatatable(ByVal dtt As DataTable, ByVal strNomeOld As String, ByVal strNomeNew As String, ByVal strPrefOld As String, ByVal strPrefNew As String) As Boolean
        If dtt Is Nothing Then Throw New NTSException("Tabella '" & strNomeOld & "' non caricata: impossibile rinominarla in '" & strNomeNew & "'.")

        If strPrefOld.ToLower <> strPrefNew.ToLower Then
            For Each dtc As DataColumn In dtt.Columns
                If dtc.ColumnName.StartsWith(strPrefOld, StringComparison.OrdinalIgnoreCase) Then
                    Dim strNuovo As String = strPrefNew & dtc.ColumnName.Substring(strPrefOld.Length)
                    If dtt.Columns.Contains(strNuovo) Then
                        Throw New NTSException("Tabella '" & strNomeOld & "': la colonna '" & dtc.ColumnName & "' non può diventare '" & strNuovo & "', nome già presente.")
                    End If
                    dtc.ColumnName = strNuovo
                End If
            Next
        End If

        dtt.TableName = strNomeNew
        Return True
    End Function

    ''' <summary>
    ''' Check of a proposed cell value before it is stored: text within the column's MaxLength,
    ''' numbers readable (current culture) and within the range of the column type, dates
    ''' readable. On failure strErrore gets the message and the result is False.
    ''' </summary>
    Public Shared Function CheckCellaShort(ByVal e As DataColumnChangeEventArgs, ByRef strErrore As String) As Boolean
        Dim oValore As Object = e.ProposedValue
        Dim dtc As DataColumn = e.Column
        Dim oCultura As CultureInfo = CultureInfo.CurrentCulture
        strErrore = ""

        If oValore Is Nothing OrElse TypeOf oValore Is DBNull OrElse dtc Is Nothing Then Return True
        If dtc.Table IsNot Nothing Then oCultura = dtc.Table.Locale

        Dim tipo As Type = dtc.DataType
        If tipo Is GetType(String) Then
            If dtc.MaxLength > 0 AndAlso oValore.ToString.Length > dtc.MaxLength Then
                strErrore = "Il valore '" & oValore.ToString & "' supera la lunghezza massima (" & dtc.MaxLength.ToString & " caratteri) del campo '" & dtc.ColumnName & "'."
                Return False
            End If

        ElseIf tipo Is GetType(Date) Then
            If TypeOf oValore Is Date Then Return True
            Dim dtTmp As Date
            If Not Date.TryParse(oValore.ToString, oCultura, DateTimeStyles.None, dtTmp) Then
                strErrore = "Il valore '" & oValore.ToString & "' non è una data valida per il campo '" & dtc.ColumnName & "'."
                Return False
            End If

        ElseIf tipo Is GetType(Byte) OrElse tipo Is GetType(Short) OrElse tipo Is GetType(Integer) OrElse tipo Is GetType(Long) OrElse
               tipo Is GetType(Decimal) OrElse tipo Is GetType(Double) OrElse tipo Is GetType(Single) Then
            Dim dNum As Decimal
            If TypeOf oValore Is String Then
                If Not Decimal.TryParse(DirectCast(oValore, String), NumberStyles.Number, oCultura, dNum) Then
                    strErrore = "Il valore '" & oValore.ToString & "' non è un numero valido per il campo '" & dtc.ColumnName & "'."
                    Return False
                End If
            Else
                Try
                    dNum = Convert.ToDecimal(oValore, oCultura)
                Catch
                    If tipo Is GetType(Double) OrElse tipo Is GetType(Single) Then Return True
                    strErrore = "Il valore '" & oValore.ToString & "' non è un numero valido per il campo '" & dtc.ColumnName & "'."
                    Return False
                End Try
            End If

            Dim dMin As Decimal = Decimal.MinValue
            Dim dMax As Decimal = Decimal.MaxValue
            If tipo Is GetType(Byte) Then
                dMin = Byte.MinValue : dMax = Byte.MaxValue
            ElseIf tipo Is GetType(Short) Then
                dMin = Short.MinValue : dMax = Short.MaxValue
            ElseIf tipo Is GetType(Integer) Then
                dMin = Integer.MinValue : dMax = Integer.MaxValue
            ElseIf tipo Is GetType(Long) Then
                dMin = Long.MinValue : dMax = Long.MaxValue
            End If
            If dNum < dMin OrElse dNum > dMax Then
                strErrore = "Il valore '" & oValore.ToString & "' è fuori dai limiti (" & dMin.ToString(oCultura) & " - " & dMax.ToString(oCultura) & ") del campo '" & dtc.ColumnName & "'."
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Whether a proposed cell value equals the current one (both as text, exact comparison): the
    ''' column-change handlers skip an unchanged value.
    ''' </summary>
    Public Shared Function ValoriUguali(ByVal strValore1 As String, ByVal strValore2 As String) As Boolean
        Return String.Equals(If(strValore1, ""), If(strValore2, ""), StringComparison.Ordinal)
    End Function
#End Region

End Class
