' Stand-in for ADO, the COM library "Microsoft ActiveX Data Objects" (namespace ADODB) that is not
' on this machine: Connection, Recordset, Fields, Field, Command, Parameters, Parameter and Stream,
' with only the members the project calls. The work is handed on to System.Data.Odbc (unixODBC and
' its drivers): ConnectionString is an ODBC connection string. The enums keep ADO's own numbers.
Imports System.Data.Odbc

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

    ''' <summary>An open ODBC connection; statements run inside the transaction begun by BeginTrans.</summary>
    Public Class Connection
        ' ADO's ExecuteOptionEnum.adExecuteNoRecords, added to Execute's options (129 = text, no records).
        Private Const adExecuteNoRecords As Integer = 128

        Public ConnectionString As String
        Public CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
        Public CommandTimeout As Integer = 30

        Friend Cn As OdbcConnection
        Friend Tx As OdbcTransaction
        ' One statement at a time on the ODBC connection, whatever the thread.
        Friend ReadOnly Lock As New Object
        ' Bytes per character of the result character set: the driver gives text column sizes in bytes.
        Friend BytesPerChar As Integer = 1

        Public Sub Open()
            Dim c As New OdbcConnection(ConnectionString)
            c.Open()
            Cn = c
            ' (every OdbcCommand is disposed: one left to the finalizer after a failed statement hangs Mono at exit)
            Using q As OdbcCommand = NewCommand("SELECT MAXLEN FROM information_schema.CHARACTER_SETS WHERE CHARACTER_SET_NAME = @@character_set_results", CommandTimeout)
                Dim v As Object = q.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then BytesPerChar = CInt(v)
            End Using
        End Sub

        Friend Function NewCommand(pText As String, pTimeout As Integer) As OdbcCommand
            If Cn Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Dim c As OdbcCommand = Cn.CreateCommand()
            c.CommandText = pText
            c.Transaction = Tx
            c.CommandTimeout = pTimeout
            Return c
        End Function

        ''' <summary>Runs the statement (or batch); gives its first result as a Recordset (closed when it has no rows), Nothing with adExecuteNoRecords.</summary>
        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Dim rs As New Recordset
            rs.CursorLocation = CursorLocation
            rs.Run(Me, NewCommand(CommandText, CommandTimeout), CommandText, CursorTypeEnum.adOpenForwardOnly, RecordsAffected)
            If Options <> -1 AndAlso (Options And adExecuteNoRecords) <> 0 Then Return Nothing
            Return rs
        End Function

        Public Sub BeginTrans()
            SyncLock Lock
                If Cn Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
                Tx = Cn.BeginTransaction()
            End SyncLock
        End Sub

        Public Sub CommitTrans()
            SyncLock Lock
                If Tx Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
                Tx.Commit()
                Tx = Nothing
            End SyncLock
        End Sub

        Public Sub RollbackTrans()
            SyncLock Lock
                If Tx Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
                Tx.Rollback()
                Tx = Nothing
            End SyncLock
        End Sub
    End Class

    ''' <summary>A column of the recordset; Value is the one of the current row.</summary>
    Public Class Field
        Private ReadOnly _Rs As Recordset
        Private ReadOnly _Ordinal As Integer
        Private ReadOnly _Name As String
        Private ReadOnly _Type As DataTypeEnum
        Private ReadOnly _DefinedSize As Integer

        Friend Sub New(pRs As Recordset, pOrdinal As Integer, pName As String, pType As DataTypeEnum, pDefinedSize As Integer)
            _Rs = pRs
            _Ordinal = pOrdinal
            _Name = pName
            _Type = pType
            _DefinedSize = pDefinedSize
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property Type As DataTypeEnum
            Get
                Return _Type
            End Get
        End Property

        Public ReadOnly Property DefinedSize As Integer
            Get
                Return _DefinedSize
            End Get
        End Property

        ''' <summary>
        ''' Read-only in this stub, unlike ADO, where Value can also be assigned to change the
        ''' current row; here it is read from the row array copied when the recordset opened, and it
        ''' throws at EOF or once closed.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return _Rs.CurrentRow()(_Ordinal)
            End Get
        End Property
    End Class

    Public Class Fields
        Friend ReadOnly List As New List(Of Field)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>By ordinal, or by name (case does not matter).</summary>
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    For Each f As Field In List
                        If String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return f
                    Next
                ElseIf CInt(Index) >= 0 AndAlso CInt(Index) < List.Count Then
                    Return List(CInt(Index))
                End If
                Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The rows of a query, all read when it opens. RecordCount is -1 for a forward-only or dynamic
    ''' server cursor (ADO does not know it there), the number of rows otherwise.
    ''' </summary>
    Public Class Recordset
        Public Source As String
        Private _CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
        Private _CursorLocationSet As Boolean
        Private _CursorType As CursorTypeEnum
        Private _Fields As New Fields
        Private _Rows As List(Of Object())
        Private _Pos As Integer

        ''' <summary>When left unset, the recordset takes its connection's at Open.</summary>
        Public Property CursorLocation As CursorLocationEnum
            Get
                Return _CursorLocation
            End Get
            Set(value As CursorLocationEnum)
                _CursorLocation = value
                _CursorLocationSet = True
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return _Fields
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                CheckOpen()
                Return _Pos >= _Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                CheckOpen()
                If _CursorLocation = CursorLocationEnum.adUseServer AndAlso (_CursorType = CursorTypeEnum.adOpenForwardOnly OrElse _CursorType = CursorTypeEnum.adOpenDynamic) Then Return -1
                Return _Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' LockType and Options are ignored here: the rows are always a read-only copy, whereas ADO
        ''' applies the lock type and options it is given.
        ''' </summary>
        Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
            If _Rows IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            ' ActiveConnection must be a Connection object: a connection string, which ADO also
            ' accepts here, fails this cast.
            Dim cn As Connection = CType(ActiveConnection, Connection)
            If Source Is Nothing Then Source = Me.Source
            If Not _CursorLocationSet Then _CursorLocation = cn.CursorLocation
            If CursorType = CursorTypeEnum.adOpenUnspecified Then CursorType = CursorTypeEnum.adOpenForwardOnly
            ' a client cursor is always static
            If _CursorLocation = CursorLocationEnum.adUseClient Then CursorType = CursorTypeEnum.adOpenStatic
            ' a statement that gives no rows leaves the recordset closed, as in ADO
            Run(cn, cn.NewCommand(CStr(Source), cn.CommandTimeout), CStr(Source), CursorType, Nothing)
        End Sub

        ''' <summary>Runs the command and reads all its results; keeps the rows of the first one that has columns.</summary>
        Friend Sub Run(pCn As Connection, pCmd As OdbcCommand, pSource As String, pCursorType As CursorTypeEnum, ByRef pRecordsAffected As Object)
            Source = pSource
            _CursorType = pCursorType
            SyncLock pCn.Lock
                ' the ODBC driver does not apply CommandTimeout: the statement is cancelled when its time runs out (0 = no limit)
                Dim limit As Threading.Timer = Nothing
                If pCmd.CommandTimeout > 0 Then limit = New Threading.Timer(AddressOf Cancel, pCmd, pCmd.CommandTimeout * 1000L, Threading.Timeout.Infinite)
                Try
                    Using c As OdbcCommand = pCmd, r As OdbcDataReader = c.ExecuteReader()
                        Do
                            If _Rows Is Nothing AndAlso r.FieldCount > 0 Then ReadResult(pCn, r)
                            While r.Read()
                            End While
                        Loop While r.NextResult()
                        r.Close()
                        pRecordsAffected = r.RecordsAffected
                    End Using
                Finally
                    If limit IsNot Nothing Then limit.Dispose()
                End Try
            End SyncLock
        End Sub

        Private Shared Sub Cancel(pCmd As Object)
            Try
                CType(pCmd, OdbcCommand).Cancel()
            Catch ex As Exception
            End Try
        End Sub

        Private Sub ReadResult(pCn As Connection, r As OdbcDataReader)
            Dim schema As DataTable = r.GetSchemaTable()
            _Fields = New Fields
            For i As Integer = 0 To r.FieldCount - 1
                Dim size As Integer = CInt(schema.Rows(i)("ColumnSize"))
                Dim t As DataTypeEnum = AdoType(CType(schema.Rows(i)("ProviderType"), OdbcType))
                Select Case t
                    Case DataTypeEnum.adChar, DataTypeEnum.adVarChar, DataTypeEnum.adLongVarChar, DataTypeEnum.adWChar, DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar
                        If size < Integer.MaxValue Then size = size \ pCn.BytesPerChar
                End Select
                _Fields.List.Add(New Field(Me, i, r.GetName(i), t, size))
            Next
            _Rows = New List(Of Object())
            While r.Read()
                Dim values(r.FieldCount - 1) As Object
                r.GetValues(values)
                _Rows.Add(values)
            End While
            _Pos = 0
        End Sub

        ''' <summary>ADO's type for an ODBC column type.</summary>
        Private Shared Function AdoType(pType As OdbcType) As DataTypeEnum
            Select Case pType
                Case OdbcType.Int : Return DataTypeEnum.adInteger
                Case OdbcType.SmallInt : Return DataTypeEnum.adSmallInt
                Case OdbcType.TinyInt : Return DataTypeEnum.adUnsignedTinyInt
                Case OdbcType.BigInt : Return DataTypeEnum.adBigInt
                Case OdbcType.Real : Return DataTypeEnum.adSingle
                Case OdbcType.Double : Return DataTypeEnum.adDouble
                Case OdbcType.Decimal, OdbcType.Numeric : Return DataTypeEnum.adNumeric
                Case OdbcType.Bit : Return DataTypeEnum.adBoolean
                Case OdbcType.Char : Return DataTypeEnum.adChar
                Case OdbcType.VarChar : Return DataTypeEnum.adVarChar
                Case OdbcType.Text : Return DataTypeEnum.adLongVarChar
                Case OdbcType.NChar : Return DataTypeEnum.adWChar
                Case OdbcType.NVarChar : Return DataTypeEnum.adVarWChar
                Case OdbcType.NText : Return DataTypeEnum.adLongVarWChar
                Case OdbcType.DateTime, OdbcType.SmallDateTime, OdbcType.Timestamp : Return DataTypeEnum.adDBTimeStamp
                Case OdbcType.Date : Return DataTypeEnum.adDBDate
                Case OdbcType.Time : Return DataTypeEnum.adDBTime
                Case OdbcType.Binary : Return DataTypeEnum.adBinary
                Case OdbcType.VarBinary : Return DataTypeEnum.adVarBinary
                Case OdbcType.Image : Return DataTypeEnum.adLongVarBinary
                Case Else : Return DataTypeEnum.adVariant
            End Select
        End Function

        Friend Function CurrentRow() As Object()
            CheckOpen()
            If _Pos >= _Rows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            Return _Rows(_Pos)
        End Function

        Private Sub CheckOpen()
            If _Rows Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        End Sub

        Public Sub MoveNext()
            CurrentRow()
            _Pos += 1
        End Sub

        Public Sub Close()
            CheckOpen()
            _Rows = Nothing
            _Fields = New Fields
        End Sub
    End Class

    Public Class Parameter
        Public Name As String
        Public Value As Object = DBNull.Value
        Friend Direction As ParameterDirection = ParameterDirection.Input

        Friend Sub New(pName As String, pDirection As ParameterDirection)
            Name = pName
            Direction = pDirection
        End Sub
    End Class

    ''' <summary>
    ''' The parameters of a command, in the order of its ? markers. A name not yet known adds a
    ''' parameter at the end. Refresh reads a stored procedure's parameters: index 0 is the return
    ''' value, the procedure's own parameters follow from 1.
    ''' </summary>
    Public Class Parameters
        Friend ReadOnly List As New List(Of Parameter)
        Private ReadOnly _Command As Command

        Friend Sub New(pCommand As Command)
            _Command = pCommand
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Parameter
            Get
                ' A name not found creates and appends an input parameter in this stub; ADO
                ' instead raises an error for a name that is not in the collection.
                If TypeOf Index Is String Then
                    For Each p As Parameter In List
                        If String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return p
                    Next
                    Dim n As New Parameter(CStr(Index), ParameterDirection.Input)
                    List.Add(n)
                    Return n
                ElseIf CInt(Index) >= 0 AndAlso CInt(Index) < List.Count Then
                    Return List(CInt(Index))
                End If
                Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            End Get
        End Property

        Public Sub Refresh()
            Dim cn As Connection = _Command.ActiveConnection
            List.Clear()
            If _Command.CommandType <> CommandTypeEnum.adCmdStoredProc Then Return
            SyncLock cn.Lock
                Using c As OdbcCommand = cn.NewCommand(_Command.CommandText, _Command.CommandTimeout)
                    c.CommandType = CommandType.StoredProcedure
                    OdbcCommandBuilder.DeriveParameters(c)
                    List.Add(New Parameter("RETURN_VALUE", ParameterDirection.ReturnValue))
                    For Each p As OdbcParameter In c.Parameters
                        If p.Direction <> ParameterDirection.ReturnValue Then List.Add(New Parameter(p.ParameterName, p.Direction))
                    Next
                End Using
            End SyncLock
        End Sub
    End Class

    ''' <summary>A statement with ? markers, or a stored procedure (adCmdStoredProc), run on ActiveConnection.</summary>
    Public Class Command
        Public CommandText As String
        Public CommandType As CommandTypeEnum = CommandTypeEnum.adCmdUnknown
        Public ActiveConnection As Connection
        Public Prepared As Boolean
        Public CommandTimeout As Integer = 30
        Private ReadOnly _Parameters As Parameters

        Public Sub New()
            _Parameters = New Parameters(Me)
        End Sub

        Public ReadOnly Property Parameters As Parameters
            Get
                Return _Parameters
            End Get
        End Property

        ''' <summary>Runs the command with the parameters' values; gives its first result as a Recordset (closed when it has no rows).</summary>
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
            ' The Parameters and Options arguments are ignored, unlike ADO, where Parameters is an
            ' array of values for the command's parameters; here the values come only from the
            ' collection.
            Dim text As String = CommandText
            Dim args As New List(Of Parameter)
            For Each p As Parameter In _Parameters.List
                If p.Direction <> ParameterDirection.ReturnValue Then args.Add(p)
            Next
            If CommandType = CommandTypeEnum.adCmdStoredProc Then
                text = "{call " & CommandText & "(" & String.Join(", ", args.Select(Function(p) "?")) & ")}"
            End If
            Dim c As OdbcCommand = ActiveConnection.NewCommand(text, CommandTimeout)
            For Each p As Parameter In args
                ' Every parameter is sent as input with its value: output parameters and the
                ' return value are not written back into the collection after the call, as ADO
                ' does.
                c.Parameters.Add(New OdbcParameter(p.Name, If(p.Value, DBNull.Value)))
            Next
            Dim rs As New Recordset
            rs.CursorLocation = ActiveConnection.CursorLocation
            rs.Run(ActiveConnection, c, CommandText, CursorTypeEnum.adOpenForwardOnly, RecordsAffected)
            Return rs
        End Function
    End Class

    ''' <summary>Bytes kept in memory until SaveToFile writes them.</summary>
    Public Class Stream
        Public Type As StreamTypeEnum = StreamTypeEnum.adTypeText
        Private _Data As IO.MemoryStream

        Public Sub Open()
            If _Data IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            _Data = New IO.MemoryStream
        End Sub

        ''' <summary>
        ''' Type is not checked, so bytes are written to a text stream too, whereas ADO accepts
        ''' Write only on an adTypeBinary stream and needs WriteText on a text one.
        ''' </summary>
        Public Sub Write(Buffer As Object)
            Dim b() As Byte = CType(Buffer, Byte())
            Data().Write(b, 0, b.Length)
        End Sub

        Public Sub SaveToFile(FileName As String, Optional Options As SaveOptionsEnum = SaveOptionsEnum.adSaveCreateNotExist)
            If Options = SaveOptionsEnum.adSaveCreateNotExist AndAlso IO.File.Exists(FileName) Then Throw New IO.IOException("Write to file failed: " & FileName & " exists.")
            IO.File.WriteAllBytes(FileName, Data().ToArray())
        End Sub

        Public Sub Close()
            Data()
            _Data = Nothing
        End Sub

        Private Function Data() As IO.MemoryStream
            If _Data Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Return _Data
        End Function
    End Class
End Namespace
