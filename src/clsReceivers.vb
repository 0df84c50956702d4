' Keeps the recipients of one export in memory, keyed by SAP user name or e-mail address, and
' syncs them with the CRUsers table. The two notification flags of each recipient are packed into
' one string value. Load clears the set and re-adds every CRUsers row for the export. Save deletes
' those rows and inserts one row per key. All SQL goes through CreateCommand, which uses the
' connection given at construction.
Public Class clsReceivers
    Public ReadOnly htEmailsValues As New Hashtable
    Public ExportCode As String = ""
    Private cnADO As ADODB.Connection

    Public Sub New(ByVal pExportCode As String, ByVal pCn As ADODB.Connection)
        ExportCode = pExportCode
        cnADO = pCn
    End Sub

    Public Sub Add(ByVal pKey As String, ByVal pNotifSAP As Boolean, ByVal pNotifEmail As Boolean)

        ' Both flags are packed as "SAP\Email", each "1" or "0"; e.g. Add("jdoe", True, False)
        ' stores "1\0". Hashtable.Add throws if the key already exists.
        htEmailsValues.Add(pKey, IIf(pNotifSAP, "1", "0") + "\" + IIf(pNotifEmail, "1", "0"))

    End Sub

    Public Sub Remove(ByVal pKey As String)
        htEmailsValues.Remove(pKey)
    End Sub

    Public Sub Clear()
        htEmailsValues.Clear()
    End Sub

    Public Function GetNotifSAP(ByVal pKey As String) As String
        ' Splits the packed value on the backslash, so for "1\0" element 0 is "1" and element 1 is
        ' "0". An absent key yields Nothing and the call fails.
        Return htEmailsValues.Item(pKey).split("\")(0)
    End Function

    Public Function GetNotifEmail(ByVal pKey As String) As String
        Return htEmailsValues.Item(pKey).split("\")(1)
    End Function

    ''' <summary>
    ''' Binds each value, in order, to the next "?" placeholder. Nothing becomes an empty string,
    ''' and the size is the value's length but at least 1, so "abc" gets 3 and "" gets 1.
    ''' </summary>
    Private Function CreateCommand(ByVal pSQL As String, ByVal ParamArray pValues() As String) As ADODB.Command
        Dim oCmd As New ADODB.Command
        oCmd.ActiveConnection = cnADO
        oCmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        oCmd.CommandText = pSQL
        For Each sValue As String In pValues
            sValue = If(sValue, "")
            oCmd.Parameters.Append(oCmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(sValue.Length, 1), sValue))
        Next
        Return oCmd
    End Function

    Friend Sub Save()
        Try
            If ExportCode <> "" Then
                Dim oRs As New ADODB.Recordset
                Dim sSQL As String
                ' Deleting first and then inserting every key makes the table mirror the in-memory
                ' set. If no CRExports row has this code, the subquery gives no value and nothing
                ' is deleted. One transaction keeps the old rows when an insert fails.
                sSQL = "DELETE FROM ""CRUsers"" WHERE ""CRExportCode"" = (SELECT ""Code"" FROM ""CRExports"" WHERE ""Code"" = ?)"
                cnADO.BeginTrans()
                Try
                    oRs.Open(CreateCommand(sSQL, ExportCode))
                    For Each sKey As String In htEmailsValues.Keys
                        ' A key containing "@" is written to E_Mail; any other key is written to
                        ' UserSAP.
                        oRs.Open(CreateCommand("INSERT INTO ""CRUsers""(""CRExportCode"", " + IIf(sKey.Contains("@"), """E_Mail""", """UserSAP""") + ", ""NotifSAP"", ""NotifE_Mail"") VALUES(?, ?, ?, ?)", _
                                               ExportCode, sKey, GetNotifSAP(sKey), GetNotifEmail(sKey)))
                    Next sKey
                    cnADO.CommitTrans()
                Catch
                    cnADO.RollbackTrans()
                    Throw
                End Try
            Else
                Throw New Exception("Le code de l'export est vide !")
            End If
        Catch ex As Exception
            ' Failures, including an empty export code, are shown to the user and are not passed
            ' to the caller.
            MsgBox("SaveParamsRPT : " + ex.Message)
        End Try
    End Sub

    Public Sub Load()
        Dim oRs As New ADODB.Recordset
        Dim sSQL, sRes As String
        Try
            ' Clearing first lets Load run again without duplicate-key failures in Add.
            Clear()
            sSQL = "SELECT * FROM ""CRUsers"" WHERE ""CRExportCode"" = ?"
            oRs.Open(CreateCommand(sSQL, ExportCode))
            sRes = ""
            Do While Not oRs.EOF
                ' UserSAP wins over E_Mail when both are filled. A DBNull field reads as an empty
                ' string here.
                sRes = oRs.Fields.Item("UserSAP").Value.ToString
                If sRes = "" Then
                    sRes = oRs.Fields.Item("E_Mail").Value.ToString
                    If sRes = "" Then
                        Throw New Exception("Destinataire bidon avec le code '" + oRs.Fields.Item("Code").Value.ToString + "'")
                    End If
                End If
                Add(sRes, CBool(oRs.Fields.Item("NotifSAP").Value), CBool(oRs.Fields.Item("NotifE_Mail").Value))
                oRs.MoveNext()
            Loop
            oRs.Close()
        Catch ex As Exception
            If oRs.State = ADODB.ObjectStateEnum.adStateOpen Then oRs.Close()
            ' Every failure, including a row with neither field filled, reaches the caller
            ' prefixed with "LoadReceivers".
            Throw New Exception("LoadReceivers : " + ex.Message)
        End Try
    End Sub

End Class
