Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The server side of one SqlClient connection, for ADONET_SQLRecordset: just enough of
''' TDS, SQL Server's protocol, on a loopback port. Pre-login without encryption, any login taken,
''' then each SQL batch is kept in Batches and answered with one NVARCHAR column holding pValues.
''' </summary>
Public Class TdsPeer
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Batches As New List(Of String)

    Public Sub New(pColumn As String, ParamArray pValues As String())
        Listener.Start()
        Threading.Tasks.Task.Run(Sub() Serve(pColumn, pValues))
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=127.0.0.1," & CType(Listener.LocalEndpoint, IPEndPoint).Port & ";User ID=u;Password=p;Pooling=false"
        End Get
    End Property

    Private Sub Serve(pColumn As String, pValues As String())
        Using c = Listener.AcceptTcpClient(), s = c.GetStream()
            Listener.Stop()
            Read(s)
            ' Pre-login: VERSION 15.0 and ENCRYPTION "not supported", each an entry of the list then its data.
            Send(s, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
            Read(s)
            ' LOGINACK: interface SQL, TDS 7.4, program name, program version; then DONE.
            Dim prog = Encoding.Unicode.GetBytes("TdsPeer")
            Dim r As New List(Of Byte) From {&HAD, CByte(10 + prog.Length), 0, 1, &H74, 0, 0, 4, CByte(prog.Length \ 2)}
            r.AddRange(prog)
            r.AddRange({15, 0, 0, 0})
            Send(s, r.Concat(Done(0)).ToArray())
            Dim batch = Read(s)
            While batch IsNot Nothing
                ' The text follows ALL_HEADERS, whose first 4 bytes give its length.
                Dim skip = BitConverter.ToInt32(batch, 0)
                Batches.Add(Encoding.Unicode.GetString(batch, skip, batch.Length - skip))
                ' COLMETADATA: 1 column, user type 0, nullable, NVARCHAR(4000) in Latin1_General, name.
                r = New List(Of Byte) From {&H81, 1, 0, 0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, CByte(pColumn.Length)}
                r.AddRange(Encoding.Unicode.GetBytes(pColumn))
                For Each v In pValues
                    Dim b = Encoding.Unicode.GetBytes(v)
                    r.Add(&HD1)
                    r.AddRange(BitConverter.GetBytes(CShort(b.Length)))
                    r.AddRange(b)
                Next
                Send(s, r.Concat(Done(pValues.Length)).ToArray())
                batch = Read(s)
            End While
        End Using
    End Sub

    ''' <summary>DONE with a row count, as after a SELECT.</summary>
    Private Shared Function Done(pRows As Long) As Byte()
        Return New Byte() {&HFD, &H10, 0, &HC1, 0}.Concat(BitConverter.GetBytes(pRows)).ToArray()
    End Function

    ''' <summary>One message of the client, its packets joined without their headers; Nothing once it has gone.</summary>
    Private Shared Function Read(s As NetworkStream) As Byte()
        Dim msg As New List(Of Byte), head(7) As Byte
        Do
            If Not Fill(s, head) Then Return Nothing
            Dim body(head(2) * 256 + head(3) - 9) As Byte
            Fill(s, body)
            msg.AddRange(body)
        Loop Until (head(1) And 1) = 1
        Return msg.ToArray()
    End Function

    Private Shared Function Fill(s As NetworkStream, pBuffer As Byte()) As Boolean
        Dim n = 0
        While n < pBuffer.Length
            Dim k = s.Read(pBuffer, n, pBuffer.Length - n)
            If k = 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ''' <summary>A reply in one packet: tabular result, end of message.</summary>
    Private Shared Sub Send(s As NetworkStream, pPayload As Byte())
        Dim n = pPayload.Length + 8
        s.Write({4, 1, CByte(n \ 256), CByte(n Mod 256), 0, 0, 1, 0}, 0, 8)
        s.Write(pPayload, 0, pPayload.Length)
    End Sub
End Class
