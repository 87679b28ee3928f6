' Stand-in for SQL Server, used because SQL Server can't be had here: TDS packets, reading of
' request bodies and writing of reply tokens.
Imports System.IO
Imports System.Text

''' <summary>Whole TDS messages over one socket stream (8-byte packet headers).</summary>
Public Class TdsStream
    Private ReadOnly s As Stream
    Private packetId As Byte
    Public PacketSize As Integer = 4096

    Public Sub New(s As Stream)
        Me.s = s
    End Sub

    ''' <summary>Reads one message (all its packets); Nothing when the client has gone.</summary>
    Public Function Read(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim h(7) As Byte
        Dim first = True
        Do
            If Not Fill(h) Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim body((CInt(h(2)) << 8 Or h(3)) - 9) As Byte
            If Not Fill(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function Fill(b As Byte()) As Boolean
        Try
            s.ReadExactly(b, 0, b.Length)
            Return True
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            Return False
        End Try
    End Function

    Public Function Pending() As Boolean
        Return DirectCast(s, Net.Sockets.NetworkStream).DataAvailable
    End Function

    ''' <summary>Sends one message, cut into packets of the agreed size.</summary>
    Public Sub Send(type As Byte, data As Byte())
        Dim off = 0
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - off)
            Dim pk(n + 7) As Byte
            pk(0) = type
            pk(1) = CByte(If(off + n >= data.Length, 1, 0))
            pk(2) = CByte((n + 8) >> 8) : pk(3) = CByte((n + 8) And 255)
            pk(5) = 51
            packetId = CByte((packetId + 1) And 255) : pk(6) = packetId
            Buffer.BlockCopy(data, off, pk, 8, n)
            s.Write(pk, 0, pk.Length)
            off += n
        Loop While off < data.Length
        s.Flush()
    End Sub
End Class

''' <summary>Little-endian reader over a request body.</summary>
Public Class Buf
    Public ReadOnly D As Byte()
    Public P As Integer

    Public Sub New(d As Byte())
        Me.D = d
    End Sub

    Public Function U8() As Byte
        P += 1 : Return D(P - 1)
    End Function
    Public Function U16() As Integer
        P += 2 : Return BitConverter.ToUInt16(D, P - 2)
    End Function
    Public Function I32() As Integer
        P += 4 : Return BitConverter.ToInt32(D, P - 4)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(D, P, r, 0, n) : P += n
        Return r
    End Function
    ''' <summary>Unsigned little-endian integer of n bytes.</summary>
    Public Function UInt(n As Integer) As Long
        Dim v As Long = 0
        For k = n - 1 To 0 Step -1
            v = v << 8 Or D(P + k)
        Next
        P += n
        Return v
    End Function
    Public Function Ucs2(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function
    ''' <summary>A PLP body (MAX types): chunks up to the terminator; Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        If BitConverter.ToUInt64(D, P) = UInt64.MaxValue Then P += 8 : Return Nothing
        P += 8
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(D, P, n) : P += n
        Loop
    End Function
End Class

''' <summary>Builds reply tokens (little-endian).</summary>
Public Class Tok
    Inherits BinaryWriter

    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS

    Public Sub New()
        MyBase.New(New MemoryStream())
    End Sub

    Public ReadOnly Property Ms As MemoryStream
        Get
            Return DirectCast(BaseStream, MemoryStream)
        End Get
    End Property

    Public Sub B(v As Integer)
        Write(CByte(v))
    End Sub
    Public Sub U16(v As Integer)
        Write(CUShort(v))
    End Sub
    ''' <summary>n low bytes of v.</summary>
    Public Sub UInt(v As Long, n As Integer)
        For k = 0 To n - 1
            B(CInt((v >> (8 * k)) And 255))
        Next
    End Sub
    Public Sub BVar(s As String)
        B(s.Length) : Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub USVar(s As String)
        U16(s.Length) : Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub Plp(data As Byte())
        Write(CULng(data.Length))
        If data.Length > 0 Then Write(data.Length) : Write(data)
        Write(0)
    End Sub

    ''' <summary>A token with a 2-byte length before its body.</summary>
    Public Sub Token(id As Integer, body As Tok)
        B(id) : U16(CInt(body.Ms.Length)) : Write(body.Ms.ToArray())
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim t As New Tok
        t.B(type) : t.BVar(newValue) : t.BVar(oldValue)
        Token(&HE3, t)
    End Sub

    ''' <summary>DONE (FD), DONEPROC (FE) or DONEINPROC (FF).</summary>
    Public Sub Done(id As Integer, status As Integer, curCmd As Integer, count As Long)
        B(id) : U16(status) : U16(curCmd) : Write(count)
    End Sub

    Public Sub ErrorToken(message As String)
        Dim t As New Tok
        t.Write(50000) : t.B(1) : t.B(16)
        t.USVar(If(message.Length > 4000, message.Substring(0, 4000), message))
        t.BVar("SqlServerStandIn") : t.BVar("") : t.Write(1)
        Token(&HAA, t)
    End Sub

    Public Function Bytes() As Byte()
        Flush()
        Return Ms.ToArray()
    End Function
End Class
