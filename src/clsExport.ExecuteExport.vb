Partial Public Class clsExport
        ''' <summary>
        ''' Runs the export once through a DI API company connected to CnxName. The first row of
        ''' ParamsRPTSQL, when it is set, gives the values of the aliases $[index] and $[ColumnName];
        ''' with IfRow and no row nothing is done. The report of FileCode gets ParamsRPT, is exported
        ''' to ExportFilePath\ExportFileName, printed, e-mailed and notified in SAP, then
        ''' ScriptAfterSuccess runs; on a failure ScriptAfterError runs and the error goes up.
        ''' </summary>
        Private Sub ExecuteExport()
            Dim oComp As SAPbobsCOM.Company = New SAPbobsCOM.CompanyClass()
            oComp.CompanyDB = CnxName
            If oComp.Connect() <> 0 Then Throw New Exception("Connexion à la base " & CnxName & " : " & oComp.GetLastErrorDescription())
            Dim oRow As SAPbobsCOM.Recordset = Nothing
            Try
                If ParamsRPTSQL <> "" Then
                    oRow = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRow.DoQuery(ParamsRPTSQL)
                    If oRow.EoF Then
                        If IfRow Then Return
                        oRow = Nothing
                    End If
                End If

                Dim oFile As New clsFileRPT(FileCode, cnADO, ExecMode)
                oFile.Load()
                Dim oReport As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim strExportFile As String = ""
                Try
                    oReport.Load(oFile.Path)
                    For Each strParam As String In ParamsRPT.htParamsValue.Keys
                        oReport.SetParameterValue(strParam, ReplaceAlias(ParamsRPT.GetValue(strParam), oRow))
                    Next
                    If ExportFileName <> "" Then
                        strExportFile = IO.Path.Combine(ReplaceAlias(ExportFilePath, oRow), ReplaceAlias(ExportFileName, oRow))
                        Dim eFormat As CrystalDecisions.Shared.ExportFormatType
                        Select Case ExportFormatType
                            Case enExportFormat.Word : eFormat = CrystalDecisions.Shared.ExportFormatType.WordForWindows
                            Case enExportFormat.Excel : eFormat = CrystalDecisions.Shared.ExportFormatType.Excel
                            Case enExportFormat.RTF : eFormat = CrystalDecisions.Shared.ExportFormatType.RichText
                            Case enExportFormat.HTML : eFormat = CrystalDecisions.Shared.ExportFormatType.HTML40
                            Case Else : eFormat = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                        End Select
                        oReport.ExportToDisk(eFormat, strExportFile)
                        If ExportFormatType = enExportFormat.HTML Then
                            ' The page reloads itself after ExportHTMLRefresh seconds, at the URL when one is given.
                            Dim strMeta As String = "<meta http-equiv=""refresh"" content=""" & ExportHTMLRefresh.ToString & IIf(ExportHTMLRefreshURL = "", "", ";url=" & ReplaceAlias(ExportHTMLRefreshURL, oRow)) & """>"
                            IO.File.WriteAllText(strExportFile, IO.File.ReadAllText(strExportFile).Replace("<head>", "<head>" & strMeta))
                        End If
                    End If
                    If Printer <> "" AndAlso NumOfPrint > 0 Then
                        oReport.PrintOptions.PrinterName = ReplaceAlias(Printer, oRow)
                        oReport.PrintToPrinter(NumOfPrint, False, 0, 0)
                    End If
                Finally
                    oReport.Close()
                End Try

                ' A receiver holding an "@" is an e-mail address, any other an SAP user; both get the
                ' same subject and text.
                Dim strSubject As String = ReplaceAlias(MailSubject, oRow)
                Dim strBody As String = ReplaceAlias(MailBody, oRow)
                Dim lEmails As List(Of String) = QueryColumn(ReplaceAlias(EmailSQL, oRow), oComp)
                Dim lUsers As New List(Of String)
                For Each strKey As String In Receivers.htEmailsValues.Keys
                    If strKey.Contains("@") Then
                        If Receivers.GetNotifEmail(strKey) = "1" Then lEmails.Add(strKey)
                    ElseIf Receivers.GetNotifSAP(strKey) = "1" Then
                        lUsers.Add(strKey)
                    End If
                Next

                If lEmails.Count > 0 Then
                    ' The SMTP settings come from the calling program's configuration (system.net/mailSettings).
                    Using oMail As New Net.Mail.MailMessage(), oSmtp As New Net.Mail.SmtpClient()
                        ' Mono's SmtpClient leaves the delivery method of the configuration unread.
                        Dim oSmtpConfig As Net.Configuration.SmtpSection = Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp")
                        oSmtp.DeliveryMethod = oSmtpConfig.DeliveryMethod
                        oSmtp.PickupDirectoryLocation = oSmtpConfig.SpecifiedPickupDirectory.PickupDirectoryLocation
                        oMail.From = New Net.Mail.MailAddress(ReplaceAlias(Emailer, oRow))
                        For Each strEmail As String In lEmails
                            oMail.To.Add(strEmail)
                        Next
                        oMail.Subject = strSubject
                        oMail.Body = strBody
                        If MailBodyEncodingHTML Then oMail.Body = Net.WebUtility.HtmlEncode(strBody).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
                        oMail.IsBodyHtml = MailBodyForceHTML Or MailBodyEncodingHTML
                        Dim lFiles As New List(Of String)(Attachments.lAttachments)
                        If strExportFile <> "" Then lFiles.Insert(0, strExportFile)
                        lFiles.AddRange(QueryColumn(ReplaceAlias(AttachmentsSQL, oRow), oComp))
                        For Each strFile As String In lFiles
                            oMail.Attachments.Add(New Net.Mail.Attachment(strFile))
                        Next
                        oSmtp.Send(oMail)
                        ' Mono's MailMessage leaves its attachments' files open when it is disposed.
                        oMail.Attachments.Dispose()
                    End Using
                End If

                If lUsers.Count > 0 Then
                    Dim oMsg As SAPbobsCOM.Messages = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMessages)
                    oMsg.Subject = strSubject
                    oMsg.MessageText = strBody
                    For i As Integer = 0 To lUsers.Count - 1
                        If i > 0 Then oMsg.Recipients.Add()
                        oMsg.Recipients.SetCurrentLine(i)
                        oMsg.Recipients.UserCode = lUsers(i)
                        oMsg.Recipients.SendInternal = SAPbobsCOM.BoYesNoEnum.tYES
                    Next
                    If oMsg.Add() <> 0 Then Throw New Exception("Notification SAP : " & oComp.GetLastErrorDescription())
                End If

                ExportAfter(ReplaceAlias(ScriptAfterSuccess, oRow), oComp)
            Catch ex As Exception
                ExportAfter(ReplaceAlias(ScriptAfterError, oRow), oComp)
                Throw
            Finally
                oComp.Disconnect()
            End Try
        End Sub
        ''' <summary>
        ''' Replaces $[index] (from 0) and $[ColumnName] with the values of the row; without a row
        ''' the text stays as it is.
        ''' </summary>
        Private Function ReplaceAlias(ByVal pText As String, ByVal pRow As SAPbobsCOM.Recordset) As String
            If pRow IsNot Nothing Then
                For i As Integer = 0 To pRow.Fields.Count - 1
                    Dim strValue As String = pRow.Fields.Item(i).Value.ToString
                    pText = pText.Replace("$[" & i.ToString & "]", strValue).Replace("$[" & pRow.Fields.Item(i).Name & "]", strValue)
                Next
            End If
            Return pText
        End Function
        ''' <summary>
        ''' The first column of every row of the query, run in the company; none for an empty query.
        ''' </summary>
        Private Function QueryColumn(ByVal pSQL As String, ByRef pComp As SAPbobsCOM.Company) As List(Of String)
            Dim lValues As New List(Of String)
            If pSQL <> "" Then
                Dim rs As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                rs.DoQuery(pSQL)
                Do While Not rs.EoF
                    lValues.Add(rs.Fields.Item(0).Value.ToString)
                    rs.MoveNext()
                Loop
            End If
            Return lValues
        End Function
    End Class
