' The library's one short example: a task with a report file and an export, run by clsFileRPT.Execute.

Module Program
    ''' <summary>
    ''' An empty file is enough for the report, since the ReportDocument shown only checks in Load
    ''' that the file exists.
    ''' </summary>
    Sub Main()
        Dim strFolder As String = "/tmp/b1crystalbox-example"
        ' The last step reads the newest .eml file in this folder, so it finds the e-mail only
        ' when the configuration's SMTP pickup directory names this folder.
        Dim strMail As String = IO.Path.Combine(strFolder, "mail")
        IO.Directory.CreateDirectory(strMail)
        Dim strReport As String = IO.Path.Combine(strFolder, "Invoice.rpt")
        IO.File.WriteAllText(strReport, "")

        Dim cn As New ADODB.Connection
        cn.ConnectionString = ConfigurationManager.ConnectionStrings("B1CrystalBox").ConnectionString
        cn.Open()

        Dim oTask As New clsTask("", cn, enExecMode.exManual)
        oTask.Name = "Example " & Now.ToString("s")
        Dim oFile As New clsFileRPT("", cn, enExecMode.exManual)
        ' Save returns the new row's code. The task's code links the file to the task, and the
        ' file's code below links the export to the file.
        oFile.TaskCode = oTask.Save().ToString
        oFile.Path = strReport
        Dim strFileCode As String = oFile.Save().ToString

        Dim oExport As New clsExport("", cn, enExecMode.exManual)
        oExport.Name = "Invoice"
        oExport.FileCode = strFileCode
        ' The SAP company that the export queries is this same database (see the SAPbobsCOM stand-in).
        oExport.CnxName = "b1crystalbox"
        ' The query's single row gives $[0] = C20000 and $[CardName] = Maxi Teq. So the parameter
        ' Customer receives Maxi Teq, the file name becomes Invoice_C20000.pdf and the subject
        ' becomes "Invoice for Maxi Teq".
        oExport.ParamsRPTSQL = "SELECT 'C20000' AS ""CardCode"", 'Maxi Teq' AS ""CardName"""
        oExport.ParamsRPT.Add("Customer", "$[CardName]")
        oExport.ExportFilePath = IO.Path.Combine(strFolder, "out")
        oExport.ExportFileName = "Invoice_$[0].pdf"
        ' The third argument turns on e-mail notification. Because the key holds "@",
        ' ExecuteExport mails it rather than notifying an SAP user.
        oExport.Receivers.Add("customer@example.com", False, True)
        oExport.Emailer = "reports@example.com"
        oExport.MailSubject = "Invoice for $[CardName]"
        oExport.MailBody = "Please find your invoice attached."
        ' ExecuteExport writes into this folder without creating it, so it must exist before the
        ' run.
        IO.Directory.CreateDirectory(oExport.ExportFilePath)
        oExport.Save()

        Dim oRun As New clsFileRPT(strFileCode, cn, enExecMode.exManual)
        oRun.Execute()

        ' The name is built by hand with C20000 because $[0] gives that value.
        Dim strExported As String = IO.Path.Combine(oExport.ExportFilePath, "Invoice_C20000.pdf")
        Console.WriteLine("Exported file: " & strExported)
        Console.WriteLine(IO.File.ReadAllText(strExported))
        ' Ordering by write time picks this run's mail even when earlier runs left other .eml
        ' files in the folder.
        Console.WriteLine("E-mail: " & New IO.DirectoryInfo(strMail).GetFiles("*.eml").OrderBy(Function(f) f.LastWriteTime).Last.FullName)
        cn.Close()
    End Sub
End Module
