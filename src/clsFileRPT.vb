' Represents one row of CRFiles, identified by Code, with its path kept in the Name column and its
' owning TaskCode. Load fills Path and TaskCode from that row. Save inserts or updates the row and
' returns its code, and Remove deletes it. Execute loads and runs each export of the file that no
' sequence references. It passes on the connection and execution mode given at construction to
' each export it creates.
Imports IXVINOR_ClassLib.Objets


Public Class clsFileRPT
    Public ReadOnly Code As String
    Public Path As String
    Public TaskCode As String

    Private cnADO As ADODB.Connection
    ''' <summary>
    ''' Decides in Execute whether a failing export stops the run or is skipped.
    ''' </summary>
    Private ExecMode As enExecMode

    Public Sub New(ByVal pCode As String, ByRef pCn As ADODB.Connection, ByVal pExecMode As enExecMode)
        Code = pCode
        cnADO = pCn
        ExecMode = pExecMode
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

    Public Function Save() As Integer
        Try
            Dim oRs As New ADODB.Recordset
            Dim sSQL, sSQL_GetRPTCode As String

            sSQL = ""
            sSQL_GetRPTCode = ""
            ' An empty Path writes nothing, and the function then returns the Integer default 0.
            ' It also returns 0 after an error has been shown.
            If Path <> "" Then
                If Code = "" Then
                    sSQL = "INSERT INTO ""CRFiles""(""TaskCode"", ""Name"") "
                    sSQL = sSQL + "VALUES(?, ?)"
                    ' For a new row, the code is read back after the insert as the last value of
                    ' the CRFiles sequence taken in this session.
                    sSQL_GetRPTCode = "SELECT currval(pg_get_serial_sequence('""CRFiles""', 'Code')) AS ""NewCode"""
                    oRs.Open(CreateCommand(sSQL, TaskCode, Path))
                Else
                    sSQL = "UPDATE ""CRFiles"" SET ""Name"" = ? WHERE ""Code"" = ?"
                    oRs.Open(CreateCommand(sSQL, Path, Code))
                End If

                If Code = "" Then
                    oRs.Open(CreateCommand(sSQL_GetRPTCode))
                    Dim iNewCode As Integer = CInt(oRs.Fields.Item("NewCode").Value)
                    oRs.Close()
                    Return iNewCode
                Else
                    ' An existing row keeps its code, converted to Integer, so Code must hold a
                    ' number.
                    Return CInt(Code)
                End If
            End If
        Catch ex As Exception
            MsgBox("SaveFileRPT : " + ex.Message)
        End Try
    End Function

    Public Sub Remove()
        Dim oRs As New ADODB.Recordset
        Dim sSQL As String
        Try
            ' Without a code nothing is deleted. The message is shown to the user rather than
            ' thrown.
            If Code <> "" Then
                sSQL = "DELETE FROM ""CRFiles"" WHERE ""Code"" = ?"
                oRs.Open(CreateCommand(sSQL, Code))
            Else
                Throw New Exception("Le code du fichier RPT est vide !")
            End If
        Catch ex As Exception
            MsgBox("RemoveFileRPT : " + ex.Message)
        End Try
    End Sub

    Public Sub Load()
        Dim oRs As New ADODB.Recordset
        Dim sSQL As String
        Try
            ' An empty Code leaves Path and TaskCode unchanged without error. A missing row
            ' throws, and every failure reaches the caller prefixed with "LoadFileRPT".
            If Code <> "" Then
                sSQL = "SELECT * FROM ""CRFiles"" WHERE ""Code"" = ?"
                oRs.Open(CreateCommand(sSQL, Code))
                If oRs.EOF Then
                    oRs.Close()
                    Throw New Exception("La fichier RPT n'est pas dans la base de données !")
                Else
                    Path = oRs.Fields.Item("Name").Value.ToString
                    TaskCode = oRs.Fields.Item("TaskCode").Value.ToString

                    oRs.Close()
                End If
            End If
        Catch ex As Exception
            Throw New Exception("LoadFileRPT : " + ex.Message)
        End Try
    End Sub

    Public Sub Execute()
        Dim oRs As New ADODB.Recordset
        Dim oExport As clsExport

        Try
            If Code <> "" Then
                ' Exports whose code appears in Sequences are left out, so only exports not tied
                ' to a sequence run here.
                oRs.Open(CreateCommand("SELECT ""Code"" FROM ""CRExports"" WHERE ""CRFileCode"" = ? AND ""Code"" NOT IN " +
                         "(SELECT DISTINCT ""CRExportCode"" FROM ""Sequences"" WHERE ""CRExportCode"" IS NOT NULL)", Code))
                Do While Not oRs.EOF
                    oExport = New clsExport(oRs.Fields.Item("Code").Value.ToString, cnADO, ExecMode)
                    Try
                        oExport.Load()
                        oExport.Execute()
                    Catch ex As Exception
                        ' In manual mode the first failing export ends the loop and its error goes
                        ' up. In any other mode the failure is ignored and the next export runs.
                        If ExecMode = enExecMode.exManual Then
                            Throw
                        End If
                    End Try
                    oRs.MoveNext()
                Loop
                oRs.Close()
            Else
                Throw New Exception("Vous ne pouvez pas exécuter ce fichier car il n'est pas enregistré dans la base de données.")
            End If
            If Runtime.InteropServices.Marshal.IsComObject(oRs) Then Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            oRs = Nothing
        Catch ex As Exception
            If Runtime.InteropServices.Marshal.IsComObject(oRs) Then Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            oRs = Nothing
            ' The stack trace is appended to the message because the new exception does not keep
            ' the caught one as its inner exception.
            Throw New Exception("ExecuteFile : " + ex.Message + vbNewLine + ex.StackTrace)
        End Try
    End Sub

End Class
