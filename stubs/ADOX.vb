' Stand-in for ADOX, the COM library "Microsoft ADO Ext. for DDL and Security" (namespace ADOX),
' which is not on this machine: a Catalog over an ADODB stand-in Connection, its Tables, a table's
' Columns and Indexes, with only the members the project calls. The catalog of the connection's
' current database is read from INFORMATION_SCHEMA; renaming a column runs ALTER TABLE.
Imports System.Data.Odbc

Namespace ADOX
    Friend Module Schema
        ''' <summary>The first column of each row of a query on the catalog, the values passed as parameters.</summary>
        Function Names(pCn As ADODB.Connection, pSql As String, ParamArray pValues() As Object) As List(Of String)
            Dim ret As New List(Of String)
            SyncLock pCn.Lock
                Using c As OdbcCommand = pCn.NewCommand(pSql, pCn.CommandTimeout)
                    For Each v As Object In pValues
                        c.Parameters.Add(New OdbcParameter("p" & c.Parameters.Count, v))
                    Next
                    Using r As OdbcDataReader = c.ExecuteReader()
                        While r.Read()
                            ret.Add(r.GetString(0))
                        End While
                    End Using
                End Using
            End SyncLock
            Return ret
        End Function

        Function QuoteName(pName As String) As String
            Return "`" & pName.Replace("`", "``") & "`"
        End Function

        ''' <summary>The item of the list by ordinal, or by name (case does not matter).</summary>
        Function Find(Of T)(pList As List(Of T), pIndex As Object, pName As Func(Of T, String)) As T
            If TypeOf pIndex Is String Then
                For Each x As T In pList
                    If String.Equals(pName(x), CStr(pIndex), StringComparison.OrdinalIgnoreCase) Then Return x
                Next
            ElseIf CInt(pIndex) >= 0 AndAlso CInt(pIndex) < pList.Count Then
                Return pList(CInt(pIndex))
            End If
            ' A name or ordinal that is not found raises a .NET IndexOutOfRangeException here.
            ' ADOX raises a COM error for the same case.
            Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
        End Function
    End Module

    Public Class Catalog
        Private _Cn As ADODB.Connection
        Private _Tables As Tables

        Public Property ActiveConnection As Object
            Get
                Return _Cn
            End Get
            Set(value As Object)
                ' Only an ADODB.Connection is accepted here; the ADOX Catalog also takes a
                ' connection string, which this cast rejects.
                _Cn = CType(value, ADODB.Connection)
                _Tables = Nothing
            End Set
        End Property

        ''' <summary>The tables and views of the current database, read once.</summary>
        Public ReadOnly Property Tables As Tables
            Get
                ' The list is read once and reused until ActiveConnection is set again, so tables
                ' created or dropped afterwards are not seen. The ADOX Tables collection can be
                ' refreshed instead.
                If _Tables Is Nothing Then
                    If _Cn Is Nothing Then Throw New InvalidOperationException("The catalog has no active connection.")
                    _Tables = New Tables(_Cn)
                End If
                Return _Tables
            End Get
        End Property
    End Class

    Public Class Tables
        Private ReadOnly _List As New List(Of Table)

        Friend Sub New(pCn As ADODB.Connection)
            For Each n As String In Schema.Names(pCn, "SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() ORDER BY TABLE_NAME")
                _List.Add(New Table(pCn, n))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Table
            Get
                Return Schema.Find(_List, Index, Function(t) t.Name)
            End Get
        End Property
    End Class

    Public Class Table
        Private ReadOnly _Cn As ADODB.Connection
        Private ReadOnly _Name As String
        Private _Columns As Columns
        Private _Indexes As List(Of Index)

        Friend Sub New(pCn As ADODB.Connection, pName As String)
            _Cn = pCn
            _Name = pName
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                If _Columns Is Nothing Then _Columns = New Columns(_Cn, _Name)
                Return _Columns
            End Get
        End Property

        Public ReadOnly Property Indexes As List(Of Index)
            Get
                ' This is a plain List, so it can be indexed only by ordinal, and each Index
                ' carries only its name. ADOX gives an Indexes collection that can also be looked
                ' up by name.
                If _Indexes Is Nothing Then
                    _Indexes = New List(Of Index)
                    For Each n As String In Schema.Names(_Cn, "SELECT DISTINCT INDEX_NAME FROM information_schema.STATISTICS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = ? ORDER BY INDEX_NAME", _Name)
                        _Indexes.Add(New Index(n))
                    Next
                End If
                Return _Indexes
            End Get
        End Property
    End Class

    Public Class Columns
        Private ReadOnly _List As New List(Of Column)

        Friend Sub New(pCn As ADODB.Connection, pTable As String)
            For Each n As String In Schema.Names(pCn, "SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = ? ORDER BY ORDINAL_POSITION", pTable)
                _List.Add(New Column(pCn, pTable, n))
            Next
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Column
            Get
                Return Schema.Find(_List, Index, Function(c) c.Name)
            End Get
        End Property
    End Class

    Public Class Column
        Private ReadOnly _Cn As ADODB.Connection
        Private ReadOnly _Table As String
        Private _Name As String

        Friend Sub New(pCn As ADODB.Connection, pTable As String, pName As String)
            _Cn = pCn
            _Table = pTable
            _Name = pName
        End Sub

        ''' <summary>Setting it renames the column in its table.</summary>
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                If value = _Name Then Return
                _Cn.Execute("ALTER TABLE " & Schema.QuoteName(_Table) & " RENAME COLUMN " & Schema.QuoteName(_Name) & " TO " & Schema.QuoteName(value))
                _Name = value
            End Set
        End Property
    End Class

    Public Class Index
        Private ReadOnly _Name As String

        Friend Sub New(pName As String)
            _Name = pName
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
    End Class
End Namespace
