Imports ADODB
Imports IXVINOR_ClassLib.Objets
Imports B1_CrystalBox_Viewer
Imports SAPbobsCOM

Partial Public Class clsExport
    ''' <summary>
    ''' Enum values are the integers written to and read back from the FileType column, so
    ''' renumbering them changes how stored exports load.
    ''' </summary>
    Public Enum enExportFormat
        PDF = 1
        Word = 2
        Excel = 3
        RTF = 4
        HTML = 5
    End Enum
    ''' <summary>
    ''' Stored as an integer in the CnxType column, and Load casts the column value straight
    ''' back to this enum.
    ''' </summary>
    Public Enum enCnxType
        Primary = 1
        RemoteReading = 2
    End Enum

    ''' <summary>
    ''' Plural form of the alias warning: every "l'export" in strMessageAlias becomes "les
    ''' exports", for a message that covers several exports at once.
    ''' </summary>
    Public Shared ReadOnly Property strMessageAliasGlobal As String
        Get
            Return strMessageAlias.Replace("l'export", "les exports")
        End Get
    End Property
    ''' <summary>
    ''' Shown by Save when CheckAliasExport rewrote at least one alias. Being a Const it is
    ''' static, so the reflection scan in CheckAliasExport never touches it.
    ''' </summary>
    Public Const strMessageAlias As String = _
        "Les alias du type $x ont été détectés et remplacés dans l'export car ils ne sont plus supportés dans B1-CrystalBox." & vbCrLf & vbCrLf & _
        "Ces alias sont maintenant du type $[x]." & vbCrLf & _
        "x peut maintenant être l'index (commençant par 0) ou le nom de la colonne des paramètres RPT (ou de la requête)." & vbCrLf & _
        "ex : $0 devient $[0] ou $[CardName] si la requête des paramètres RPT est équivalente à 'SELECT ""CardName"" FROM ""OCRD""'" & vbCrLf & vbCrLf & _
        "Merci de vérifier que la modification des alias a correctement été effectuée lors la sauvegarde de l'export."
        ''' <summary>
        ''' Database key of the export, and empty means not yet stored. It is ReadOnly, so after
        ''' InsertionExport it stays empty and the new key is only available through the value
        ''' Save returns.
        ''' </summary>
        Public ReadOnly Code As String
#Region "Field"
        ''' <summary>
        ''' Required by InsertionExport, which refuses to insert with an empty name.
        ''' </summary>
        Public Name As String = ""
        Public FileCode As String = ""
        ''' <summary>
        ''' Required for inserting, and written to the DB column with single quotes doubled.
        ''' </summary>
        Public CnxName As String = ""
        Public CnxType As enCnxType = enCnxType.Primary
        Public IfRow As Boolean = False
        ''' <summary>
        ''' The child collections (ParamsRPT, Receivers, Attachments) are created in New with
        ''' the same code and connection, rebuilt in Load, and saved after the header row in
        ''' both insert and update.
        ''' </summary>
        Public ParamsRPT As clsParamsRPT = Nothing
        Public ParamsRPTSQL As String = ""
        Public Receivers As clsReceivers = Nothing
        Public EmailSQL As String = ""
        Public Emailer As String = ""
        Public MailSubject As String = ""
        Public MailBody As String = ""
        Public MailBodyForceHTML As Boolean = False
        Public MailBodyEncodingHTML As Boolean = False
        ''' <summary>
        ''' ExportHTMLRefresh and ExportHTMLRefreshURL are only persisted when this is HTML; for
        ''' any other format both columns are written as NULL.
        ''' </summary>
        Public ExportFormatType As enExportFormat = enExportFormat.PDF
        Public ExportFilePath As String = ""
        Public ExportFileName As String = ""
        ''' <summary>
        ''' A value of 0 is stored as 60 when an HTML export is saved, so 60 is both the default
        ''' and the fallback.
        ''' </summary>
        Public ExportHTMLRefresh As Integer = 60
        Public ExportHTMLRefreshURL As String = ""
        Public Printer As String = ""
        Public NumOfPrint As Int32 = 0
        Public AttachmentsSQL As String = ""
        Public Attachments As clsAttachments = Nothing
        Public ScriptAfterSuccess As String = ""
        Public ScriptAfterError As String = ""
#End Region
        ''' <summary>
        ''' Shared with the child collections, which get the same connection in New and Load.
        ''' </summary>
        Private cnADO As ADODB.Connection
        Private ExecMode As IXVINOR_ClassLib.Objets.enExecMode

        ''' <summary>
        ''' pCn is kept and handed to the three child objects. Nothing is read here, so callers
        ''' call Load to fill the fields of an existing export.
        ''' </summary>
        Public Sub New(ByVal pCode As String, ByRef pCn As ADODB.Connection, ByRef pExecMode As IXVINOR_ClassLib.Objets.enExecMode)
            Code = pCode
            cnADO = pCn
            ParamsRPT = New clsParamsRPT(pCode, pCn)
            Receivers = New clsReceivers(pCode, pCn)
            Attachments = New clsAttachments(pCode, pCn)
            ExecMode = pExecMode
        End Sub
        ''' <summary>
        ''' Alias conversion runs first, so the rewritten strings are what gets written. Returns
        ''' the export key converted to Integer; on any handled error a message box is shown and
        ''' the function returns 0, the Integer default.
        ''' </summary>
        Public Function Save() As Integer
            Try
                Try
                    ' Rewrites $x aliases in place in the string fields before they are saved;
                    ' the warning only informs and saving continues.
                    If CheckAliasExport() Then
                        MsgBox(strMessageAlias, MsgBoxStyle.Exclamation, "Remplacement des alias $x")
                    End If
                Catch ex As Exception
                    ' Rethrown so the outer handler shows it and the save step is skipped.
                    Throw New Exception("Erreur lors de la vérification des alias dans l'export : " & ex.Message, ex)
                End Try
                Try
                    ' An empty Code picks insertion; any other value updates the row with that
                    ' key.
                    If Code = "" Then
                        Return InsertionExport()
                    Else : Return MajExport()
                    End If
                Catch ex As Exception
                    MsgBox("Erreur lors de la sauvegarde de l'export : " & ex.Message)
                End Try
            Catch ex As Exception
                MsgBox("SaveExport : " & ex.Message, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Builds one INSERT with a value for each of the 22 listed columns in the same order,
        ''' reads back the new key, then saves the child collections under that key. Errors are
        ''' shown in a message box and 0 is returned.
        ''' </summary>
        Private Function InsertionExport() As Integer
            Try
                If Name = "" Then
                    Throw New Exception("La nom de l'export doit être renseigné !")
                End If
                ' CnxName is checked before any SQL is built, and an empty value throws to the
                ' handler below.
                If CnxName <> "" Then
                    Dim strSQL As String
                    Dim rs As New ADODB.Recordset
                    strSQL = "INSERT INTO ""CRExports""(""CRFileCode"", ""Name"", ""ParamsSQL"", ""DB"", ""CnxType"", ""IfRow"", ""EmailsSQL"", ""EmailExpediteur"", ""MailSubject"", ""MailBody"", ""MailBodyForceHTML"", ""MailBodyEncodingHTML"", ""FileType"", ""PathSave"", ""NameSave"",""RefreshHTML"", ""RefreshHTML_URL"", ""PrinterName"", ""NumOfPrint"", ""AttachmentsSQL"", ""AfterScriptOnSuccess"", ""AfterScriptOnError"") "
                    ' The file reference comes from CRFiles through a subquery on FileCode.
                    ' FileCode is concatenated without quotes, so it has to be a numeric code.
                    strSQL &= "VALUES((SELECT ""Code"" FROM ""CRFiles"" WHERE ""Code""= " & FileCode & "),"
                    strSQL &= "'" & StrClean(Name) & "',"
                    strSQL &= "'" & StrClean(ParamsRPTSQL) & "', "
                    strSQL &= "'" & Replace(CnxName, "'", "''") & "', "
                    ' Enums and booleans are written as bare integers; for example, CnxType
                    ' RemoteReading gives 2 and IfRow True gives 1.
                    strSQL &= CType(CnxType, Integer).ToString & ", "
                    strSQL &= (IIf(IfRow, "1", "0") & ", ")
                    strSQL &= "'" & StrClean(EmailSQL) & "', "
                    strSQL &= "'" & StrClean(Emailer) & "', "
                    strSQL &= "'" & StrClean(MailSubject) & "', "
                    strSQL &= "'" & StrClean(MailBody) & "', "
                    strSQL &= (IIf(MailBodyForceHTML, "1", "0") & ", ")
                    strSQL &= (IIf(MailBodyEncodingHTML, "1", "0") & ", ")
                    strSQL &= (CType(ExportFormatType, Integer).ToString & ", ")
                    strSQL &= "'" & StrClean(ExportFilePath) & "', "
                    strSQL &= "'" & StrClean(ExportFileName) & "', "
                    ' For HTML with ExportHTMLRefresh = 0 and an empty URL this appends "60,
                    ' NULL, ". Other formats get "NULL, NULL, " so the value count still
                    ' matches the column list.
                    If ExportFormatType = enExportFormat.HTML Then
                        strSQL &= (IIf(ExportHTMLRefresh = 0, "60", ExportHTMLRefresh.ToString) & ", ")
                        strSQL &= (IIf(ExportHTMLRefreshURL = "", "NULL", "'" & Replace(ExportHTMLRefreshURL, "'", "''") & "'") & ", ")
                    Else : strSQL &= "NULL, NULL, "
                    End If
                    strSQL &= "'" & Replace(Printer, "'", "''") & "', "
                    strSQL &= NumOfPrint.ToString & ", "
                    strSQL &= "'" & StrClean(AttachmentsSQL) & "', "
                    strSQL &= "'" & StrClean(ScriptAfterSuccess) & "', "
                    strSQL &= "'" & StrClean(ScriptAfterError) & "')"
                    ' Cursor type 3 and lock type 3 are ADO's static cursor and optimistic
                    ' lock, the same pair used for every statement in clsExport.
                    rs.Open(strSQL, cnADO, 3, 3)

                    ' The new row's key is the last value of the CRExports sequence taken in
                    ' this session, so a row inserted meanwhile by another client is not read.
                    strSQL = "SELECT currval(pg_get_serial_sequence('""CRExports""', 'Code')) AS ""Code"""
                    rs.Open(strSQL, cnADO, 3, 3)
                    Dim strCode As String = rs.Fields.Item("Code").Value.ToString
                    rs.Close()

                    ' Each child object was built with the empty code of a new export, so it
                    ' must get the new key before Save, which refuses an empty ExportCode.
                    ParamsRPT.ExportCode = strCode
                    ParamsRPT.Save()

                    Receivers.ExportCode = strCode
                    Receivers.Save()

                    Attachments.ExportCode = strCode
                    Attachments.Save()

                    ' The string key is converted to the Integer return type implicitly.
                    Return strCode
                Else : Throw New Exception("La base de données doit être renseigné !")
                End If
            Catch ex As Exception
                MsgBox("insertionExport : " & ex.Message, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Rewrites every column of the row whose key is Code with the current field values,
        ''' then saves the child collections. These keep the code given at construction or in
        ''' Load.
        ''' </summary>
        Private Function MajExport() As Integer
            Try
                Dim rs As New ADODB.Recordset
                Dim strSQL As String
                strSQL = "UPDATE ""CRExports"" SET ""Name"" = '" & StrClean(Name) & "', "
                strSQL &= """ParamsSQL"" = '" & StrClean(ParamsRPTSQL) & "', "
                strSQL &= """DB"" = '" & Replace(CnxName, "'", "''") & "', "
                strSQL &= """CnxType"" = " & CType(CnxType, Integer).ToString & ", "
                strSQL &= ("""IfRow"" = " & IIf(IfRow, "1", "0") & ", ")
                strSQL &= """EmailsSQL"" = '" & StrClean(EmailSQL) & "', "
                strSQL &= """EmailExpediteur"" = '" & StrClean(Emailer) & "', "
                strSQL &= """MailSubject"" = '" & StrClean(MailSubject) & "', "
                strSQL &= """MailBody"" = '" & StrClean(MailBody) & "', "
                strSQL &= ("""MailBodyForceHTML"" = " & IIf(MailBodyForceHTML, "1", "0") & ", ")
                strSQL &= ("""MailBodyEncodingHTML"" = " & IIf(MailBodyEncodingHTML, "1", "0") & ", ")
                strSQL &= """FileType"" = " & CType(ExportFormatType, Integer).ToString & ", "
                strSQL &= """PathSave"" = '" & StrClean(ExportFilePath) & "', "
                strSQL &= """NameSave"" = '" & StrClean(ExportFileName) & "', "
                ' Same HTML rule as insertion: a refresh of 0 becomes 60, an empty URL becomes
                ' NULL, and non-HTML formats clear both columns.
                If ExportFormatType = enExportFormat.HTML Then
                    strSQL &= """RefreshHTML"" = " & IIf(ExportHTMLRefresh = 0, "60", ExportHTMLRefresh.ToString) & ", "
                    strSQL &= """RefreshHTML_URL"" = " & IIf(ExportHTMLRefreshURL = "", "NULL", "'" & Replace(ExportHTMLRefreshURL, "'", "''") & "'") & ", "
                Else : strSQL &= """RefreshHTML"" = NULL, ""RefreshHTML_URL"" = NULL, "
                End If
                strSQL &= """PrinterName"" = '" & Replace(Printer, "'", "''") & "', "
                strSQL &= """NumOfPrint"" = " & NumOfPrint.ToString & ", "
                strSQL &= """AttachmentsSQL"" = '" & StrClean(AttachmentsSQL) & "', "
                strSQL &= """AfterScriptOnSuccess"" = '" & StrClean(ScriptAfterSuccess) & "', "
                strSQL &= """AfterScriptOnError"" = '" & StrClean(ScriptAfterError) & "'"
                ' Code is concatenated without quotes, as a numeric key.
                strSQL &= " WHERE ""Code"" = " & Code & ""
                rs.Open(strSQL, cnADO, 3, 3)

                ParamsRPT.Save()

                Receivers.Save()

                Attachments.Save()

                Return Code
            Catch ex As Exception
                MsgBox("MajExport : " & ex.Message, MsgBoxStyle.Critical)
            End Try
        End Function
        ''' <summary>
        ''' Deletes the CRExports row for Code. An empty Code throws, and any error ends in a
        ''' message box instead of reaching the caller.
        ''' </summary>
        Public Sub Remove()
            Dim rs As New ADODB.Recordset
            Try
                If Code <> "" Then
                    Dim strSQL As String
                    strSQL = "DELETE FROM ""CRExports"" WHERE ""Code"" = " & Code
                    rs.Open(strSQL, cnADO, 3, 3)
                Else : Throw New Exception("Le code de la tâche est vide !")
                End If
            Catch ex As Exception
                MsgBox("RemoveExport : " & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Reads the row for Code and overwrites every field with its values, rebuilding the
        ''' child collections from the database. A missing row or any read error is rethrown
        ''' with the export code in the message.
        ''' </summary>
        Public Sub Load()
            Dim rs As New ADODB.Recordset
            Try
                Dim strSQL As String
                strSQL = "SELECT *, cast(""IfRow"" as integer) ""IfRowInt"" FROM ""CRExports"" WHERE ""Code"" = " & Code
                rs.Open(strSQL, cnADO, 3, 3)
                If Not rs.EOF Then
                    With rs.Fields
                        Name = .Item("Name").Value.ToString
                        FileCode = .Item("CRFileCode").Value.ToString
                        CnxName = .Item("DB").Value.ToString
                        CnxType = CType(.Item("CnxType").Value, enCnxType)
                        ' Boolean columns are compared with 0, so any non-zero value gives
                        ' True.
                        IfRow = .Item("IfRow").Value <> 0

                        ' Fresh child objects replace the ones from New, so entries added in
                        ' memory before Load are discarded.
                        ParamsRPT = New clsParamsRPT(Code, cnADO)
                        ParamsRPT.Load()
                        ParamsRPTSQL = .Item("ParamsSQL").Value.ToString

                        Receivers = New clsReceivers(Code, cnADO)
                        Receivers.Load()
                        EmailSQL = .Item("EmailsSQL").Value.ToString
                        Emailer = .Item("EmailExpediteur").Value.ToString

                        MailSubject = .Item("MailSubject").Value.ToString
                        MailBody = .Item("MailBody").Value.ToString
                        MailBodyForceHTML = .Item("MailBodyForceHTML").Value <> 0
                        MailBodyEncodingHTML = .Item("MailBodyEncodingHTML").Value <> 0
                        ' The integer column is assigned straight to the enum, and a number
                        ' outside 1-5 is kept as it is.
                        ExportFormatType = .Item("FileType").Value
                        ExportFilePath = .Item("PathSave").Value.ToString
                        ExportFileName = .Item("NameSave").Value.ToString
                        ' The refresh values are only read for HTML exports; otherwise the
                        ' fields keep their current values, which are 60 and "" on a new
                        ' instance.
                        If ExportFormatType = enExportFormat.HTML Then
                            ExportHTMLRefresh = .Item("RefreshHTML").Value
                            ExportHTMLRefreshURL = .Item("RefreshHTML_URL").Value.ToString
                        End If
                        Printer = .Item("PrinterName").Value.ToString
                        NumOfPrint = .Item("NumOfPrint").Value

                        Attachments = New clsAttachments(Code, cnADO)
                        Attachments.Load()
                        AttachmentsSQL = .Item("AttachmentsSQL").Value.ToString

                        ScriptAfterSuccess = .Item("AfterScriptOnSuccess").Value.ToString
                        ScriptAfterError = .Item("AfterScriptOnError").Value.ToString
                    End With
                    rs.Close()
                Else : rs.Close() : Throw New Exception("L'export n'existe pas dans la base de données !")
                End If
            Catch ex As Exception
                Throw New Exception("LoadExport n°" & Code & " : " & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Requires a stored export. When Name is not empty the fields are reloaded from the
        ''' database first, so unsaved edits to a named export are replaced by the stored values
        ''' before ExecuteExport runs.
        ''' </summary>
        Public Sub Execute()
            Dim strMessage As String = ""
            Dim strSQL As String = ""

            Try
                If Code <> "" Then
                    If Name <> "" Then Load()
                    ExecuteExport()
                Else : Throw New Exception("Vous ne pouvez pas exécuter cet export car il n'est pas enregistré dans la base de données.")
                End If

            Catch ex As Exception
                ' Every failure is logged with the export code and ExecMode, then rethrown
                ' with a prefix so the caller still sees it.
                AddLog(Code, strMessage, ex.Message, cnADO, ExecMode, strSQL)
                Throw New Exception("ExecuteExport : " & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Runs a follow-up SQL script through a DI API recordset of the given company; an
        ''' empty script runs nothing.
        ''' </summary>
        Private Sub ExportAfter(ByVal pScript As String, ByRef pComp As SAPbobsCOM.Company)
            Dim rs As SAPbobsCOM.Recordset = pComp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Try
                If pScript <> "" Then
                    rs.DoQuery(pScript)
                End If
            Catch ex As Exception
                ' The script text is included in the message so the failing statement can be
                ' identified.
                Throw New Exception("ERREUR sur ExportAfter : pScript = " & pScript & vbNewLine & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Remplace les alias du type $x par leur équivalent. Ex : $1 par $[1]. 
        ''' Retourne un booléen indiquant si au moins un alias a été remplacé.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CheckAliasExport() As Boolean
            Try
                Dim blnReturn As Boolean = False
                ' GetFields without binding flags returns only public fields, so private ones
                ' such as cnADO are never scanned. The type and static checks below then limit
                ' the scan to public instance String fields.
                Dim vObjectFields() As Reflection.FieldInfo = Me.GetType.GetFields
                For Each objField As Reflection.FieldInfo In vObjectFields
                    If objField.FieldType Is GetType(String) AndAlso Not objField.IsStatic Then
                        Dim strUserQuery As String = objField.GetValue(Me).ToString
                        If strUserQuery.Contains("$") Then
                            Dim intPositionAlias As Integer = strUserQuery.IndexOf("$", 0)
                            ' The upper bound requires a character after the $, so a trailing
                            ' $ ends the scan.
                            While intPositionAlias >= 0 AndAlso intPositionAlias < strUserQuery.Length - 1
                                If strUserQuery(intPositionAlias + 1).ToString <> "[" Then 'Si l'alias n'est pas déjà au format $[x]
                                    If IsNumeric(strUserQuery(intPositionAlias + 1).ToString) Then 'Si l'alias est du type $x
                                        Dim strIndex As String = Text.RegularExpressions.Regex.Match(strUserQuery.Substring(intPositionAlias + 1), "^[0-9]+").Value
                                        Dim strAlias As String = "$" & strIndex
                                        ' The alias takes all its digits, and every occurrence of
                                        ' it is rewritten at once; for example, "WHERE a = $0 AND
                                        ' b = $0" becomes "WHERE a = $[0] AND b = $[0]" in one
                                        ' step, while $01 or $12 is left to its own turn.
                                        strUserQuery = Text.RegularExpressions.Regex.Replace(strUserQuery, Text.RegularExpressions.Regex.Escape(strAlias) & "(?![0-9])", "$$[" & strIndex & "]")
                                        blnReturn = True
                                        ' The string length changed, so the scan restarts from
                                        ' the start. Aliases already converted are skipped by
                                        ' the "[" test, so the loop still ends.
                                        intPositionAlias = strUserQuery.IndexOf("$", 0) 'Reprise de la recherche depuis le début
                                        Continue While
                                    End If
                                End If
                                ' A $ followed by a non-digit, such as $a or $[CardName], is
                                ' left as it is and the search moves on to the next $.
                                intPositionAlias = strUserQuery.IndexOf("$", intPositionAlias + 1)
                            End While
                            ' The field is written back only when its text changed.
                            If objField.GetValue(Me).ToString <> strUserQuery Then
                                objField.SetValue(Me, strUserQuery)
                            End If
                        End If
                    End If
                Next
                ' True when at least one alias in any field was replaced.
                Return blnReturn
            Catch ex As Exception
                Throw New Exception("Erreur lors de la vérification des alias dans l'export : " & ex.Message, ex)
            End Try
        End Function
    End Class
''' <summary>
''' Holds an export's report parameters as name/value pairs and keeps them in CRParams under
''' ExportCode.
''' </summary>
Public Class clsParamsRPT
    ''' <summary>
    ''' Keys are parameter names. Add throws on a duplicate name, since Hashtable.Add refuses an
    ''' existing key.
    ''' </summary>
    Public ReadOnly htParamsValue As New Hashtable
    Public ExportCode As String = ""
    Private cnADO As ADODB.Connection

    Public Sub New(ByVal pExportCode As String, ByVal pCn As ADODB.Connection)
        ExportCode = pExportCode
        cnADO = pCn
    End Sub
    Public Sub Add(ByVal pParam As String, ByVal pValue As String)
        htParamsValue.Add(pParam, pValue)
    End Sub
    Public Sub Remove(ByVal pParam As String)
        htParamsValue.Remove(pParam)
    End Sub
    Public Sub Clear()
        htParamsValue.Clear()
    End Sub
    ''' <summary>
    ''' The Hashtable indexer returns Nothing for a missing key.
    ''' </summary>
    Public Function GetValue(ByVal pParam As String) As String
        Return htParamsValue(pParam)
    End Function
    ''' <summary>
    ''' Replaces all stored parameters of the export: it deletes its CRParams rows, then inserts
    ''' one row per entry, in one transaction that keeps the old rows when an insert fails. Errors
    ''' are shown in a message box and not rethrown, so the header save that called it still
    ''' returns its key.
    ''' </summary>
    Friend Sub Save()
        Try
            ' An empty ExportCode is refused before any SQL is built.
            If ExportCode <> "" Then
                Dim rs As New ADODB.Recordset
                Dim strSQL As String
                strSQL = "DELETE FROM ""CRParams"" WHERE ""CRExportCode"" = (SELECT ""Code"" FROM ""CRExports"" WHERE ""Code"" = " & ExportCode & ")"
                cnADO.BeginTrans()
                Try
                    rs.Open(strSQL, cnADO, 3, 3)
                    For Each strParam As String In htParamsValue.Keys
                        ' Name and value are quoted with single quotes doubled, while ExportCode
                        ' goes in without quotes.
                        rs.Open("INSERT INTO ""CRParams""(""CRExportCode"", ""Params"", ""ParamsValues"") VALUES(" & ExportCode & ", '" & Replace(strParam, "'", "''") & "', '" & Replace(GetValue(strParam), "'", "''") & "')", cnADO, 3, 3)
                    Next
                    cnADO.CommitTrans()
                Catch
                    cnADO.RollbackTrans()
                    Throw
                End Try
            Else : Throw New Exception("Le code de l'export est vide !")
            End If
        Catch ex As Exception
            MsgBox("SaveParamsRPT : " & ex.Message, MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the in-memory entries first, so a reload never mixes old and stored parameters.
    ''' The result holds exactly the CRParams rows for ExportCode, and is empty if there are
    ''' none.
    ''' </summary>
    Public Sub Load()
        Dim rs As New ADODB.Recordset
        Try
            Clear()
            Dim strSQL As String
            strSQL = "SELECT * FROM ""CRParams"" WHERE ""CRExportCode"" = " & ExportCode
            ' Only the cursor type is given, so the default lock type applies; the recordset
            ' is only read.
            rs.Open(strSQL, cnADO, 3)
            Do While Not rs.EOF
                Add(rs.Fields.Item("Params").Value.ToString, rs.Fields.Item("ParamsValues").Value.ToString)
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
            Throw New Exception("LoadParamsRPT : " & ex.Message)
        End Try
    End Sub
End Class
