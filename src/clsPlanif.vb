Public Class clsPlanif
    ''' <summary>
    ''' Stored as its integer through CInt (OneShot 0, Day 1, Week 2, Month 3) in the EachMode
    ''' column.
    ''' </summary>
    Public Enum enPlanifEachMode
        OneShot 'Exécuter une fois à un jour et une heure défini
        Day 'Exécuter tout les jours à une heure défini
        Week 'Exécuter tout les jours de la semaine à une heure défini
        Month 'Exécuter tout les mois à une heure défini
    End Enum


    ''' <summary>
    ''' Empty means not yet stored, which makes Save insert. Remove and Execute refuse to work on an
    ''' empty Code. Being private, a new schedule's code is known only from Save's return value.
    ''' </summary>
    Private Code As String
    Public TaskCode As String
    ''' <summary>
    ''' 1 selects interval mode, which uses Value1 and UnitValue1. Any other value is treated as
    ''' calendar mode, using EachMode, Value2, the day flags and Hour2. An insert happens only for 1
    ''' or 2.
    ''' </summary>
    Public ExecMode As Integer
    Public Value1 As Integer
    ''' <summary>
    ''' In Execute, "Minutes" and "Heures" select minute and hour intervals; any other text means
    ''' seconds.
    ''' </summary>
    Public UnitValue1 As String
    Public EachMode As enPlanifEachMode
    ''' <summary>
    ''' For OneShot this is a date string read with CDate in Execute. For Month it must convert with
    ''' CInt, since Execute passes it on as an integer day. Other modes store NULL.
    ''' </summary>
    Public Value2 As String
    '-----------------------
    Public Monday As Boolean
    Public Tuesday As Boolean
    Public Wednesday As Boolean
    Public Thursday As Boolean
    Public Friday As Boolean
    Public Saturday As Boolean
    Public Sunday As Boolean
    '----------------------
    Public Hour2 As Date
    '---------------------
    Public LastExecution As Date
    ''' <summary>
    ''' Set to Now at the start of Execute. Meanwhile the database column DateRunningExecution holds
    ''' current_timestamp until every exit path of Execute resets it to NULL.
    ''' </summary>
    Public DateRunnigExecution As Date
    '---------------------
    Public Seq As DataTable

    Private cnADO As ADODB.Connection
    Private ExecutionMode As IXVINOR_ClassLib.Objets.enExecMode

    Public Sub New(ByVal pCode As String, ByRef pCn As ADODB.Connection, ByVal pExecutionMode As IXVINOR_ClassLib.Objets.enExecMode)
        Code = pCode
        cnADO = pCn
        ExecutionMode = pExecutionMode
    End Sub

    ''' <summary>
    ''' Empty Code leads to an insert, otherwise to an update; both errors are re-prefixed
    ''' "SavePlanification : ".
    ''' </summary>
    Public Function Save() As Integer
        Try
            If Code = "" Then
                Return InsertionPlannif()
            Else
                Return MajPlannif()
            End If
        Catch ex As Exception
            Throw New Exception("SavePlanification : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the schedule row, reads back its code, then stores one Sequences row per Seq row
    ''' under that code. If the mode's required value is missing, nothing is written and 0 is
    ''' returned.
    ''' </summary>
    Private Function InsertionPlannif() As Integer
        Try
            Dim rs As New ADODB.Recordset

            ' A Date left unset equals Nothing (its minimum value), so calendar mode requires
            ' Hour2 to be set. Value1 may be 0 but not negative.
            If (ExecMode = 1 And Value1 > -1) Or (ExecMode = 2 And Hour2 <> Nothing) Then
                Dim Query As String = "INSERT INTO ""Planifications""(""TaskCode"", ""ExecMode"", ""Value1"", ""UnitValue1"", ""EachMode"", ""Value2"", ""Monday"", ""Tuesday"", ""Wednesday"", ""Thursday"", ""Friday"", ""Saturday"", ""Sunday"", ""Hour2"") "
                Query &= "VALUES(" & CInt(TaskCode).ToString & ", '"
                Query &= ExecMode.ToString & "', "
                ' Example: TaskCode "7", ExecMode 1, Value1 15, UnitValue1 "Minutes" build
                ' "VALUES(7, '1', 15, 'Minutes', " before the ten trailing NULLs.
                Query += IIf(ExecMode = 1, Value1.ToString, "NULL") + ", " + IIf(ExecMode = 1, "'" & IXVINOR_ClassLib.Objets.StrClean(UnitValue1) + "'", "NULL") + ", "
                If ExecMode = 1 Then
                    ' These ten NULLs fill EachMode, Value2, the seven day columns and Hour2.
                    Query &= "NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL)"
                Else
                    ' Each case below supplies Value2 plus the seven day columns, eight values in
                    ' all, so Hour2 can be appended last.
                    Query &= "'" & CInt(EachMode).ToString & "', "
                    Select Case EachMode
                        Case enPlanifEachMode.OneShot
                            Query &= "'" & IXVINOR_ClassLib.Objets.StrClean(Value2) & "', NULL, NULL, NULL, NULL, NULL, NULL, NULL, "
                        Case enPlanifEachMode.Day
                            Query &= "NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, "
                        Case enPlanifEachMode.Week
                            ' Value2 is NULL here, and the flags follow in the Monday-to-Sunday
                            ' order of the column list.
                            Query &= "NULL, "
                            Query &= IIf(Monday, "1", "0") & ", "
                            Query &= IIf(Tuesday, "1", "0") & ", "
                            Query &= IIf(Wednesday, "1", "0") & ", "
                            Query &= IIf(Thursday, "1", "0") & ", "
                            Query &= IIf(Friday, "1", "0") & ", "
                            Query &= IIf(Saturday, "1", "0") & ", "
                            Query &= IIf(Sunday, "1", "0") & ", "
                        Case enPlanifEachMode.Month
                            Query &= "'" & IXVINOR_ClassLib.Objets.StrClean(Value2) & "', NULL, NULL, NULL, NULL, NULL, NULL, NULL, "
                    End Select
                    Query &= "'" & Hour2.ToString("HH:mm") & "')"
                End If
                rs.Open(Query, cnADO, 3, 3)

                Dim NewCode As Integer
                ' The new schedule's code is the last value of its sequence taken in this session.
                Query = "SELECT currval(pg_get_serial_sequence('""Planifications""', 'Code')) AS ""NewCode"""
                rs.Open(Query, cnADO, 3, 3)
                NewCode = rs.Fields("NewCode").Value
                rs.Close()

                '-----Gestion des Sequences-----
                If Not Seq Is Nothing Then
                    ' CInt on the "Export" and "Delais" cells throws on non-numeric data. The
                    ' schedule row is already inserted by then.
                    If Seq.Rows.Count > 0 And Seq.Columns.Count > 2 Then
                        For i As Integer = 0 To Seq.Rows.Count - 1
                            Query = "INSERT INTO ""Sequences""(""PlanifCode"", ""CRExportCode"", ""Delays"") "
                            Query &= "VALUES(" & NewCode.ToString & ", " & CInt(Seq.Rows(i)("Export")).ToString & ", " & CInt(Seq.Rows(i)("Delais")).ToString & ")"
                            rs.Open(Query, cnADO, 3, 3)
                        Next
                    End If
                End If

                Return NewCode
            End If
        Catch ex As Exception
            Throw New Exception("insertionPlannif : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column, setting those unused by the chosen mode to NULL so no values from a
    ''' previous mode remain. It then replaces the schedule's Sequences and returns Code as an
    ''' Integer. Unlike the insert, it does not check Value1 or Hour2.
    ''' </summary>
    Private Function MajPlannif() As Integer
        Try
            Dim rs As New ADODB.Recordset

            Dim Query
            Query = "UPDATE ""Planifications"" SET ""ExecMode"" = " & ExecMode.ToString & ", "
            Query += """Value1"" = " + IIf(ExecMode = 1, Value1.ToString, "NULL") + ", ""UnitValue1"" = " + IIf(ExecMode = 1, "'" & IXVINOR_ClassLib.Objets.StrClean(UnitValue1) + "'", "NULL") + ", "
            If ExecMode = 1 Then
                Query += """EachMode"" = NULL, ""Value2"" = NULL, ""Monday"" = NULL, ""Tuesday"" = NULL, ""Wednesday"" = NULL, ""Thursday"" = NULL, ""Friday"" = NULL, ""Saturday"" = NULL, ""Sunday"" = NULL, ""Hour2"" = NULL"
            Else
                Query += """EachMode"" = " + CInt(EachMode).ToString & ", "
                Select Case EachMode
                    Case enPlanifEachMode.OneShot
                        Query += """Value2"" = '" & IXVINOR_ClassLib.Objets.StrClean(Value2) & "', ""Monday"" = NULL, ""Tuesday"" = NULL, ""Wednesday"" = NULL, ""Thursday"" = NULL, ""Friday"" = NULL, ""Saturday"" = NULL, ""Sunday"" = NULL, "
                    Case enPlanifEachMode.Day
                        Query += """Value2"" = NULL, ""Monday"" = NULL, ""Tuesday"" = NULL, ""Wednesday"" = NULL, ""Thursday"" = NULL, ""Friday"" = NULL, ""Saturday"" = NULL, ""Sunday"" = NULL, "
                    Case enPlanifEachMode.Week
                        Query += """Value2"" = NULL, ""Monday"" = " + IIf(Monday, "1", "0") + ", ""Tuesday"" = " + IIf(Tuesday, "1", "0") + ", ""Wednesday"" = " + IIf(Wednesday, "1", "0") + ", ""Thursday"" = " + IIf(Thursday, "1", "0") + ", ""Friday"" = " + IIf(Friday, "1", "0") + ", ""Saturday"" = " + IIf(Saturday, "1", "0") + ", ""Sunday"" = " + IIf(Sunday, "1", "0") + ", "
                    Case enPlanifEachMode.Month
                        Query += """Value2"" = '" & IXVINOR_ClassLib.Objets.StrClean(Value2) & "', ""Monday"" = NULL, ""Tuesday"" = NULL, ""Wednesday"" = NULL, ""Thursday"" = NULL, ""Friday"" = NULL, ""Saturday"" = NULL, ""Sunday"" = NULL, "
                End Select

                Query += """Hour2"" = '" & Hour2.ToString("HH:mm") & "'"
            End If
            Query += " WHERE ""Code"" = " & CInt(Code).ToString
            rs.Open(Query, cnADO, 3, 3)

            '-----Gestion des Sequences-----
            Query = "DELETE FROM ""Sequences"" WHERE ""PlanifCode"" = " & CInt(Code).ToString
            ' Sequences are deleted before being re-inserted, so Seq fully replaces them. A
            ' Nothing or empty Seq leaves the schedule with none, which makes Execute fall back to
            ' the task's CRFiles.
            rs.Open(Query, cnADO, 3, 3)
            If Not Seq Is Nothing Then
                If Seq.Rows.Count > 0 And Seq.Columns.Count > 2 Then
                    For i As Integer = 0 To Seq.Rows.Count - 1
                        Query = "INSERT INTO ""Sequences""(""PlanifCode"", ""CRExportCode"", ""Delays"") "
                        Query += "VALUES(" & CInt(Code).ToString & ", " & CInt(Seq.Rows(i)("Export")).ToString & ", " & CInt(Seq.Rows(i)("Delais")).ToString & ")"
                        rs.Open(Query, cnADO, 3, 3)
                    Next
                End If
            End If

            rs = Nothing
            Return Code
        Catch ex As Exception
            Throw New Exception("majPlannif : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the Planifications row; its Sequences rows are not touched here.
    ''' </summary>
    Public Sub Remove()
        Dim rs As New ADODB.Recordset
        Try
            If Code <> "" Then
                Dim Query As String = "DELETE FROM ""Planifications"" WHERE ""Code"" = " & CInt(Me.Code).ToString
                rs.Open(Query, cnADO, 3, 3)
            Else
                Throw New Exception("Le code de la planification est vide !")
            End If
        Catch ex As Exception
            Throw New Exception("RemovePlanification : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the schedule as running and builds an ExecutionProperties from its settings. If
    ''' isExecutable agrees, it runs either the stored export sequence or the task's report files
    ''' and records LastExecution. Every path, including errors, clears DateRunningExecution
    ''' afterwards. Code must be set.
    ''' </summary>
    Public Sub Execute()
        Dim rs As New ADODB.Recordset
        Try
            If Code <> "" Then
                DateRunnigExecution = Now
                rs.Open("UPDATE ""Planifications"" SET ""DateRunningExecution"" = current_timestamp WHERE ""Code"" = " & CInt(Me.Code).ToString, cnADO, 3, 3)

                Dim EP As New IXVINOR_ClassLib.ExecutionProperties
                EP.LastExecution = LastExecution

                If ExecMode = 1 Then
                    EP.ExecutionType = IXVINOR_ClassLib.ExecutionProperties.Exec_Type.Interval_Mode
                    Select Case UnitValue1
                        Case "Minutes" : EP.ExecIntervalType = IXVINOR_ClassLib.ExecutionProperties.Interval_Type.Minute
                        Case "Heures" : EP.ExecIntervalType = IXVINOR_ClassLib.ExecutionProperties.Interval_Type.Hour
                        Case Else : EP.ExecIntervalType = IXVINOR_ClassLib.ExecutionProperties.Interval_Type.Second
                    End Select
                    ' Example: Value1 15 with UnitValue1 "Heures" gives FreqScan 15 and the Hour
                    ' interval type.
                    EP.FreqScan = Value1
                Else
                    EP.ExecutionType = IXVINOR_ClassLib.ExecutionProperties.Exec_Type.Planif_Mode
                    Select Case EachMode
                        Case enPlanifEachMode.OneShot
                            EP.ExecPlanifType = IXVINOR_ClassLib.ExecutionProperties.Planif_Type.Once
                            EP.ExecPlanifDay = CDate(Value2)
                        Case enPlanifEachMode.Day
                            EP.ExecPlanifType = IXVINOR_ClassLib.ExecutionProperties.Planif_Type.Day
                        Case enPlanifEachMode.Week
                            EP.ExecPlanifType = IXVINOR_ClassLib.ExecutionProperties.Planif_Type.Week
                            ' Today's French name is passed only when today's flag is ticked;
                            ' otherwise a different day's name goes through. For example, on a
                            ' Wednesday with Wednesday unticked, "Dimanche" is passed, and on an
                            ' unticked Sunday, "Lundi".
                            Select Case Now.DayOfWeek
                                Case DayOfWeek.Monday : EP.ExecPlanifDay = IIf(Monday, "Lundi", "Dimanche")
                                Case DayOfWeek.Tuesday : EP.ExecPlanifDay = IIf(Tuesday, "Mardi", "Dimanche")
                                Case DayOfWeek.Wednesday : EP.ExecPlanifDay = IIf(Wednesday, "Mercredi", "Dimanche")
                                Case DayOfWeek.Thursday : EP.ExecPlanifDay = IIf(Thursday, "Jeudi", "Dimanche")
                                Case DayOfWeek.Friday : EP.ExecPlanifDay = IIf(Friday, "Vendredi", "Dimanche")
                                Case DayOfWeek.Saturday : EP.ExecPlanifDay = IIf(Saturday, "Samedi", "Dimanche")
                                Case DayOfWeek.Sunday : EP.ExecPlanifDay = IIf(Sunday, "Dimanche", "Lundi")
                            End Select
                        Case enPlanifEachMode.Month
                            EP.ExecPlanifType = IXVINOR_ClassLib.ExecutionProperties.Planif_Type.Month
                            ' Round-tripping through CInt normalises the text, e.g. "05" becomes
                            ' "5". Non-numeric text throws, which the catch below handles by
                            ' clearing the running marker.
                            EP.ExecPlanifDay = CInt(Value2).ToString
                    End Select
                    ' ToShortTimeString follows the current culture's time format.
                    EP.PlanifTime = Hour2.ToShortTimeString
                End If

                ' When not executable, only the running marker is cleared and LastExecution stays
                ' unchanged.
                If EP.isExecutable Then
                    Dim HasExecute As Boolean = False

                    If Not Me.Seq Is Nothing Then
                        If Me.Seq.Rows.Count > 0 And Me.Seq.Columns.Count > 2 Then
                            'Exécuter une nouvelle fois les CRExport contenu dans la seq stocké en base de données
                            Dim CRE As clsExport = Nothing
                            For i As Integer = 0 To Me.Seq.Rows.Count - 1
                                CRE = New clsExport(Me.Seq.Rows(i)("Export").ToString, cnADO, ExecutionMode)
                                ' In GCService mode a failing export is rethrown, which stops the
                                ' loop. The catch below then clears the marker without recording
                                ' LastExecution. In other modes the failure is ignored and the
                                ' next export runs.
                                Try
                                    CRE.Load()
                                    CRE.Execute()
                                Catch ex As Exception
                                    If ExecutionMode = IXVINOR_ClassLib.Objets.enExecMode.GCService Then
                                        Throw New Exception(ex.Message)
                                    End If
                                End Try
                                HasExecute = True
                            Next
                        Else
                            'Pour assurer la retro compatiblité
                            rs.Open("SELECT ""Code"" FROM ""CRFiles"" WHERE ""TaskCode"" = " & CInt(Me.TaskCode).ToString, cnADO, 3, 3)
                            Dim Fil As clsFileRPT = Nothing
                            While Not rs.EOF
                                Fil = New clsFileRPT(rs.Fields("Code").Value.ToString, cnADO, ExecutionMode)
                                Fil.Load()
                                Fil.Execute()
                                rs.MoveNext()
                                HasExecute = True
                            End While
                            rs.Close()
                        End If
                    Else
                        'Pour assurer la retro compatiblité
                        rs.Open("SELECT ""Code"" FROM ""CRFiles"" WHERE ""TaskCode"" = " & CInt(Me.TaskCode).ToString, cnADO, 3, 3)
                        Dim Fil As clsFileRPT = Nothing
                        While Not rs.EOF
                            Fil = New clsFileRPT(rs.Fields("Code").Value.ToString, cnADO, ExecutionMode)
                            Fil.Load()
                            Fil.Execute()
                            rs.MoveNext()
                            HasExecute = True
                        End While
                        rs.Close()
                    End If

                    ' LastExecution is written whenever the schedule was executable, even if no
                    ' export or file was found.
                    EP.LastExecution = Now
                    rs.Open("UPDATE ""Planifications"" SET ""DateRunningExecution"" = NULL, ""LastExecution"" = '" & IXVINOR_ClassLib.Objets.Date2SQL(EP.LastExecution, False, True) & "' WHERE ""Code"" = " & CInt(Me.Code).ToString, cnADO, 3, 3)
                Else
                    rs.Open("UPDATE ""Planifications"" SET ""DateRunningExecution"" = NULL WHERE ""Code"" = " & CInt(Me.Code).ToString, cnADO, 3, 3)
                End If
            Else
                Throw New Exception("Vous ne pouvez pas exécuter cette planification car elle n'est pas enregistré dans la base de données.")
            End If
            ' Releases the COM recordset on the success path; the catch below does the same after
            ' its own update.
            If Runtime.InteropServices.Marshal.IsComObject(rs) Then Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            rs = Nothing
        Catch ex As Exception
            ' Clearing the marker here keeps a failed run from leaving the schedule flagged as
            ' running. The error is then rethrown with the "ExecutePlanification : " prefix.
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            If Code <> "" Then rs.Open("UPDATE ""Planifications"" SET ""DateRunningExecution"" = NULL WHERE ""Code"" = " & CInt(Me.Code).ToString, cnADO, 3, 3)
            If Runtime.InteropServices.Marshal.IsComObject(rs) Then Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            rs = Nothing
            Throw New Exception("ExecutePlanification : " & ex.Message)
        End Try
    End Sub
End Class
