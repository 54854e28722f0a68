Namespace ADODB
    Public Enum DataTypeEnum
        adEmpty = 0
        adTinyInt = 16
        adSmallInt = 2
        adInteger = 3
        adBigInt = 20
        adUnsignedTinyInt = 17
        adUnsignedSmallInt = 18
        adUnsignedInt = 19
        adUnsignedBigInt = 21
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adDecimal = 14
        adNumeric = 131
        adBoolean = 11
        adVariant = 12
        adDate = 7
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adBSTR = 8
        adChar = 129
        adVarChar = 200
        adLongVarChar = 201
        adWChar = 130
        adVarWChar = 202
        adLongVarWChar = 203
        adBinary = 128
        adVarBinary = 204
        adLongVarBinary = 205
        adVarNumeric = 139
        adPropVariant = 138
        adArray = 8192
    End Enum
    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum
    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum
    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum
    Public Enum CommandTypeEnum
        adCmdUnspecified = -1
        adCmdText = 1
        adCmdTable = 2
        adCmdStoredProc = 4
        adCmdUnknown = 8
    End Enum
    Public Enum StreamTypeEnum
        adTypeBinary = 1
        adTypeText = 2
    End Enum
    Public Enum SaveOptionsEnum
        adSaveCreateNotExist = 1
        adSaveCreateOverWrite = 2
    End Enum
    Public Class Connection
        Public ConnectionString As String
        Public CursorLocation As CursorLocationEnum
        Public CommandTimeout As Integer = 30
        Public Sub Open()
            Throw New NotImplementedException()
        End Sub
        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Throw New NotImplementedException()
        End Function
        Public Sub BeginTrans()
            Throw New NotImplementedException()
        End Sub
        Public Sub CommitTrans()
            Throw New NotImplementedException()
        End Sub
        Public Sub RollbackTrans()
            Throw New NotImplementedException()
        End Sub
    End Class
    Public Class Field
        Public Name As String
        Public Value As Object
        Public Type As DataTypeEnum
        Public DefinedSize As Integer
    End Class
    Public Class Fields
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
    Public Class Recordset
        Public Source As String
        Public CursorLocation As CursorLocationEnum
        Public ReadOnly Fields As Fields
        Public ReadOnly Property EOF As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property RecordCount As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
            Throw New NotImplementedException()
        End Sub
        Public Sub MoveNext()
            Throw New NotImplementedException()
        End Sub
        Public Sub Close()
            Throw New NotImplementedException()
        End Sub
    End Class
    Public Class Parameter
        Public Name As String
        Public Value As Object
    End Class
    Public Class Parameters
        Default Public ReadOnly Property Item(Index As Object) As Parameter
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Refresh()
            Throw New NotImplementedException()
        End Sub
    End Class
    Public Class Command
        Public CommandText As String
        Public CommandType As CommandTypeEnum
        Public ActiveConnection As Connection
        Public Prepared As Boolean
        Public CommandTimeout As Integer = 30
        Public ReadOnly Parameters As Parameters
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Throw New NotImplementedException()
        End Function
    End Class
    Public Class Stream
        Public Type As StreamTypeEnum
        Public Sub Open()
            Throw New NotImplementedException()
        End Sub
        Public Sub Write(Buffer As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SaveToFile(FileName As String, Optional Options As SaveOptionsEnum = SaveOptionsEnum.adSaveCreateNotExist)
            Throw New NotImplementedException()
        End Sub
        Public Sub Close()
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
Namespace ADOX
    Public Class Catalog
        Public ActiveConnection As Object
        Public ReadOnly Tables As Tables
    End Class
    Public Class Tables
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Table
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
    Public Class Table
        Public Name As String
        Public ReadOnly Columns As Columns
        Public ReadOnly Indexes As List(Of Index)
    End Class
    Public Class Columns
        Default Public ReadOnly Property Item(Index As Object) As Column
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
    Public Class Column
        Public Name As String
    End Class
    Public Class Index
        Public Name As String
    End Class
End Namespace
