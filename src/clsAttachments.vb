' Keeps the file paths attached to one export and writes them to the CRAttachments table. Add
' accepts only paths that exist when it is called. Save replaces all stored rows for the export
' with the current list. CreateCommand binds values to "?" placeholders in order on the connection
' given at construction.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_CrystalTools
Imports IXVINOR_ClassLib.SBO_Organization

Public Class clsAttachments
    Public ReadOnly lAttachments As New List(Of String)
    Public ExportCode As String = ""
    Private cnADO As ADODB.Connection

    Public Sub New(ByVal pExportCode As String, ByVal pCn As ADODB.Connection)
        ExportCode = pExportCode
        cnADO = pCn
    End Sub

    Public Sub Add(ByVal pFilePath As String)
        ' The file must exist at the moment of adding; it is not checked again later, and the same
        ' path can be added twice.
        If IO.File.Exists(pFilePath) Then
            lAttachments.Add(pFilePath)
        End If
    End Sub

    Public Sub Remove(ByVal pFilePath As String)
        ' List.Remove drops only the first matching entry.
        lAttachments.Remove(pFilePath)
    End Sub

    Public Sub Clear()
        lAttachments.Clear()
    End Sub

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
                Dim sFilePath As String
                ' Old rows are deleted before the list is inserted, so an attachment removed from
                ' the list disappears from the table on the next Save. One transaction keeps the old
                ' rows when an insert fails.
                sSQL = "DELETE FROM ""CRAttachments"" WHERE ""CRExportCode"" = (SELECT ""Code"" FROM ""CRExports"" WHERE ""Code"" = ?)"
                cnADO.BeginTrans()
                Try
                    oRs.Open(CreateCommand(sSQL, ExportCode))
                    For Each sFilePath In lAttachments
                        oRs.Open(CreateCommand("INSERT INTO ""CRAttachments""(""CRExportCode"", ""FilePath"") VALUES(?, ?)", ExportCode, sFilePath))
                    Next
                    cnADO.CommitTrans()
                Catch
                    cnADO.RollbackTrans()
                    Throw
                End Try
            Else
                Throw New Exception("Le code de l'export est vide !")
            End If
        Catch ex As Exception
            ' Failures, including an empty export code, are reported in a message box and are not
            ' rethrown.
            MsgBox("SaveAttachments : " + ex.Message)
        End Try
    End Sub

    Public Sub Load()
        Dim oRs As New ADODB.Recordset
        Try
            ' Clearing first lets Load run again without keeping entries of an earlier load.
            Clear()
            oRs.Open(CreateCommand("SELECT * FROM ""CRAttachments"" WHERE ""CRExportCode"" = ?", ExportCode))
            Do While Not oRs.EOF
                ' Stored paths are loaded as they are, without the existence check of Add.
                lAttachments.Add(oRs.Fields.Item("FilePath").Value.ToString)
                oRs.MoveNext()
            Loop
            oRs.Close()
        Catch ex As Exception
            Throw New Exception("LoadAttachments : " + ex.Message)
        End Try
    End Sub

End Class
