Imports System.Data.Odbc

Public Class ADONET_ODBCRecordset
    Public Class Field
        Public Name As String
        Public Type As String
        Public Value As Object
    End Class
    Public Class FieldsCollection
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Default Public ReadOnly Property Item(pIndex As Object) As Field
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
    Public ReadOnly Fields As FieldsCollection
    Public DataReader As OdbcDataReader
    Default Public ReadOnly Property Item(pIndex As Integer) As Field
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property EOF As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Function Open(pReqSql As String, pCnx As OdbcConnection, pTrans As OdbcTransaction) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function Open(pCommand As OdbcCommand) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function MoveNext() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function Close() As Boolean
        Throw New NotImplementedException()
    End Function
End Class
