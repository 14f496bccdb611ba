' Stand-in for the service's settings library IXVINOR_GeneralServiceSettings: the settings (XML text), the company list
' with its DI company and ADO connection, a file logger and the error mail through System.Net.Mail.
Imports System.IO
Imports System.Xml.Serialization

Public Class clsGeneralSetting
    Public Shared Key As String
    Public LogFolder As String = ""
    Public LogDetail As Integer = Logger.En_LogDetail.Normal
    Public ErrToMail As Boolean
    Public SmtpServer As String = "localhost"
    Public SmtpPort As Integer = 25
    Public MailFrom As String
    Public MailTo As String
    Public DBs As New List(Of DBSetting)

    Public Function ToXML() As String
        Using w As New StringWriter
            Call New XmlSerializer(GetType(clsGeneralSetting)).Serialize(w, Me)
            Return w.ToString
        End Using
    End Function

    Public Shared Function FromXML(pXML As String) As clsGeneralSetting
        Using r As New StringReader(pXML)
            Return New XmlSerializer(GetType(clsGeneralSetting)).Deserialize(r)
        End Using
    End Function

    Public ReadOnly Property DBCount As Integer
        Get
            Return DBs.Count
        End Get
    End Property

    Public Function DBItem(pIndex As Integer) As DBSetting
        Return DBs(pIndex)
    End Function

    Public Function DBItem(pName As String) As DBSetting
        Return DBs.Find(Function(d) d.Name = pName)
    End Function

    Public Function getLogger(pFileName As String, pAppName As String) As Logger
        Return New Logger With {.FileName = Path.Combine(LogFolder, pFileName), .AppName = pAppName, .Detail = LogDetail}
    End Function

    ''' <summary>Mails the errors the logger has written (a default subject when pSubject is Nothing).</summary>
    Public Sub SendErrorMail(pLogger As Logger, pSubject As String)
        Using m As New Net.Mail.MailMessage(MailFrom, MailTo, If(pSubject, pLogger.AppName & " : erreurs"), String.Join(vbNewLine, pLogger.Errors)),
              c As New Net.Mail.SmtpClient(SmtpServer, SmtpPort)
            c.Send(m)
        End Using
    End Sub

    Public Class Logger
        Public Enum En_LogDetail
            Normal = 1
        End Enum

        Public FileName As String, AppName As String, Detail As Integer
        Public ReadOnly Errors As New List(Of String)

        ''' <summary>Level 1 (Normal) is an error; higher levels are details, written while within Detail.</summary>
        Public Sub AddLog(pMessage As String, pLevel As Integer)
            Dim line = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} [{2}] {3}", Now, AppName, pLevel, pMessage)
            If pLevel <= En_LogDetail.Normal Then Errors.Add(line)
            If pLevel <= Detail Then File.AppendAllText(FileName, line & vbNewLine)
        End Sub
    End Class
End Class

Public Class DBSetting
    Public Name As String, Server As String, CompanyDB As String, UserName As String, Password As String
    Public DbUserName As String, DbPassword As String
    Public DbServerType As SAPbobsCOM.BoDataServerTypes = SAPbobsCOM.BoDataServerTypes.dst_MSSQL2016

    ''' <summary>Sets pCompany (a new one when Nothing) from the entry; connects it when pConnect.</summary>
    Public Function GetDICompany(pCompany As SAPbobsCOM.Company, pConnect As Boolean) As SAPbobsCOM.Company
        If pCompany Is Nothing Then pCompany = New SAPbobsCOM.Company
        With pCompany
            .Server = Server : .CompanyDB = CompanyDB : .UserName = UserName : .Password = Password
            .DbUserName = DbUserName : .DbPassword = DbPassword : .DbServerType = DbServerType
            If pConnect AndAlso .Connect <> 0 Then Throw New Exception(.GetLastErrorDescription)
        End With
        Return pCompany
    End Function

    ''' <summary>An open ADO connection to the company (client-side cursor when pClientCursor).</summary>
    Public Function GetADOcnx(pClientCursor As Boolean) As ADODB.Connection
        GetADOcnx = New ADODB.Connection With {
            .ConnectionString = "Data Source=" & Server & ";Initial Catalog=" & CompanyDB & ";User ID=" & DbUserName & ";Password=" & DbPassword,
            .CursorLocation = If(pClientCursor, ADODB.CursorLocationEnum.adUseClient, 0)}
        GetADOcnx.Open()
    End Function
End Class
