' Plain stand-in for SAPbobsCOM, the DI API of SAP Business One (a host program that is not here).
' A Company connects to the PostgreSQL database CompanyDB on the server that the setting
' "SAPbobsCOM.Server" names (an Npgsql connection string without its database); its Recordset runs
' the SQL there, and a Messages object (an SAP notification) is left as a text file in the folder
' that the setting "SAPbobsCOM.MessagesFolder" names.
Imports System.Configuration

Namespace SAPbobsCOM
    Public Enum BoObjectTypes
        oMessages
        BoRecordset
    End Enum

    Public Enum BoYesNoEnum
        tNO
        tYES
    End Enum

    Public Interface Company
        Property CompanyDB As String
        Function Connect() As Integer
        Sub Disconnect()
        Function GetLastErrorDescription() As String
        Function GetBusinessObject(ByVal pType As BoObjectTypes) As Object
    End Interface

    Public Class CompanyClass
        Implements Company

        Private cnADO As ADODB.Connection
        Private LastError As String = ""

        Public Property CompanyDB As String = "" Implements Company.CompanyDB

        Public Function Connect() As Integer Implements Company.Connect
            Try
                cnADO = New ADODB.Connection
                ' Only CompanyDB and one setting are used here, whereas the DI API's Connect also
                ' needs the server type, user and password set on the Company.
                cnADO.ConnectionString = ConfigurationManager.AppSettings("SAPbobsCOM.Server") & ";Database=" & CompanyDB
                cnADO.Open()
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                Return -1
            End Try
        End Function

        Public Sub Disconnect() Implements Company.Disconnect
            cnADO.Close()
        End Sub

        Public Function GetLastErrorDescription() As String Implements Company.GetLastErrorDescription
            Return LastError
        End Function

        Public Function GetBusinessObject(ByVal pType As BoObjectTypes) As Object Implements Company.GetBusinessObject
            If pType = BoObjectTypes.BoRecordset Then Return New Recordset(cnADO)
            Return New Messages
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly cnADO As ADODB.Connection
        Private ReadOnly oRs As New ADODB.Recordset

        Friend Sub New(ByVal pCn As ADODB.Connection)
            cnADO = pCn
        End Sub

        Public Sub DoQuery(ByVal pSQL As String)
            If oRs.State = ADODB.ObjectStateEnum.adStateOpen Then oRs.Close()
            oRs.Open(pSQL, cnADO)
        End Sub

        Public ReadOnly Property EoF As Boolean
            Get
                Return oRs.EOF
            End Get
        End Property

        Public ReadOnly Property Fields As ADODB.Fields
            Get
                Return oRs.Fields
            End Get
        End Property

        Public Sub MoveNext()
            oRs.MoveNext()
        End Sub
    End Class

    Public Class Recipients
        Public Class Recipient
            Public UserCode As String = ""
            Public SendInternal As BoYesNoEnum = BoYesNoEnum.tNO
        End Class

        Friend ReadOnly Lines As New List(Of Recipient) From {New Recipient}
        Private Current As Recipient = Lines(0)

        Public Sub Add()
            Lines.Add(New Recipient)
        End Sub

        Public Sub SetCurrentLine(ByVal pLine As Integer)
            Current = Lines(pLine)
        End Sub

        Public Property UserCode As String
            Get
                Return Current.UserCode
            End Get
            Set(ByVal value As String)
                Current.UserCode = value
            End Set
        End Property

        Public Property SendInternal As BoYesNoEnum
            Get
                Return Current.SendInternal
            End Get
            Set(ByVal value As BoYesNoEnum)
                Current.SendInternal = value
            End Set
        End Property
    End Class

    Public Class Messages
        Public Subject As String = ""
        Public MessageText As String = ""
        Public ReadOnly Recipients As New Recipients

        ' Leaves the message for its internal recipients in a new file; returns 0 as the DI API does.
        Public Function Add() As Integer
            Dim sFolder As String = If(ConfigurationManager.AppSettings("SAPbobsCOM.MessagesFolder"), IO.Path.GetTempPath)
            IO.Directory.CreateDirectory(sFolder)
            Dim sTo As String = String.Join(";", Recipients.Lines.Where(Function(r) r.SendInternal = BoYesNoEnum.tYES).Select(Function(r) r.UserCode))
            IO.File.WriteAllText(IO.Path.Combine(sFolder, Guid.NewGuid.ToString & ".txt"), "To: " & sTo & vbLf & "Subject: " & Subject & vbLf & vbLf & MessageText)
            ' A failure throws here instead of returning a nonzero code for
            ' GetLastErrorDescription to explain, as the DI API does.
            Return 0
        End Function
    End Class
End Namespace
