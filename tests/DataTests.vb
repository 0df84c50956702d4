' The data jobs: each class writes its rows and reads them back.
Public Class DataTests
    <Fact>
    Public Sub TaskSavesLoadsAndRemoves()
        Dim strCode As String = NewTask()
        Dim oTask As New clsTask(strCode, Cn, enExecMode.exManual)
        oTask.Name = "Renamed " & strCode
        oTask.TimeOut = 30
        ' A task built with an existing code updates that row on Save and returns the same code
        ' instead of a new one.
        Assert.Equal(CInt(strCode), oTask.Save())
        Dim oLoaded As New clsTask(strCode, Cn, enExecMode.exManual)
        oLoaded.Load()
        Assert.Equal("Renamed " & strCode, oLoaded.Name)
        Assert.Equal(30, oLoaded.TimeOut)
        oLoaded.Remove()
        ' Remove deletes the Tasks row, so the lookup by the old code finds nothing.
        Assert.Null(Scalar("SELECT ""Code"" FROM ""Tasks"" WHERE ""Code"" = " & strCode))
    End Sub

    <Fact>
    Public Sub TaskNameAlreadyUsedIsRefused()
        Dim oTask As New clsTask(NewTask(), Cn, enExecMode.exManual)
        oTask.Load()
        ' Task names are unique. A new task that reuses a stored name fails on Save with an
        ' exception instead of returning a code.
        Dim oTwin As New clsTask("", Cn, enExecMode.exManual) With {.Name = oTask.Name}
        Assert.Contains("existe déjà", Assert.Throws(Of Exception)(Sub() oTwin.Save()).Message)
    End Sub

    <Fact>
    Public Sub FileSavesLoadsAndRemoves()
        Dim strCode As String = NewFile()
        Dim oFile As New clsFileRPT(strCode, Cn, enExecMode.exManual)
        oFile.Load()
        Assert.EndsWith("Report.rpt", oFile.Path)
        oFile.Path = "/reports/Other.rpt"
        Assert.Equal(CInt(strCode), oFile.Save())
        ' The report path is stored in the Name column of CRFiles.
        Assert.Equal("/reports/Other.rpt", Scalar("SELECT ""Name"" FROM ""CRFiles"" WHERE ""Code"" = " & strCode))
        oFile.Remove()
        Assert.Null(Scalar("SELECT ""Code"" FROM ""CRFiles"" WHERE ""Code"" = " & strCode))
    End Sub

    <Fact>
    Public Sub ExportRewritesAliasesSavesLoadsAndRemoves()
        Dim oExport As clsExport = NewExport(NewFile())
        ' These are old-style aliases. Saving rewrites $0 to $[0] and $12 to $[12], taking all the
        ' digits rather than making $[1]2.
        oExport.MailSubject = "Invoice $0 for $1 and $12"
        oExport.ExportFormatType = clsExport.enExportFormat.HTML
        ' A refresh of 0 does not survive the save and comes back as 60.
        oExport.ExportHTMLRefresh = 0
        Dim oLoaded As clsExport = Saved(oExport)
        ' The rewrite of aliases is reported in a message that mentions the $[x] form.
        Assert.Contains("$[x]", Boxes())
        Assert.Equal("Invoice $[0] for $[1] and $[12]", oLoaded.MailSubject)
        Assert.Equal(60, oLoaded.ExportHTMLRefresh)
        oLoaded.Name = "Renamed"
        Assert.Equal(CInt(oLoaded.Code), oLoaded.Save())
        Assert.Equal("Renamed", Scalar("SELECT ""Name"" FROM ""CRExports"" WHERE ""Code"" = " & oLoaded.Code))
        oLoaded.Remove()
        Assert.Null(Scalar("SELECT ""Code"" FROM ""CRExports"" WHERE ""Code"" = " & oLoaded.Code))
        Assert.Contains("les exports", clsExport.strMessageAliasGlobal)
    End Sub

    <Fact>
    Public Sub ExportWithoutNameOrDatabaseIsNotSaved()
        Dim oExport As clsExport = NewExport(NewFile())
        oExport.Name = ""
        ' An export without a name, and then one without a database, each gets 0 from Save instead
        ' of a code, with its own message.
        Assert.Equal(0, oExport.Save())
        Assert.Contains("La nom de l'export", Boxes())
        oExport.Name = "Export"
        oExport.CnxName = ""
        Assert.Equal(0, oExport.Save())
        Assert.Contains("La base de données", Boxes())
    End Sub

    <Fact>
    Public Sub ParamsAreSavedWithTheExportAndLoaded()
        Dim oExport As clsExport = NewExport(NewFile())
        ' The quote in O'Neil must round-trip intact. The removed parameter must not be stored,
        ' which leaves one.
        oExport.ParamsRPT.Add("Customer", "O'Neil")
        oExport.ParamsRPT.Add("Dropped", "x")
        oExport.ParamsRPT.Remove("Dropped")
        Dim oParams As New clsParamsRPT(Saved(oExport).Code, Cn)
        oParams.Load()
        Assert.Equal(1, oParams.htParamsValue.Count)
        Assert.Equal("O'Neil", oParams.GetValue("Customer"))
        ' A name too long for its column fails the save, which leaves the stored parameters whole.
        Dim oLoaded As New clsExport(oParams.ExportCode, Cn, enExecMode.exManual)
        oLoaded.Load()
        oLoaded.ParamsRPT.Remove("Customer")
        oLoaded.ParamsRPT.Add(New String("p"c, 300), "x")
        ' The failure is reported through a message naming SaveParamsRPT rather than thrown, so
        ' Save is called outside Assert.Throws.
        oLoaded.Save()
        Assert.Contains("SaveParamsRPT", Boxes())
        oParams.Load()
        Assert.Equal("O'Neil", oParams.GetValue("Customer"))
    End Sub

    <Fact>
    Public Sub ReceiversAreSavedAsUsersOrAddressesAndLoaded()
        Dim oExport As clsExport = NewExport(NewFile())
        oExport.Receivers.Add("manager", True, False)
        oExport.Receivers.Add("boss@example.com", False, True)
        Dim strCode As String = Saved(oExport).Code
        ' An address receiver is stored with UserSAP null and the address in E_Mail. A user
        ' receiver keeps its name in UserSAP.
        Assert.Equal("boss@example.com", Scalar("SELECT ""E_Mail"" FROM ""CRUsers"" WHERE ""UserSAP"" IS NULL AND ""CRExportCode"" = " & strCode))
        Dim oReceivers As New clsReceivers(strCode, Cn)
        oReceivers.Load()
        ' The notification flags come back as the strings "1" and "0", matching Add(name, SAP,
        ' e-mail) as (True, False) for the user.
        Assert.Equal("1", oReceivers.GetNotifSAP("manager"))
        Assert.Equal("0", oReceivers.GetNotifEmail("manager"))
        Assert.Equal("1", oReceivers.GetNotifEmail("boss@example.com"))
        ' An address too long for its column fails the save, which leaves the stored receivers whole.
        Dim oLoaded As New clsExport(strCode, Cn, enExecMode.exManual)
        oLoaded.Load()
        oLoaded.Receivers.Remove("manager")
        oLoaded.Receivers.Add(New String("a"c, 300) & "@example.com", False, True)
        oLoaded.Save()
        ' The failed receiver save also names SaveParamsRPT in its message.
        Assert.Contains("SaveParamsRPT", Boxes())
        oReceivers.Load()
        ' The count stays 2 because the removal of "manager" is lost along with the failed save.
        Assert.Equal(2, oReceivers.htEmailsValues.Count)
    End Sub

    <Fact>
    Public Sub ReceiverWithNeitherUserNorAddressIsRefusedOnLoad()
        Dim strCode As String = Saved(NewExport(NewFile())).Code
        ' This row has flags set but neither a user nor an address, a state that Load refuses with
        ' an exception.
        Scalar("INSERT INTO ""CRUsers""(""CRExportCode"", ""NotifSAP"", ""NotifE_Mail"") VALUES(" & strCode & ", 1, 1)")
        Dim oReceivers As New clsReceivers(strCode, Cn)
        Assert.StartsWith("LoadReceivers : Destinataire bidon", Assert.Throws(Of Exception)(Sub() oReceivers.Load()).Message)
    End Sub

    <Fact>
    Public Sub AttachmentsKeepExistingFilesSavedAndLoaded()
        Dim strFile As String = IO.Path.Combine(Folder, "Terms.txt")
        IO.File.WriteAllText(strFile, "terms")
        Dim oExport As clsExport = NewExport(NewFile())
        oExport.Attachments.Add(strFile)
        oExport.Attachments.Add(IO.Path.Combine(Folder, "Missing.txt"))
        Dim oAttachments As New clsAttachments(Saved(oExport).Code, Cn)
        oAttachments.Load()
        ' Only the file that exists on disk comes back; the missing one is dropped.
        Assert.Equal({strFile}, oAttachments.lAttachments)
    End Sub

    <Fact>
    Public Sub NewRowsGetTheirOwnCodeWhenAnotherClientHoldsAHigherOne()
        ' Each insert takes the table's highest code plus 1000. For example, with Tasks at 5 it
        ' adds 1005, so the next save must not take a code already held by another client.
        Dim OtherClient = Sub(pTable As String, pParent As String, pParentCode As String)
                              Scalar("INSERT INTO """ & pTable & """(""Code"", " & pParent & ") VALUES((SELECT COALESCE(MAX(""Code""), 0) + 1000 FROM """ & pTable & """), " & pParentCode & ")")
                          End Sub
        Scalar("INSERT INTO ""Tasks""(""Code"", ""Name"") VALUES((SELECT MAX(""Code"") + 1000 FROM ""Tasks""), 'Other client')")
        Dim oTask As New clsTask("", Cn, enExecMode.exManual) With {.Name = "Own " & Guid.NewGuid.ToString}
        Dim strTask As String = oTask.Save().ToString
        ' The saved code must lead to this task's own name, not to the other client's row.
        Assert.Equal(oTask.Name, Scalar("SELECT ""Name"" FROM ""Tasks"" WHERE ""Code"" = " & strTask))
        OtherClient("CRFiles", """TaskCode""", strTask)
        Dim strFile As String = NewFile(strTask)
        Assert.NotNull(Scalar("SELECT ""Name"" FROM ""CRFiles"" WHERE ""Code"" = " & strFile))
        OtherClient("CRExports", """CRFileCode""", strFile)
        Assert.Equal(strFile, Saved(NewExport(strFile)).FileCode)
        OtherClient("Planifications", """TaskCode""", strTask)
        ' ExecMode 1 with Value1 and UnitValue1 describes an interval plan, here every minute.
        Dim oPlan As New clsPlanif("", Cn, enExecMode.exManual) With {.TaskCode = strTask, .ExecMode = 1, .Value1 = 1, .UnitValue1 = "Minutes"}
        Assert.Equal(1, Scalar("SELECT ""ExecMode"" FROM ""Planifications"" WHERE ""Code"" = " & oPlan.Save().ToString))
    End Sub

    <Fact>
    Public Sub PlanSavesWithItsSequenceAndRemoves()
        Dim oPlan As New clsPlanif("", Cn, enExecMode.exManual)
        oPlan.TaskCode = NewTask()
        oPlan.ExecMode = 2
        oPlan.EachMode = clsPlanif.enPlanifEachMode.Week
        oPlan.Tuesday = True
        ' The time is stored as a time of day, read back as "08:30:00". The days left unset are
        ' stored as 0, as Monday shows.
        oPlan.Hour2 = #8:30:00 AM#
        oPlan.Seq = New DataTable
        oPlan.Seq.Columns.Add("Export")
        oPlan.Seq.Columns.Add("Delais")
        oPlan.Seq.Columns.Add("Name")
        ' The Export column of a sequence row becomes CRExportCode in Sequences, so "7" is stored
        ' as 7.
        oPlan.Seq.Rows.Add("7", "5", "Export 7")
        Dim strCode As String = oPlan.Save().ToString
        Assert.Equal("08:30:00", Scalar("SELECT ""Hour2""::text FROM ""Planifications"" WHERE ""Tuesday"" = 1 AND ""Monday"" = 0 AND ""Code"" = " & strCode))
        Assert.Equal(7, Scalar("SELECT ""CRExportCode"" FROM ""Sequences"" WHERE ""PlanifCode"" = " & strCode))

        ' Re-saving the same code as an interval plan updates the row in place, clears Hour2 to
        ' null and deletes its sequence rows.
        Dim oUpdate As New clsPlanif(strCode, Cn, enExecMode.exManual) With {.TaskCode = oPlan.TaskCode, .ExecMode = 1, .Value1 = 15, .UnitValue1 = "Minutes"}
        Assert.Equal(CInt(strCode), oUpdate.Save())
        Assert.Equal(15, Scalar("SELECT ""Value1"" FROM ""Planifications"" WHERE ""Hour2"" IS NULL AND ""Code"" = " & strCode))
        Assert.Null(Scalar("SELECT ""Code"" FROM ""Sequences"" WHERE ""PlanifCode"" = " & strCode))
        oUpdate.Remove()
        Assert.Null(Scalar("SELECT ""Code"" FROM ""Planifications"" WHERE ""Code"" = " & strCode))
    End Sub
End Class
