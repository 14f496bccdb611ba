' Wraps forward-only data readers in a recordset-style interface with an EOF flag, an indexer for
' field values and a MoveNext loop. Open must be called before Value, MoveNext, Close or
' FieldsCount, since the reader field stays Nothing until then. The OLE DB class reads the first
' row during Open and catches failures into LastError. The SQL Server class can fall back to
' DefaultCnx, and, when K is set, passes every field read through Objets.StrDecrypt.
Imports System.Data.OleDb
Imports System.Data.SqlClient


Public Class ADONET_OLERecordset

#Region "Attributs privés"
    ''' <summary>
    ''' Starting at True makes a recordset that was never opened report end of data.
    ''' </summary>
    Private _EOF As Boolean = True
    Private Tb As OleDbDataReader
#End Region

    Public LastError As String = ""

#Region "Propriétés"
    Public ReadOnly Property EOF
        Get
            Return _EOF
        End Get
    End Property
#End Region


#Region "Accesseurs"
    Default Public ReadOnly Property Value(ByVal pFieldName As String)
        Get
            Return Tb(pFieldName)
        End Get
    End Property
    Default Public ReadOnly Property Value(ByVal pIndexField As Integer)
        Get
            Return Tb(pIndexField)
        End Get
    End Property
#End Region

#Region "Méthodes"
    Public Function Open(ByVal pReqSql As String, ByVal pCnx As Data.OleDb.OleDbConnection) As Boolean
        Dim Cm As OleDbCommand
        Try
            Cm = New OleDbCommand(pReqSql, pCnx)

            Tb = Cm.ExecuteReader()
            ' Reading at once leaves the reader on the first row, so Value works right after Open.
            ' EOF is True when the query returns no rows.
            _EOF = Not Tb.Read

            Return True

        Catch ex As Exception
            ' Errors come back as a False result with the message in LastError instead of as an
            ' exception.
            LastError = ex.Message
            Return False

        End Try
    End Function


    Public Function MoveNext() As Boolean
        Try
            _EOF = Not Tb.Read
            Return True
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try
    End Function

    Public Function Close() As Boolean
        Try
            Tb.Close()
            Return True
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try

    End Function


#End Region

End Class


Public Class ADONET_SQLRecordset

#Region "Attributs privés"
    Private _EOF As Boolean = True
    ''' <summary>
    ''' Set once Read returns False, so later MoveNext calls keep EOF True without calling Read
    ''' again.
    ''' </summary>
    Private _LastRec As Boolean = False
    Private Tb As SqlDataReader
#End Region

    Public LastError As String = ""

    Private _K As String = ""
    Public WriteOnly Property K
        Set(ByVal value)
            _K = value
        End Set
    End Property

    Public DefaultCnx As SqlConnection = Nothing

#Region "Propriétés"
    Public ReadOnly Property EOF
        Get
            Return _EOF
        End Get
    End Property
#End Region


#Region "Accesseurs"
    Default Public ReadOnly Property Value(ByVal pFieldName As String)
        Get

            ' With a non-empty K, the field is converted to text and decrypted, so every value
            ' comes back as a string.
            If _K = "" Then
                Return Tb(pFieldName)
            Else
                Return Objets.StrDecrypt(Tb(pFieldName).ToString, _K, False)
            End If

        End Get
    End Property
    Default Public ReadOnly Property Value(ByVal pIndexField As Integer)
        Get
            If _K = "" Then
                Return Tb(pIndexField)
            Else
                Return Objets.StrDecrypt(Tb(pIndexField).ToString, _K, False)
            End If

        End Get
    End Property
#End Region

#Region "Méthodes"
    Public Function Open(ByVal pReqSql As String, Optional ByVal pCnx As SqlConnection = Nothing) As Boolean
        Dim Cm As SqlCommand

        ' With no connection argument, DefaultCnx must already be assigned and open.
        If pCnx Is Nothing Then
            Cm = New SqlCommand(pReqSql, DefaultCnx)
        Else
            Cm = New SqlCommand(pReqSql, pCnx)
        End If


        Tb = Cm.ExecuteReader()

        ' Exceptions here reach the caller, and LastError is left unchanged. MoveNext reads the
        ' first row.
        If Tb.HasRows Then
            _EOF = False
            _LastRec = False
            MoveNext()
        Else
            _EOF = True
        End If

        Return True
    End Function
    Public Function Open(ByVal pCnx As SqlConnection, ByVal pReqSql As String) As Boolean
        Return Open(pReqSql, pCnx)
    End Function


    Public Function MoveNext() As Boolean
        If _LastRec Then
            _EOF = True
        Else
            ' Example: with a one-row result, Open reads row 1. The next MoveNext gets False from
            ' Read, so _LastRec and EOF both become True.
            _LastRec = Not Tb.Read
            _EOF = _LastRec
        End If
        Return True

    End Function

    Public Function Close() As Boolean
        Tb.Close()
        Return True
    End Function


    Public ReadOnly Property FieldsCount
        Get
            Return Tb.FieldCount
        End Get
    End Property

#End Region

End Class
