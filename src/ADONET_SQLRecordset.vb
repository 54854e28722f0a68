' Wraps a SqlDataReader in a cursor that is read through EOF, MoveNext and Item. Open runs the
' query on the given connection, or on DefaultCnx when none is passed, and already moves onto the
' first row. Callers can therefore read Item right after Open, loop while EOF is false and call
' MoveNext at the end of each pass. When K is set, Item returns each field as a decrypted string
' instead of its raw value. Close closes only the reader.
Imports System.Data.SqlClient

Public Class ADONET_SQLRecordset
    Private _EOF As Boolean = True
    ''' <summary>
    ''' Becomes true once Read has returned false, so later MoveNext calls only keep EOF set and do
    ''' not call Read again.
    ''' </summary>
    Private _LastRec As Boolean = False
    Private Tb As SqlDataReader
    Public LastError As String = ""

    Private _K As String = ""

    Public DefaultCnx As SqlClient.SqlConnection = Nothing

    'Clé de déchiffrement
    Public WriteOnly Property K()
        Set(value)
            _K = Value
        End Set
    End Property

    Public ReadOnly Property EOF
        Get
            Return _EOF
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pFieldName As String)
        Get
            ' With no key the raw typed field value is returned; otherwise the value is turned
            ' into a string and decrypted, so callers always get strings.
            If _K = "" Then
                Return Tb.Item(pFieldName)
            End If
            Return ObsaTix.Objets.StrDecrypt(Tb.Item(pFieldName).ToString, _K, False)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal pIndexField As Integer)
        Get
            If _K = "" Then
                Return Tb.Item(pIndexField)
            End If
            Return ObsaTix.Objets.StrDecrypt(Tb.Item(pIndexField).ToString, _K, False)
        End Get
    End Property

    Public Function Open(ByVal pReqSql As String, Optional ByVal pCnx As SqlConnection = Nothing) As Boolean
        Dim R As SqlCommand

        If (pCnx Is Nothing) Then
            R = New SqlCommand(pReqSql, DefaultCnx)
        Else
            R = New SqlCommand(pReqSql, pCnx)
        End If
        Tb = R.ExecuteReader()
        If Tb.HasRows Then
            _EOF = False
            _LastRec = False
            ' Positions on the first row here, so a caller must not call MoveNext before reading
            ' the first record.
            MoveNext()
        Else
            _EOF = True
        End If
        Return True
    End Function

    Public Function Open(ByVal pCnx As SqlConnection, pReqSql As String) As Boolean
        Return Open(pReqSql, pCnx)
    End Function

    Public Function MoveNext() As Boolean
        If _LastRec Then
            _EOF = True
        Else
            ' Read returns false when it moves past the last row, so EOF becomes true at that same
            ' call.
            _LastRec = Not (Tb.Read())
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
End Class
