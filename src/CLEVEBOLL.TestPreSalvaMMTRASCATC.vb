' Checks the linked unload rows of a production document before it is saved, and returns True only
' when every check passes. For each row in dttECIMP with a nonzero xxo_codtagl, the row quantity
' must equal the sum of the 24 quantity columns in the dttECIMPTC row with the same ec_riga. The
' first mismatch raises a message and stops the save. Zero quantities lead to one yes/no prompt.
' When BORDINI is set, a blank size among the unload rows of a dttEC row also blocks the save.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLU_STRINGSTATEMENT
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLE__CL_MEMO
Imports SytaVan.CLE__LEGAMI
Imports SytaVan.CLSPARAM
Imports SytaVan.CLE__CLI
Imports SytaVan.CLE__DATA
Imports SytaVan.CLE__APP
Imports SytaVan.CLSUTIL

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' TRASCATENAMENTO DEI VALORI PRESENTI NEGLI SCARICHI COLLEGATI SULLA DOCUMENTAZIONE DI ORIGINE
    Public Overridable Function TestPreSalvaTestmag_CheckMMTRASCATC() As Boolean

        ' Set when any checked row has a zero quantity. The prompt waits until every sum check has
        ' passed, so the user is asked at most once.
        Dim bExtWhere As Boolean
        Dim dr() As DataRow = Nothing
        Dim drECTC() As DataRow = Nothing
        Dim ev As NTSEventArgs = Nothing
        Dim Ind As Integer = 0

        bExtWhere = False

        Try
            '-----------------------------------------------------------------------------------------------
            ' Verifiche eventuale quantità pari a zero negli scarichi collegati
            '-----------------------------------------------------------------------------------------------

            dr = dttECIMP.Select("xxo_codtagl <> 0")

            ' Worked case: ec_quant 10 with ec_quant01 = 4, ec_quant02 = 6 and the rest 0 gives 10
            ' = 10, so the row passes. If ec_quant02 were 5, then 9 <> 10 and the function returns
            ' False.
            For Ind = 0 To dr.Length - 1

                ' A zero-quantity row is still sum-checked afterwards, so its detail quantities
                ' must also total zero.
                If NTSCDec(dr(Ind).Item("ec_quant")) = 0 Then bExtWhere = True

                ' Only the first detail row found is used. If none matches ec_riga, the sum check
                ' is skipped for this row.
                drECTC = dttECIMPTC.Select("ec_riga = " & NTSCInt(dr(Ind).Item("ec_riga")).ToString)

                If drECTC.Length > 0 Then
                    If (NTSCDec(dr(Ind).Item("ec_quant"))) <> (NTSCDec(drECTC(0).Item("ec_quant01")) + NTSCDec(drECTC(0).Item("ec_quant02")) + NTSCDec(drECTC(0).Item("ec_quant03")) + NTSCDec(drECTC(0).Item("ec_quant04")) + NTSCDec(drECTC(0).Item("ec_quant05")) + NTSCDec(drECTC(0).Item("ec_quant06")) + NTSCDec(drECTC(0).Item("ec_quant07")) + NTSCDec(drECTC(0).Item("ec_quant08")) + NTSCDec(drECTC(0).Item("ec_quant09")) + NTSCDec(drECTC(0).Item("ec_quant10")) + NTSCDec(drECTC(0).Item("ec_quant11")) + NTSCDec(drECTC(0).Item("ec_quant12")) + NTSCDec(drECTC(0).Item("ec_quant13")) + NTSCDec(drECTC(0).Item("ec_quant14")) + NTSCDec(drECTC(0).Item("ec_quant15")) + NTSCDec(drECTC(0).Item("ec_quant16")) + NTSCDec(drECTC(0).Item("ec_quant17")) + NTSCDec(drECTC(0).Item("ec_quant18")) + NTSCDec(drECTC(0).Item("ec_quant19")) + NTSCDec(drECTC(0).Item("ec_quant20")) + NTSCDec(drECTC(0).Item("ec_quant21")) + NTSCDec(drECTC(0).Item("ec_quant22")) + NTSCDec(drECTC(0).Item("ec_quant23")) + NTSCDec(drECTC(0).Item("ec_quant24"))) Then
                        'Event Log (Comunico l'errore)
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128528299762180000, "L'articolo |'" & dr(Ind).Item("ec_codart").ToString & "'|, riga |'" & dr(Ind).Item("ec_riga").ToString & "'| negli 'Scarichi collegati', possiede una quantità di riga diversa dalla sommatoria presente nel Dettaglio quantità - Taglie e colori-." & vbCrLf & "Intervenire su tali valori prima di salvare il documento di produzione."))) : Return False
                    End If
                End If

            Next Ind

            ' Se bExtWhere esistono righe con quantità pari a zero (se serve)

            If bExtWhere Then
                ' chiedo se continuare
                ev = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128528302186490000, "Esistono righe con quantità pari a zero negli Scarichi collegati." & vbCrLf & "Proseguire ugualmente con il salvataggio del documento di produzione?"))
                ' The listener fills RetValue. Only "NO" aborts the save; any other reply goes on
                ' to the next checks.
                ThrowRemoteEvent(ev)

                If ev.RetValue = "NO" Then Return False
            End If

            '-----------------------------------------------------------------------------------------------
            ' Verifichi obbligatorietà taglia negli scarichi collegati (Bordini)
            '-----------------------------------------------------------------------------------------------

            If BORDINI Then
                ' Here the outer rows come from dttEC, and their ec_riga is looked up in dttECIMP.
                dr = dttEC.Select("xxo_codtagl <> 0")

                For Ind = 0 To dr.Length - 1

                    ' True when at least one unload row for this ec_riga has ec_tctaglia equal to
                    ' a single space.
                    If Not (dttECIMP.Select("ec_riga = " & NTSCInt(dr(Ind).Item("ec_riga")).ToString & " AND ec_tctaglia = ' '").Length = 0) Then
                        ' controllo se obbligatoria l'indicazione della taglia
                        'Event Log (Comunico l'errore)
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128528307575666000, "Attenzione!" & vbCrLf & "Negli 'Scarichi collegati' relativi all'articolo |'" & NTSCStr(dr(Ind).Item("ec_codart")) & "'| (riga |'" & NTSCInt(dr(Ind).Item("ec_riga")).ToString & "'|)" & vbCrLf & "esistono righe nelle quali non è stata indicata una taglia valida."))) : Return False
                    End If

                Next Ind

            End If

            ' Reached only when no check returned early. Assigning to the function name sets the
            ' return value.
            TestPreSalvaTestmag_CheckMMTRASCATC = True


        Catch Ex As Exception

            ' When GestErrorCallThrow is true the error is rethrown wrapped. Otherwise it is
            ' reported as an event and the function returns the Boolean default, False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

End Class
