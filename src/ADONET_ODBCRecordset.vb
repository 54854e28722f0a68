Imports System.Data.Odbc

''' <summary>
''' Forward-only reader over one ODBC query. Open already positions on the first row, so callers
''' loop While Not EOF, read Fields / Item, then call MoveNext.
''' </summary>
Public Class ADONET_ODBCRecordset
    Private _EOF As Boolean = True
    Private _LastRec As Boolean = False
    ' The first Read is made when a value or MoveNext first needs it, so that DataReader, handed
    ' on right after Open (RecordSetToDataTable), still holds the first row.
    Private _FirstReadDone As Boolean = False
    Private _Schema As DataTable = Nothing

    Public DataReader As OdbcDataReader
    Public ReadOnly Fields As FieldsCollection

    ''' <summary>
    ''' One column at the current row. Value is read from the row the recordset is on when it is
    ''' asked, DBNull for NULL.
    ''' </summary>
    Public Class Field
        Private _Rs As ADONET_ODBCRecordset
        Private _Index As Integer
        Public Name As String
        Public Type As String

        Friend Sub New(pRs As ADONET_ODBCRecordset, pIndex As Integer)
            _Rs = pRs
            _Index = pIndex
            Name = pRs.DataReader.GetName(pIndex)
            Type = pRs.SqlTypeName(pIndex)
        End Sub

        Public ReadOnly Property Value As Object
            Get
                _Rs.FirstRead()
                Return _Rs.DataReader.GetValue(_Index)
            End Get
        End Property
    End Class

    Public Class FieldsCollection
        Private _Rs As ADONET_ODBCRecordset

        Friend Sub New(pRs As ADONET_ODBCRecordset)
            _Rs = pRs
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Rs.DataReader.FieldCount
            End Get
        End Property

        ''' <summary>By position (from 0) or by column name.</summary>
        Default Public ReadOnly Property Item(pIndex As Object) As Field
            Get
                If TypeOf pIndex Is String Then
                    Return New Field(_Rs, _Rs.DataReader.GetOrdinal(pIndex))
                End If
                Return New Field(_Rs, pIndex)
            End Get
        End Property
    End Class

    Public Sub New()
        Fields = New FieldsCollection(Me)
    End Sub

    Default Public ReadOnly Property Item(pIndex As Integer) As Field
        Get
            Return Fields(pIndex)
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return _EOF
        End Get
    End Property

    Public Function Open(pReqSql As String, pCnx As OdbcConnection, pTrans As OdbcTransaction) As Boolean
        Return Open(New OdbcCommand(pReqSql, pCnx, pTrans))
    End Function

    Public Function Open(pCommand As OdbcCommand) As Boolean
        DataReader = pCommand.ExecuteReader()
        _Schema = Nothing
        _FirstReadDone = False
        ' HasRows leaves the reader before the first row: its next Read gives that row.
        _EOF = Not DataReader.HasRows
        _LastRec = _EOF
        Return True
    End Function

    Public Function MoveNext() As Boolean
        FirstRead()
        ' _LastRec is set once Read has returned False. After that MoveNext only keeps EOF
        ' true and never reads again.
        If _LastRec Then
            _EOF = True
        Else
            _LastRec = Not (DataReader.Read())
            _EOF = _LastRec
        End If
        Return True
    End Function

    ''' <summary>
    ''' This closes the reader only, not the connection it ran on.
    ''' </summary>
    Public Function Close() As Boolean
        DataReader.Close()
        Return True
    End Function

    Private Sub FirstRead()
        If Not _FirstReadDone Then
            _FirstReadDone = True
            If Not _EOF Then DataReader.Read()
        End If
    End Sub

    ''' <summary>
    ''' The column's type as CREATE TABLE takes it: the driver's name in capitals (the driver
    ''' gives it in lower case), with the size for character and binary types (VARCHAR(20)) and
    ''' precision and scale for DECIMAL / NUMERIC. The size is the driver's ColumnSize, which
    ''' counts bytes.
    ''' </summary>
    Friend Function SqlTypeName(pIndex As Integer) As String
        Dim TypeName As String = DataReader.GetDataTypeName(pIndex).ToUpper
        If _Schema Is Nothing Then _Schema = DataReader.GetSchemaTable()
        Dim Col As DataRow = _Schema.Rows(pIndex)

        If TypeName.Contains("CHAR") OrElse TypeName.Contains("BINARY") Then
            Return TypeName & "(" & Col("ColumnSize").ToString & ")"
        ElseIf TypeName = "DECIMAL" OrElse TypeName = "NUMERIC" Then
            Return TypeName & "(" & Col("NumericPrecision").ToString & "," & Col("NumericScale").ToString & ")"
        End If
        Return TypeName
    End Function
End Class
