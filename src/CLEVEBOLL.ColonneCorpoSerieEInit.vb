' Handles body-row column events and start-up for CLEVEBOLL. Three before-update handlers pass the
' proposed series value through TestSerieMaxLen. One after-update handler recomputes ec_valstat
' from ec_valore and ec_percvst. Read-only properties expose the Moduli*_P fields. Init sets the
' program and DAL names, runs the base Init, then casts and initialises oCldBoll.
Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    'BsCorpo Events
#Region " BEFORECOLUPDATE BsCorpo "
    Public Overridable Function BeforeColUpdate_CORPO_ec_acserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strErrore As String = ""

        Try
            ' TestSerieMaxLen returns a string, and the proposed value is replaced only when that
            ' string differs from the input.
            strErrore = TestSerieMaxLen(NTSCStr(e.ProposedValue), True)
            If Not (strErrore = NTSCStr(e.ProposedValue)) Then
                e.ProposedValue = strErrore
            End If
            BeforeColUpdate_CORPO_ec_acserie = True

        Catch Err As Exception
            ' When GestErrorCallThrow is false, the error is raised as a remote event instead. The
            ' function then returns False, because its return value was never set to True.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_CORPO_ec_ccserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strErrore As String = ""

        Try
            ' Same handling as ec_acserie, applied to ec_ccserie.
            strErrore = TestSerieMaxLen(NTSCStr(e.ProposedValue), True)
            If Not (strErrore = NTSCStr(e.ProposedValue)) Then
                e.ProposedValue = strErrore
            End If
            BeforeColUpdate_CORPO_ec_ccserie = True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_CORPO_ec_cvserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strErrore As String = ""

        Try
            ' Same handling as ec_acserie, applied to ec_cvserie.
            strErrore = TestSerieMaxLen(NTSCStr(e.ProposedValue), True)
            If Not (strErrore = NTSCStr(e.ProposedValue)) Then
                e.ProposedValue = strErrore
            End If
            BeforeColUpdate_CORPO_ec_cvserie = True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

#End Region

#Region " AFTERCOLUPDATE BsCorpo "
    Public Overridable Function AfterColUpdate_CORPO_ec_percvst(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' The product is converted with NTSCInt and then integer-divided by 100, so any
            ' fraction is dropped. For example, ec_valore 250 and ec_percvst 15 give 3750, and
            ' 3750 \ 100 = 37, not 37.5.
            e.Row("ec_valstat") = NTSCInt(NTSCDec(e.Row("ec_valore")) * NTSCDec(e.Row("ec_percvst"))) \ 100

            Return True

        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

#End Region

    ''' <summary>
    ''' These read-only properties return the Moduli*_P fields unchanged and have no setters.
    ''' </summary>
    Public ReadOnly Property Moduli() As Integer

        Get
            Return Moduli_P

        End Get

    End Property

    Public ReadOnly Property ModuliExt() As Integer

        Get
            Return ModuliExt_P

        End Get

    End Property

    Public ReadOnly Property ModuliSup() As Integer

        Get
            Return ModuliSup_P

        End Get

    End Property

    Public ReadOnly Property ModuliSupExt() As Integer

        Get
            Return ModuliSupExt_P

        End Get

    End Property

    Public ReadOnly Property ModuliPtn() As Integer

        Get
            Return ModuliPtn_P

        End Get

    End Property

    Public ReadOnly Property ModuliPtnExt() As Integer

        Get
            Return ModuliPtnExt_P

        End Get

    End Property

#Region " Init "
    Public Overrides Function Init( _
                                ByRef App As CLE__APP, _
                                ByRef oScriptEngine As INT__SCRIPT, _
                                ByRef oCleLbmenu As Object, _
                                ByVal strTabella As String, _
                                ByVal bRemoting As Boolean, _
                                ByVal strRemoteServer As String, _
                                ByVal strRemotePort As String) As Boolean


        strProgName = "BNVEBOLL"
        ' strNomeDal is replaced only while it still holds "BD__BASE", so any other value set
        ' earlier is kept. The change happens before MyBase.Init, so the base Init sees the new
        ' name.
        If strNomeDal = "BD__BASE" Then
            strNomeDal = "BDVEBOLL"
        End If

        Call MyBase.Init(App, oScriptEngine, oCleLbmenu, strTabella, bRemoting, strRemoteServer, strRemotePort)


        ' CType throws if ocldBase is not a CLDVEBOLL. Init has no Try block, so that exception
        ' reaches the caller.
        oCldBoll = CType(ocldBase, CLDVEBOLL)

        oCldBoll.Init(oApp)

        BORDINI = False

        Call VerificaUsoSettaCondCommerciali()

        ' Returns True whatever MyBase.Init returned, because Call discards that result.
        Return True
    End Function
#End Region

End Class
