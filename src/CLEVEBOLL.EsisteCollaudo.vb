' Asks the data layer whether a collaudo exists for one row of the current document, keyed by the
' current company plus the header's type, year, series and number.
Option Strict Off
Option Explicit On

Imports System.Resources
Imports Microsoft.VisualBasic
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_RTF
Imports SytaVan.CLDOCUMENTO
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLE__APP
Imports SytaVan.STRINGHE
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU
    '--------------------------------------------------------------------------------

#If TargetDB <> "ORACLE" Then
    '--------------------------------------------------------------------------------
    ' Richiesta per Verificare se Esiste un Collaudo
    Public Overridable Function EsisteCollaudo(ByVal lRiga As Integer) As Boolean
        Try
            ' The key comes from the first row of dttET, so the header must be loaded with at
            ' least one row first; otherwise the handler below takes over.
            EsisteCollaudo = oCldBoll.EsisteCollaudo(strDittaCorrente, NTSCStr(dttET.Rows(0)("et_tipork")), NTSCInt(dttET.Rows(0)("et_anno")), NTSCStr(dttET.Rows(0)("et_serie")), NTSCInt(dttET.Rows(0)("et_numdoc")), lRiga)

        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the formatted error is either rethrown to the
            ' caller or raised as a remote event, after which the function returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                EsisteCollaudo = False
            End If
        End Try
    End Function

#End If
End Class
