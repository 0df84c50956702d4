' Scheduling: clsPlanif.Execute asks ExecutionProperties.isExecutable and runs what is due.
Public Class PlanifTests
    ''' <summary>Saves a plan of the task, then runs it by its code with the same settings.</summary>
    Private Shared Function Run(ByVal pTaskCode As String, ByVal pMode As enExecMode, ByVal pSettings As Action(Of clsPlanif), Optional ByVal pExports() As String = Nothing) As String
        ' An empty code makes a new plan. pSettings is applied both to the saved plan and to the
        ' one built from the returned code, so the run sees the same settings. Each export goes
        ' into Seq with a delay of 0 and an empty name.
        Dim oPlan As New clsPlanif("", Cn, pMode) With {.TaskCode = pTaskCode}
        pSettings(oPlan)
        If pExports IsNot Nothing Then
            oPlan.Seq = New DataTable
            oPlan.Seq.Columns.Add("Export")
            oPlan.Seq.Columns.Add("Delais")
            oPlan.Seq.Columns.Add("Name")
            For Each strExport As String In pExports
                oPlan.Seq.Rows.Add(strExport, "0", "")
            Next
        End If
        Dim strCode As String = oPlan.Save().ToString
        ' The run object is built from the code Save returned, and its TaskCode and Seq are set
        ' from the saved plan rather than loaded.
        Dim oRun As New clsPlanif(strCode, Cn, pMode) With {.TaskCode = pTaskCode, .Seq = oPlan.Seq}
        pSettings(oRun)
        Try
            oRun.Execute()
        Finally
            ' This check sits in Finally, so the running mark must be cleared even when Execute
            ' throws.
            Assert.Null(Scalar("SELECT ""DateRunningExecution"" FROM ""Planifications"" WHERE ""Code"" = " & strCode))
        End Try
        Return strCode
    End Function

    ''' <summary>
    ''' Returns Nothing when the column is NULL, which the tests read as "the plan did not run".
    ''' </summary>
    Private Shared Function LastExecution(ByVal pPlanCode As String) As Object
        Return Scalar("SELECT ""LastExecution"" FROM ""Planifications"" WHERE ""Code"" = " & pPlanCode)
    End Function

    ''' <summary>
    ''' ExecMode 1 is the interval kind used in the case table below. With Value1 1, no unit and no
    ''' last run, the plan runs at once, as the first test shows.
    ''' </summary>
    Private Shared ReadOnly EverySecond As Action(Of clsPlanif) = Sub(p)
                                                                     p.ExecMode = 1
                                                                     p.Value1 = 1
                                                                 End Sub

    <Fact>
    Public Sub DuePlanRunsItsSequenceAndRecordsTheRun()
        Dim oExport As clsExport = Saved(NewExport(NewFile()))
        Dim strPlan As String = Run(NewTask(), enExecMode.exManual, EverySecond, {oExport.Code})
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, oExport.ExportFileName)))
        Assert.InRange(CDate(LastExecution(strPlan)), Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub PlanNotDueRunsNothing()
        Dim oExport As clsExport = Saved(NewExport(NewFile()))
        Dim strPlan As String = Run(NewTask(), enExecMode.exManual, Sub(p)
                                                                       EverySecond(p)
                                                                       ' A last run 30 seconds in the future makes the plan
                                                                       ' not due, so no export file is written and the
                                                                       ' column stays NULL.
                                                                       p.LastExecution = Now.AddSeconds(30)
                                                                   End Sub, {oExport.Code})
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, oExport.ExportFileName)))
        Assert.Null(LastExecution(strPlan))
    End Sub

    <Fact>
    Public Sub EachModeIsDueOnlyWhenItsRuleSaysSo()
        ' (interval or calendar settings, last run, due?) for a task without report files; the
        ' calendar plans run at midnight, so today's time has always passed.
        Dim vCases = {
            (Unit:="Minutes", Value:=2, Mode:=-1, Day:="", Last:=Now.AddMinutes(-3), Due:=True),
            (Unit:="Minutes", Value:=5, Mode:=-1, Day:="", Last:=Now.AddMinutes(-3), Due:=False),
            (Unit:="Heures", Value:=1, Mode:=-1, Day:="", Last:=Now.AddMinutes(-30), Due:=False),
            (Unit:="", Value:=0, Mode:=CInt(clsPlanif.enPlanifEachMode.Day), Day:="", Last:=Today.AddDays(-1), Due:=True),
            (Unit:="", Value:=0, Mode:=CInt(clsPlanif.enPlanifEachMode.Day), Day:="", Last:=Today.AddMinutes(1), Due:=False),
            (Unit:="", Value:=0, Mode:=CInt(clsPlanif.enPlanifEachMode.OneShot), Day:=Today.ToString("yyyy-MM-dd"), Last:=Date.MinValue, Due:=True),
            (Unit:="", Value:=0, Mode:=CInt(clsPlanif.enPlanifEachMode.OneShot), Day:=Today.AddDays(1).ToString("yyyy-MM-dd"), Last:=Date.MinValue, Due:=False),
            (Unit:="", Value:=0, Mode:=CInt(clsPlanif.enPlanifEachMode.Week), Day:="Today", Last:=Date.MinValue, Due:=True),
            (Unit:="", Value:=0, Mode:=CInt(clsPlanif.enPlanifEachMode.Week), Day:="Tomorrow", Last:=Date.MinValue, Due:=False),
            (Unit:="", Value:=0, Mode:=CInt(clsPlanif.enPlanifEachMode.Month), Day:=Today.Day.ToString, Last:=Date.MinValue, Due:=True),
            (Unit:="", Value:=0, Mode:=CInt(clsPlanif.enPlanifEachMode.Month), Day:=Today.AddDays(1).Day.ToString, Last:=Date.MinValue, Due:=False)}
        ' One task without report files is shared, and each case saves its own plan. Examples:
        ' Minutes 2 with the last run 3 minutes ago is due, Minutes 5 is not, and Heures 1 after
        ' 30 minutes is not.
        Dim strTask As String = NewTask()
        For Each c In vCases
            Dim strPlan As String = Run(strTask, enExecMode.exManual, Sub(p)
                                                                        p.LastExecution = c.Last
                                                                        ' A negative Mode marks an interval case: ExecMode
                                                                        ' 1, with EachMode clamped to 0. Every other case
                                                                        ' uses ExecMode 2 with its EachMode.
                                                                        p.ExecMode = If(c.Mode < 0, 1, 2)
                                                                        p.Value1 = c.Value
                                                                        p.UnitValue1 = c.Unit
                                                                        p.EachMode = Math.Max(c.Mode, 0)
                                                                        p.Value2 = c.Day
                                                                        ' Calendar plans are set for midnight. Day mode last
                                                                        ' run yesterday is due, but last run at 00:01 today
                                                                        ' is not. OneShot and Month are due only for today's
                                                                        ' date or day number.
                                                                        p.Hour2 = Today
                                                                        ' Week: only the flag of today, or of tomorrow, is ticked.
                                                                        Dim iTicked As Integer = (CInt(Today.DayOfWeek) + 6 + If(c.Day = "Tomorrow", 1, 0)) Mod 7
                                                                        p.Monday = iTicked = 0 : p.Tuesday = iTicked = 1 : p.Wednesday = iTicked = 2 : p.Thursday = iTicked = 3
                                                                        p.Friday = iTicked = 4 : p.Saturday = iTicked = 5 : p.Sunday = iTicked = 6
                                                                    End Sub)
            ' c.ToString names the failing case in the assertion message.
            Assert.True(c.Due = (LastExecution(strPlan) IsNot Nothing), c.ToString)
        Next
    End Sub

    <Fact>
    Public Sub FailingExportStopsTheServiceRunUnrecorded()
        Dim oFailing As clsExport = NewExport(NewFile())
        oFailing.ParamsRPTSQL = "SELECT * FROM ""NoSuchTable"""
        Dim strFailing As String = oFailing.Save().ToString
        ' In service mode a failing export in the sequence still stops the plan, and its error is
        ' passed up through ExecutePlanification.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Run(NewTask(), enExecMode.GCService, EverySecond, {strFailing}))
        Assert.StartsWith("ExecutePlanification : ExecuteExport : ", ex.Message)
        ' Run threw before returning the code, so the newest plan is found by the highest Code.
        ' Its LastExecution stays NULL.
        Assert.Null(Scalar("SELECT ""LastExecution"" FROM ""Planifications"" WHERE ""Code"" = (SELECT MAX(""Code"") FROM ""Planifications"")"))
        ' A plan without a sequence runs the task's files; a failing one in manual mode stops it alike.
        Dim strTask As String = NewTask()
        Dim oFileFailing As clsExport = NewExport(NewFile(strTask))
        oFileFailing.ParamsRPTSQL = oFailing.ParamsRPTSQL
        oFileFailing.Save()
        ' With no exports given, Seq stays unset and the plan runs the task's files, so the error
        ' comes up through ExecuteFile.
        ex = Assert.Throws(Of Exception)(Sub() Run(strTask, enExecMode.exManual, EverySecond))
        Assert.StartsWith("ExecutePlanification : ExecuteFile : ", ex.Message)
    End Sub
End Class
