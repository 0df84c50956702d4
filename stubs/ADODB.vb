' Stand-in for ADODB (Microsoft ActiveX Data Objects, a COM library that is not on this machine).
' It does the work over the Npgsql driver: ConnectionString is an Npgsql connection string, a
' Recordset reads every row of its statement at Open, and "?" placeholders bind in order. As in ADO,
' a recordset stays open only for a statement that returns rows, and Open on an open one fails.
Imports Npgsql

Namespace ADODB
    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Enum DataTypeEnum
        adVarWChar = 202
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Public ConnectionString As String = ""
        Friend Npg As NpgsqlConnection

        Public Sub Open()
            Npg = New NpgsqlConnection(ConnectionString)
            Npg.Open()
        End Sub

        Public Sub Close()
            Npg.Close()
        End Sub

        ' The statements run until CommitTrans or RollbackTrans belong to one PostgreSQL transaction.
        Public Function BeginTrans() As Integer
            Tx = Npg.BeginTransaction()
            Return 1
        End Function

        Public Sub CommitTrans()
            Tx.Commit()
            Tx = Nothing
        End Sub

        Public Sub RollbackTrans()
            Tx.Rollback()
            Tx = Nothing
        End Sub

        Private Tx As NpgsqlTransaction
    End Class

    Public Class Parameter
        Public Value As Object
    End Class

    Public Class Parameters
        Friend ReadOnly Items As New List(Of Parameter)

        Public Sub Append(ByVal pParameter As Parameter)
            Items.Add(pParameter)
        End Sub
    End Class

    Public Class Command
        Public ActiveConnection As Connection
        Public CommandType As CommandTypeEnum = CommandTypeEnum.adCmdText
        Public CommandText As String = ""
        Public ReadOnly Parameters As New Parameters

        Public Function CreateParameter(ByVal pName As String, ByVal pType As DataTypeEnum, ByVal pDirection As ParameterDirectionEnum, ByVal pSize As Integer, ByVal pValue As Object) As Parameter
            Return New Parameter With {.Value = pValue}
        End Function
    End Class

    Public Class Field
        Public Name As String
        Public Value As Object
    End Class

    Public Class Fields
        Friend Names As New List(Of String)
        Friend Row As Object()

        Public ReadOnly Property Count As Integer
            Get
                Return Names.Count
            End Get
        End Property

        ' Found by column name, ignoring case, or by index; NULL reads as DBNull.
        Default Public ReadOnly Property Item(ByVal pIndex As Object) As Field
            Get
                Dim i As Integer = If(TypeOf pIndex Is String, Names.FindIndex(Function(n) String.Equals(n, CStr(pIndex), StringComparison.OrdinalIgnoreCase)), CInt(pIndex))
                If i < 0 Then Throw New IndexOutOfRangeException("Champ inconnu : " & pIndex.ToString)
                If Row Is Nothing Then Throw New InvalidOperationException("BOF ou EOF est vrai.")
                Return New Field With {.Name = Names(i), .Value = Row(i)}
            End Get
        End Property
    End Class

    Public Class Recordset
        Public ReadOnly Fields As New Fields
        Private Rows As New List(Of Object())
        Private Position As Integer

        Private bOpen As Boolean

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(bOpen, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        ' A statement that returns no rows leaves the recordset at EOF.
        Public Sub Open(ByVal pSource As Object, Optional ByVal pConnection As Connection = Nothing, Optional ByVal pCursorType As Integer = -1, Optional ByVal pLockType As Integer = -1)
            If bOpen Then Throw New InvalidOperationException("L'opération n'est pas autorisée si l'objet est ouvert.")
            Dim oCmd As Command = TryCast(pSource, Command)
            If oCmd Is Nothing Then oCmd = New Command With {.ActiveConnection = pConnection, .CommandText = pSource}
            Dim sSQL As String = oCmd.CommandText
            Dim npgCmd As New NpgsqlCommand("", oCmd.ActiveConnection.Npg)
            For i As Integer = 1 To oCmd.Parameters.Items.Count
                Dim iMark As Integer = sSQL.IndexOf("?"c)
                sSQL = sSQL.Substring(0, iMark) & "@p" & i & sSQL.Substring(iMark + 1)
                ' Unknown lets PostgreSQL give the text the type of the column it meets.
                npgCmd.Parameters.Add(New NpgsqlParameter("p" & i, NpgsqlTypes.NpgsqlDbType.Unknown) With {.Value = oCmd.Parameters.Items(i - 1).Value})
            Next
            npgCmd.CommandText = sSQL
            Rows = New List(Of Object())
            Fields.Names = New List(Of String)
            Using oReader As NpgsqlDataReader = npgCmd.ExecuteReader()
                bOpen = oReader.FieldCount > 0
                For i As Integer = 0 To oReader.FieldCount - 1
                    Fields.Names.Add(oReader.GetName(i))
                Next
                Do While oReader.Read()
                    Dim vRow(oReader.FieldCount - 1) As Object
                    oReader.GetValues(vRow)
                    Rows.Add(vRow)
                Loop
            End Using
            Position = -1
            MoveNext()
        End Sub

        Public Sub MoveNext()
            Position += 1
            Fields.Row = If(EOF, Nothing, Rows(Position))
        End Sub

        Public Sub Close()
            bOpen = False
            Rows.Clear()
            Position = 0
            Fields.Row = Nothing
        End Sub
    End Class
End Namespace
