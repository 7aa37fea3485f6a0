''' <summary>
''' Common services that the host hands to each entity as oCleComm: commercial conditions, units of
''' measure, accounting registrations, picking files and alerts.
''' </summary>
Public Class CLELBMENU

    Public oApp As CLE__APP
    ''' <summary>The data layer that these services read and write through.</summary>
    Public ocldBase As New CLD__BASE

    Public Sub New(ByVal App As CLE__APP)
        oApp = App
        ocldBase.Init(oApp)
    End Sub

    ''' <summary>The totals of a document header as computed before it is saved.</summary>
    Public Class OutTestata
    End Class

#Region " Condizioni commerciali e unità di misura "
    Public Overridable Function CercaCondCommerciali(ByRef oCondComm As NTSCondCommerciali) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmDa As String, _
                                           ByVal dQuant As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, _
                                           ByVal dMisura3 As Decimal, ByVal strUmA As String, ByRef dQuantOut As Decimal, _
                                           ByRef strErrore As String, Optional ByVal nDecimali As Integer = 0, _
                                           Optional ByVal strPar1 As String = ".", Optional ByVal strPar2 As String = ".", Optional ByVal dPar3 As Decimal = -1, _
                                           Optional ByVal strPar4 As String = ".", Optional ByVal dPar5 As Decimal = -1, Optional ByVal strPar6 As String = ".", _
                                           Optional ByVal strPar7 As String = ".") As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function TrovaEsistDaXpro(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, _
                                                ByVal nMagaz2 As Integer, ByVal nLotto As Integer, ByVal nFase As Integer, _
                                                ByVal strUbicaz As String, ByVal dPar1 As Decimal, ByVal dPar2 As Decimal, _
                                                ByRef dDisponib As Decimal) As Decimal
        Throw New NotImplementedException()
    End Function

    Public Overridable Function IsTerzista(ByVal strDitta As String, ByVal nMagaz As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Blocchi, registrazioni contabili "
    Public Overridable Sub AccconfGetBlocchi(ByVal strDitta As String, ByVal strTipork As String, ByRef dttAccconf As DataTable)
        Throw New NotImplementedException()
    End Sub

    Public Overridable Function GPVDiscCheckSerieAbilitata(ByVal strDitta As String, ByVal strSerie As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function TestPreCancellaRegistrazione(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                            ByVal strTipo As String, ByVal bSilent As Boolean, ByVal strMsg As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function TestPreCancellaRegistrazioneEx(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                              ByVal strTipo As String, ByVal bSilent As Boolean, ByRef strMsg As String, _
                                                              ByRef dttScad As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CancellaRegistrazione(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                     ByVal strTipo As String) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Picking e alert "
    Public Overridable Function GetPikDir() As String
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetAscServDir() As String
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CreaPicking(ByVal strProg As String, ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                           ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lIdPick As Integer, _
                                           ByVal bPar1 As Boolean, ByVal bPar2 As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CreaDynasetAlert() As DataTable
        Throw New NotImplementedException()
    End Function

    Public Overridable Function Verifica_Genera_Alert(ByVal nTipo As Integer, ByVal strDitta As String, ByVal strProg As String, _
                                                     ByVal nEvento As Integer, ByVal nPar As Integer, ByVal dttAlert As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

End Class
