' Working replacement for IXVINOR_ClassLib, the maker's library, which is not to be had: the members
' the project calls and nothing more.
Namespace IXVINOR_ClassLib
    Public Module Objets
        Public Enum enExecMode
            exManual
            GCService
        End Enum

        ' Makes a value safe between single quotes in SQL.
        Public Function StrClean(ByVal pValue As String) As String
            Return If(pValue, "").Replace("'", "''")
        End Function

        ' A date-time literal that PostgreSQL takes, e.g. 2026-12-23 20:46:56 ('...' with pQuotes).
        Public Function Date2SQL(ByVal pDate As Date, ByVal pQuotes As Boolean, ByVal pTime As Boolean) As String
            Dim sDate As String = pDate.ToString(If(pTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture)
            Return If(pQuotes, "'" & sDate & "'", sDate)
        End Function

        ' Appends the failure, one line, to AddLog.txt in the calling program's folder.
        Public Sub AddLog(ByVal pCode As String, ByVal pMessage As String, ByVal pError As String, ByVal pCn As ADODB.Connection, ByVal pExecMode As enExecMode, ByVal pSQL As String)
            IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AddLog.txt"),
                                  String.Join(vbTab, Now.ToString("s"), pExecMode.ToString, pCode, pMessage, pError, pSQL).Replace(vbCr, " ").Replace(vbLf, " ") & vbLf)
        End Sub
    End Module

    ' Tells whether a plan is due, from its last run and its interval or calendar settings.
    Public Class ExecutionProperties
        Public Enum Exec_Type
            Interval_Mode
            Planif_Mode
        End Enum

        Public Enum Interval_Type
            Second
            Minute
            Hour
        End Enum

        Public Enum Planif_Type
            Once
            Day
            Week
            Month
        End Enum

        Public LastExecution As Date
        Public ExecutionType As Exec_Type
        Public ExecIntervalType As Interval_Type
        Public FreqScan As Integer
        Public ExecPlanifType As Planif_Type
        ''' <summary>A date for Once, a French day name ("Lundi".."Dimanche") for Week, a day of the month for Month.</summary>
        Public ExecPlanifDay As Object
        ''' <summary>The time of day of a calendar plan, as Date.ToShortTimeString gives it.</summary>
        Public PlanifTime As String

        Public Function isExecutable() As Boolean
            If ExecutionType = Exec_Type.Interval_Mode Then
                Select Case ExecIntervalType
                    Case Interval_Type.Minute : Return Now >= LastExecution.AddMinutes(FreqScan)
                    Case Interval_Type.Hour : Return Now >= LastExecution.AddHours(FreqScan)
                    Case Else : Return Now >= LastExecution.AddSeconds(FreqScan)
                End Select
            End If
            ' Calendar mode: due once today's time has passed, if it has not run since then.
            Dim dTime As Date = Today.Add(CDate(PlanifTime).TimeOfDay)
            If Now < dTime OrElse LastExecution >= dTime Then Return False
            Select Case ExecPlanifType
                Case Planif_Type.Once : Return CDate(ExecPlanifDay).Date = Today
                Case Planif_Type.Week : Return ExecPlanifDay = {"Dimanche", "Lundi", "Mardi", "Mercredi", "Jeudi", "Vendredi", "Samedi"}(Today.DayOfWeek)
                Case Planif_Type.Month : Return CInt(ExecPlanifDay) = Today.Day
                Case Else : Return True
            End Select
        End Function
    End Class
End Namespace
