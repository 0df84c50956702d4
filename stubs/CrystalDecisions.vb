' Plain stand-in for Crystal Reports (CrystalDecisions, a report renderer that is not here). A report
' "renders" as a text that holds the report's name and the parameter values it was given: exported
' as a file (an HTML page for HTML40), or, when printed, written to a file in the folder that the
' setting "CrystalDecisions.PrintFolder" names.
Imports System.Configuration

Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        PortableDocFormat
        WordForWindows
        Excel
        RichText
        HTML40
    End Enum
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class PrintOptions
        Public PrinterName As String = ""
    End Class

    Public Class ReportDocument
        Public ReadOnly PrintOptions As New PrintOptions
        Private FileName As String
        Private ReadOnly Values As New List(Of String)

        Public Sub Load(ByVal pFileName As String)
            If Not IO.File.Exists(pFileName) Then Throw New IO.FileNotFoundException("Rapport introuvable : " & pFileName)
            FileName = pFileName
        End Sub

        Public Sub SetParameterValue(ByVal pName As String, ByVal pValue As Object)
            Values.Add(pName & " = " & pValue.ToString)
        End Sub

        Private Function Render() As String
            Return "Report: " & IO.Path.GetFileName(FileName) & vbLf & String.Join(vbLf, Values)
        End Function

        Public Sub ExportToDisk(ByVal pFormat As CrystalDecisions.Shared.ExportFormatType, ByVal pFileName As String)
            If pFormat = CrystalDecisions.Shared.ExportFormatType.HTML40 Then
                IO.File.WriteAllText(pFileName, "<html><head><title>" & Net.WebUtility.HtmlEncode(IO.Path.GetFileName(FileName)) & "</title></head><body><pre>" & Net.WebUtility.HtmlEncode(Render()) & "</pre></body></html>")
            Else
                IO.File.WriteAllText(pFileName, pFormat.ToString & vbLf & Render())
            End If
        End Sub

        Public Sub PrintToPrinter(ByVal pCopies As Integer, ByVal pCollated As Boolean, ByVal pStartPage As Integer, ByVal pEndPage As Integer)
            Dim sFolder As String = If(ConfigurationManager.AppSettings("CrystalDecisions.PrintFolder"), IO.Path.GetTempPath)
            IO.Directory.CreateDirectory(sFolder)
            IO.File.WriteAllText(IO.Path.Combine(sFolder, Guid.NewGuid.ToString & ".txt"), "Printer: " & PrintOptions.PrinterName & vbLf & "Copies: " & pCopies & vbLf & Render())
        End Sub

        Public Sub Close()
        End Sub
    End Class
End Namespace
