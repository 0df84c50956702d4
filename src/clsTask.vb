Public Class clsTask
    ''' <summary>
    ''' Code stays empty until a task is stored: Save inserts when it is empty and otherwise updates
    ''' the row whose Code is CInt(Code). Being ReadOnly, it is set only by the constructor, so
    ''' after an insert the new code is known only through Save's return value.
    ''' </summary>
    Public ReadOnly Code As String
    Public Name As String
    ''' <summary>
    ''' Default of 60 matches the value Load's COALESCE supplies when PlanifTimeOut is NULL, so new
    ''' and loaded tasks get the same fallback.
    ''' </summary>
    Public TimeOut As Integer = 60

    Private cnADO As ADODB.Connection
    Private ExecMode As IXVINOR_ClassLib.Objets.enExecMode

    Public Sub New(ByVal pCode As String, ByRef pCn As ADODB.Connection, ByVal pExecMode As IXVINOR_ClassLib.Objets.enExecMode)
        Code = pCode
        cnADO = pCn
        ExecMode = pExecMode
    End Sub

    ''' <summary>
    ''' With an empty Code this inserts a new task and returns the code the database gave it.
    ''' It refuses a name already present, matched after StrClean. With a Code set it rewrites
    ''' Name and PlanifTimeOut and returns that Code. Every error comes back prefixed "SaveTask : ".
    ''' </summary>
    Public Function Save() As Integer
        Dim rs As New ADODB.Recordset
        Try
            If Code = "" Then
                '-----------INSERTION-------------
                Dim QUERY As String
                Dim NewCode As Integer

                'On test si la tache saisie existe déjà dans la base de données
                rs.Open("SELECT * FROM ""Tasks"" WHERE ""Name"" = '" & IXVINOR_ClassLib.Objets.StrClean(Name) & "'", cnADO)
                If rs.EOF Then
                    'La tâche n'existe pas dans la base, on la crée 

                    rs.Close()
                    rs.Open("INSERT INTO ""Tasks""(""Name"", ""PlanifTimeOut"") VALUES('" & IXVINOR_ClassLib.Objets.StrClean(Name) & "', " & TimeOut.ToString & ")", cnADO)

                    ' The new row's code is read back as the last value of the Tasks sequence
                    ' taken in this session.
                    QUERY = "SELECT currval(pg_get_serial_sequence('""Tasks""', 'Code')) AS ""NewCode"""
                    rs.Open(QUERY, cnADO, 3, 3)
                    NewCode = rs.Fields("NewCode").Value
                    rs.Close()

                    Return NewCode

                Else
                    'La tache exite 
                    rs.Close()
                    Throw New Exception("INSERT : La tâche avec le nom '" & Name & "' existe déjà dans la base de données!")
                End If
            Else
                '-----------MISE A JOUR-------------
                Try
                    ' CInt(Code) throws on a non-numeric Code. That error is wrapped here as
                    ' "UPDATE Task n°…" and then again by the outer handler.
                    rs.Open("UPDATE ""Tasks"" SET ""Name"" = '" & IXVINOR_ClassLib.Objets.StrClean(Name) & "', ""PlanifTimeOut"" = " & TimeOut.ToString & " WHERE ""Code"" = " & CInt(Code).ToString, cnADO)
                    Return Code
                Catch ex As Exception
                    Throw New Exception("UPDATE Task n°" & Code & " : " & ex.Message)
                End Try
            End If
        Catch ex As Exception
            Throw New Exception("SaveTask : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the Tasks row. An empty Code raises an error, which is reported with the
    ''' "RemoveTask : " prefix.
    ''' </summary>
    Public Sub Remove()
        Dim rs As New ADODB.Recordset
        Try
            If Code <> "" Then
                Dim Query As String = "DELETE FROM ""Tasks"" WHERE ""Code"" = " & CInt(Code).ToString
                rs.Open(Query, cnADO, 3, 3)
            Else
                Throw New Exception("Le code de la tâche est vide !")
            End If
        Catch ex As Exception
            Throw New Exception("RemoveTask : " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Refreshes Name and TimeOut from the database. With an empty Code it does nothing and leaves
    ''' both fields as they were. A missing row raises an error.
    ''' </summary>
    Public Sub Load()
        Dim rs As New ADODB.Recordset

        Try
            If Code <> "" Then
                ' COALESCE keeps TimeOut at 60 for rows whose PlanifTimeOut is NULL.
                Dim Query = "SELECT ""Name"", COALESCE(""PlanifTimeOut"", 60) AS ""PlanifTimeOut"" FROM ""Tasks"" WHERE ""Code"" = " & CInt(Code).ToString
                rs.Open(Query, cnADO, 3, 3)

                If rs.EOF Then
                    rs.Close()
                    Throw New Exception("La tâche n'existe pas dans la base de données !")
                End If

                Name = rs.Fields("Name").Value.ToString
                TimeOut = rs.Fields("PlanifTimeOut").Value
                rs.Close()
            End If
        Catch ex As Exception
            Throw New Exception("LoadTask n°" & Code & " : " & ex.Message)
        End Try
    End Sub
End Class
