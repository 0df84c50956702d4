' Test helpers: the connection to the database made by src/schema.sql, a watcher that closes the
' library's message boxes and keeps their texts, and builders for a task, a report file and an export.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestDb
    Friend ReadOnly Folder As String = "/tmp/b1crystalbox-tests"
    Friend ReadOnly Cn As ADODB.Connection = OpenConnection()
    Private ReadOnly lBoxes As New List(Of String)
    Private ReadOnly hsClosed As New HashSet(Of Windows.Forms.Form)
    Private ReadOnly oWatcher As New Threading.Timer(AddressOf CloseBoxes, Nothing, 100, 100)

    Private Function OpenConnection() As ADODB.Connection
        Dim oCn As New ADODB.Connection
        oCn.ConnectionString = Configuration.ConfigurationManager.ConnectionStrings("B1CrystalBox").ConnectionString
        oCn.Open()
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "mail"))
        Return oCn
    End Function

    Private Sub CloseBoxes(ByVal pState As Object)
        SyncLock hsClosed
            For Each oForm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                If hsClosed.Add(oForm) Then
                    oForm.BeginInvoke(Sub()
                                          ' Mono's message box keeps its text in this field.
                                          Dim oText = oForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                          SyncLock lBoxes
                                              lBoxes.Add(If(oText Is Nothing, oForm.Text, oText.GetValue(oForm)))
                                          End SyncLock
                                          oForm.Close()
                                      End Sub)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>The texts of the message boxes shown since the last call.</summary>
    Friend Function Boxes() As String
        SyncLock lBoxes
            Boxes = String.Join(vbLf, lBoxes)
            lBoxes.Clear()
        End SyncLock
    End Function

    ''' <summary>The first value of the query, Nothing for no row or NULL.</summary>
    Friend Function Scalar(ByVal pSQL As String) As Object
        Dim rs As New ADODB.Recordset
        rs.Open(pSQL, Cn)
        If rs.EOF OrElse IsDBNull(rs.Fields.Item(0).Value) Then Return Nothing
        Return rs.Fields.Item(0).Value
    End Function

    Friend Function NewTask() As String
        Return New clsTask("", Cn, enExecMode.exManual) With {.Name = "Task " & Guid.NewGuid.ToString}.Save().ToString
    End Function

    ''' <summary>A report file (an empty .rpt for the Crystal Reports stand-in) under a new task.</summary>
    Friend Function NewFile(Optional ByVal pTaskCode As String = Nothing) As String
        Dim oFile As New clsFileRPT("", Cn, enExecMode.exManual)
        oFile.TaskCode = If(pTaskCode, NewTask())
        oFile.Path = IO.Path.Combine(Folder, "Report.rpt")
        IO.File.WriteAllText(oFile.Path, "")
        Return oFile.Save().ToString
    End Function

    ''' <summary>An export of the file to a file of its own, run in this database as SAP company.</summary>
    Friend Function NewExport(ByVal pFileCode As String) As clsExport
        Dim oExport As New clsExport("", Cn, enExecMode.exManual)
        oExport.Name = "Export"
        oExport.FileCode = pFileCode
        oExport.CnxName = "b1crystalbox"
        oExport.ExportFilePath = Folder
        oExport.ExportFileName = Guid.NewGuid.ToString & ".pdf"
        Return oExport
    End Function

    ''' <summary>Saves a new export and gives it back loaded from the database.</summary>
    Friend Function Saved(ByVal pExport As clsExport, Optional ByVal pMode As enExecMode = enExecMode.exManual) As clsExport
        Dim oExport As New clsExport(pExport.Save().ToString, Cn, pMode)
        oExport.Load()
        Return oExport
    End Function
End Module
