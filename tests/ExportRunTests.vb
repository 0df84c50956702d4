' Running exports: clsExport.Execute through ExecuteExport, and clsFileRPT.Execute.
Public Class ExportRunTests
    ''' <summary>
    ''' Reads the most recently written file in the named subfolder of Folder, so each check sees
    ''' the latest message. An empty folder makes Last throw, and among files with equal write times
    ''' the one GetFiles lists last is chosen.
    ''' </summary>
    Private Shared Function NewestFile(ByVal pFolder As String) As String
        Return IO.File.ReadAllText(New IO.DirectoryInfo(IO.Path.Combine(Folder, pFolder)).GetFiles().OrderBy(Function(f) f.LastWriteTimeUtc).Last.FullName)
    End Function

    <Fact>
    Public Sub FileRunsItsExportEndToEnd()
        Dim strTask As String = NewTask()
        Dim strFileCode As String = NewFile(strTask)
        Dim strAttachment As String = IO.Path.Combine(Folder, "Terms.txt")
        IO.File.WriteAllText(strAttachment, "terms")
        Dim oExport As clsExport = NewExport(strFileCode)
        ' The query gives one row, so $[0] becomes its first column: Invoice_<task>_$[0].pdf turns
        ' into Invoice_<task>_C20000.pdf, the name checked below. $[CardName] turns into Maxi Teq
        ' in the parameter and in the subject.
        oExport.ParamsRPTSQL = "SELECT 'C20000' AS ""CardCode"", 'Maxi Teq' AS ""CardName"""
        oExport.ParamsRPT.Add("Customer", "$[CardName]")
        oExport.ExportFileName = "Invoice_" & strTask & "_$[0].pdf"
        oExport.Emailer = "reports@example.com"
        oExport.MailSubject = "Invoice " & strTask & " for $[CardName]"
        ' The address receiver's message is looked for in the mail folder, and the manager's,
        ' added with the other two flags, in the sap folder.
        oExport.Receivers.Add("customer@example.com", False, True)
        oExport.Receivers.Add("manager", True, False)
        oExport.Attachments.Add(strAttachment)
        ' $[CardCode] is replaced in the after-success script too, so the task's new name shows
        ' the script ran with the row's values.
        oExport.ScriptAfterSuccess = "UPDATE ""Tasks"" SET ""Name"" = 'Sent to $[CardCode]' WHERE ""Code"" = " & strTask
        oExport.Save()

        ' Running the report file in manual mode runs the export saved under it.
        Call New clsFileRPT(strFileCode, Cn, enExecMode.exManual).Execute()

        Assert.Contains("Customer = Maxi Teq", IO.File.ReadAllText(IO.Path.Combine(Folder, "Invoice_" & strTask & "_C20000.pdf")))
        Dim strMail As String = NewestFile("mail")
        Assert.Contains("Subject: Invoice " & strTask & " for Maxi Teq", strMail)
        Assert.Contains("To: customer@example.com", strMail)
        Assert.Contains("filename=Invoice_" & strTask & "_C20000.pdf", strMail)
        Assert.Contains("filename=Terms.txt", strMail)
        Assert.Contains("To: manager" & vbLf & "Subject: Invoice " & strTask, NewestFile("sap"))
        Assert.Equal("Sent to C20000", Scalar("SELECT ""Name"" FROM ""Tasks"" WHERE ""Code"" = " & strTask))
    End Sub

    <Fact>
    Public Sub WithoutARowIfRowSkipsAndOtherwiseAliasesStay()
        Dim oExport As clsExport = NewExport(NewFile())
        ' The query returns no row. With IfRow set the run writes no file; once IfRow is cleared
        ' the export runs anyway and leaves $[CardName] and $[0] unreplaced.
        oExport.ParamsRPTSQL = "SELECT 1 WHERE FALSE"
        oExport.IfRow = True
        oExport.ParamsRPT.Add("Customer", "$[CardName]")
        oExport.ExportFormatType = clsExport.enExportFormat.HTML
        oExport.ExportHTMLRefresh = 30
        oExport.ExportHTMLRefreshURL = "http://localhost/$[0]"
        ' Saved reloads the export from the database, so IfRow and the HTML refresh settings are
        ' checked after a save and load.
        Dim oLoaded As clsExport = Saved(oExport)
        Dim strFile As String = IO.Path.Combine(Folder, oLoaded.ExportFileName)
        oLoaded.Execute()
        Assert.False(IO.File.Exists(strFile))

        oLoaded.IfRow = False
        oLoaded.Save()
        oLoaded.Execute()
        Dim strPage As String = IO.File.ReadAllText(strFile)
        Assert.Contains("<meta http-equiv=""refresh"" content=""30;url=http://localhost/$[0]"">", strPage)
        Assert.Contains("Customer = $[CardName]", strPage)
    End Sub

    <Fact>
    Public Sub FailingExportLogsRunsItsErrorScriptAndGoesUp()
        Dim strTask As String = NewTask()
        Dim oExport As clsExport = NewExport(NewFile(strTask))
        oExport.ScriptAfterError = "UPDATE ""Tasks"" SET ""Name"" = 'Failed' WHERE ""Code"" = " & strTask
        Dim oLoaded As clsExport = Saved(oExport)
        ' Deleting the report file's row makes the export fail to load its file. The message
        ' prefix shows the error passing up from LoadFileRPT through ExecuteExport.
        Scalar("DELETE FROM ""CRFiles"" WHERE ""Code"" = " & oLoaded.FileCode)

        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() oLoaded.Execute())
        Assert.StartsWith("ExecuteExport : LoadFileRPT : ", ex.Message)
        Assert.Equal("Failed", Scalar("SELECT ""Name"" FROM ""Tasks"" WHERE ""Code"" = " & strTask))
        Assert.Contains(vbTab & oLoaded.Code & vbTab, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AddLog.txt")))
    End Sub

    <Fact>
    Public Sub FileStopsAtTheFirstFailureOnlyInManualModeAndSkipsSequencedExports()
        Dim strFileCode As String = NewFile()
        Dim oFailing As clsExport = NewExport(strFileCode)
        oFailing.ParamsRPTSQL = "SELECT * FROM ""NoSuchTable"""
        oFailing.Save()
        Dim oGood As clsExport = Saved(NewExport(strFileCode))
        Dim oSequenced As clsExport = Saved(NewExport(strFileCode))
        ' This Sequences row names the export, so running the file leaves that export's output
        ' unwritten.
        Scalar("INSERT INTO ""Sequences""(""CRExportCode"") VALUES(" & oSequenced.Code & ")")

        ' In manual mode the failing export's error goes up through ExecuteFile. In service mode
        ' the same file keeps going, and the good export's file is written.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Call New clsFileRPT(strFileCode, Cn, enExecMode.exManual).Execute())
        Assert.StartsWith("ExecuteFile : ExecuteExport : ", ex.Message)
        Call New clsFileRPT(strFileCode, Cn, enExecMode.GCService).Execute()
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, oGood.ExportFileName)))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, oSequenced.ExportFileName)))
    End Sub
End Class
