' STAND-IN for SQL Server, which can't be had here: listens on 127.0.0.1:1433, speaks as much
' TDS 7.4 as System.Data.SqlClient sends (pre-login without encryption, login, SQL batches, RPC)
' and hands every statement to SQLite. A call of a stored procedure P with @a, @b is run as
' INSERT INTO [P] (a, b) VALUES (@a, @b). Usage: SqlServer.exe <database file> <schema.sql>
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

Module SqlServer

    Private RutaBD As String
    Private ReadOnly Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H0}
    Private ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    ''' <summary>
    ''' The packet size is always 4096, sent as both the new and the old value at login, whatever
    ''' size the client asked for; SQL Server uses the size the client requests.
    ''' </summary>
    Private Const TamPaquete As Integer = 4096

    Sub Main(ByVal args As String())
        RutaBD = args(0)
        If Not File.Exists(RutaBD) Then
            Using cn As SqliteConnection = Abrir(), cmd As New SqliteCommand(File.ReadAllText(args(1)), cn)
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim escucha As New TcpListener(IPAddress.Loopback, 1433)
        escucha.Start()
        Do
            Dim cliente As TcpClient = escucha.AcceptTcpClient()
            Dim hilo As New Threading.Thread(Sub() Atender(cliente))
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub

    Private Function Abrir() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & RutaBD & ";Version=3;Default Timeout=30")
        cn.Open()
        Return cn
    End Function

    Private Sub Atender(ByVal cliente As TcpClient)
        Try
            Using red As NetworkStream = cliente.GetStream(), bd As SqliteConnection = Abrir()
                Do
                    Dim tipo As Byte
                    Dim m As Byte() = LeerMensaje(red, tipo)
                    If m Is Nothing Then Exit Do
                    Dim r As New BinaryWriter(New MemoryStream())
                    Select Case tipo
                        Case &H12 ' pre-login: version, no encryption, instance ok, no MARS
                            r.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case &H10 ' login7: accepted as it comes
                            ' The database change always reports master, even when the login names
                            ' another database. SQL Server switches to the database named, while
                            ' here every connection uses the one SQLite file.
                            CambioEntorno(r, 1, Txt("app"), Txt("master"))
                            CambioEntorno(r, 7, New Byte() {5}.Concat(Intercalacion).ToArray(), New Byte() {0})
                            CambioEntorno(r, 4, Txt(TamPaquete.ToString()), Txt(TamPaquete.ToString()))
                            Dim ack As Byte() = Encoding.Unicode.GetBytes("SqlServer")
                            r.Write(CByte(&HAD)) : r.Write(CUShort(10 + ack.Length)) : r.Write(CByte(1))
                            r.Write(New Byte() {&H74, 0, 0, 4, CByte(ack.Length \ 2)}) : r.Write(ack)
                            r.Write(New Byte() {15, 0, 7, &HD0})
                            Hecho(r, &HFD, 0, 0)
                        Case &H1 ' SQL batch
                            Dim p As Integer = BitConverter.ToInt32(m, 0)
                            Ejecutar(bd, r, Encoding.Unicode.GetString(m, p, m.Length - p), New List(Of SqliteParameter), False)
                        Case &H3 ' RPC
                            Llamada(bd, r, m)
                        Case Else ' attention and anything else: acknowledged
                            Hecho(r, &HFD, &H20, 0)
                    End Select
                    Enviar(red, If(tipo = &H12, CByte(&H12), CByte(4)), CType(r.BaseStream, MemoryStream).ToArray())
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        End Try
    End Sub

    Private Function LeerMensaje(ByVal red As Stream, ByRef tipo As Byte) As Byte()
        Dim m As New MemoryStream()
        Dim cab(7) As Byte
        Do
            If Not Leer(red, cab, 8) Then Return Nothing
            tipo = cab(0)
            Dim datos(cab(2) * 256 + cab(3) - 9) As Byte
            If Not Leer(red, datos, datos.Length) Then Return Nothing
            m.Write(datos, 0, datos.Length)
        Loop Until (cab(1) And 1) = 1
        Return m.ToArray()
    End Function

    Private Function Leer(ByVal red As Stream, ByVal b As Byte(), ByVal n As Integer) As Boolean
        Dim hecho As Integer = 0
        While hecho < n
            Dim k As Integer = red.Read(b, hecho, n - hecho)
            If k <= 0 Then Return False
            hecho += k
        End While
        Return True
    End Function

    Private Sub Enviar(ByVal red As Stream, ByVal tipo As Byte, ByVal datos As Byte())
        Dim pos As Integer = 0, num As Byte = 1
        Do
            Dim n As Integer = Math.Min(TamPaquete - 8, datos.Length - pos)
            Dim ultimo As Boolean = pos + n >= datos.Length
            red.Write(New Byte() {tipo, If(ultimo, CByte(1), CByte(0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, num, 0}, 0, 8)
            red.Write(datos, pos, n)
            pos += n : num = CByte((num + 1) Mod 256)
            If ultimo Then Exit Do
        Loop
    End Sub

    Private Function Txt(ByVal s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Sub CambioEntorno(ByVal r As BinaryWriter, ByVal tipo As Byte, ByVal nuevo As Byte(), ByVal viejo As Byte())
        r.Write(CByte(&HE3)) : r.Write(CUShort(1 + nuevo.Length + viejo.Length)) : r.Write(tipo)
        r.Write(nuevo) : r.Write(viejo)
    End Sub

    Private Sub Hecho(ByVal r As BinaryWriter, ByVal token As Byte, ByVal estado As UShort, ByVal filas As Long)
        r.Write(token) : r.Write(estado) : r.Write(CUShort(&HC1)) : r.Write(filas)
    End Sub

    ' RPC: sp_executesql (statement, declarations, then the values) or a stored procedure.
    Private Sub Llamada(ByVal bd As SqliteConnection, ByVal r As BinaryWriter, ByVal m As Byte())
        Dim l As New BinaryReader(New MemoryStream(m))
        l.ReadBytes(l.ReadInt32() - 4)
        Dim nombre As String = Nothing
        Dim largo As UShort = l.ReadUInt16()
        If largo = &HFFFF Then l.ReadUInt16() Else nombre = Encoding.Unicode.GetString(l.ReadBytes(largo * 2))
        l.ReadUInt16()
        Dim valores As New List(Of SqliteParameter)
        While l.BaseStream.Position < m.Length
            Dim nom As String = Encoding.Unicode.GetString(l.ReadBytes(l.ReadByte() * 2))
            l.ReadByte()
            valores.Add(New SqliteParameter(nom, LeerValor(l)))
        End While
        Dim sql As String
        If nombre Is Nothing OrElse nombre.ToLower().EndsWith("sp_executesql") Then
            sql = CStr(valores(0).Value)
            valores.RemoveRange(0, Math.Min(2, valores.Count))
        Else
            Dim cols As New List(Of String)
            For Each v As SqliteParameter In valores
                cols.Add(v.ParameterName.TrimStart("@"c))
            Next
            sql = "INSERT INTO [" & nombre.Split("."c).Last().Trim("["c, "]"c) & "] ([" & String.Join("], [", cols) &
                  "]) VALUES (@" & String.Join(", @", cols) & ")"
        End If
        Ejecutar(bd, r, sql, valores, True)
    End Sub

    Private Function LeerValor(ByVal l As BinaryReader) As Object
        Dim tipo As Byte = l.ReadByte()
        Select Case tipo
            Case &H26, &H6D, &H68, &H6F ' INTN, FLTN, BITN, DATETIMN
                l.ReadByte()
                Dim n As Byte = l.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b As Byte() = l.ReadBytes(n)
                If tipo = &H6D Then Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                ' A datetime parameter reaches SQLite as text to the second, so its milliseconds
                ' are lost; SQL Server keeps datetime to about a third of a millisecond.
                If tipo = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10 / 3.0).ToString("yyyy-MM-dd HH:mm:ss")
                Dim v As Long = 0
                For i As Integer = n - 1 To 0 Step -1
                    v = v * 256 + b(i)
                Next
                Return If(n < 8 AndAlso b(n - 1) >= 128, v - (1L << (8 * n)), v)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' n/var/char, var/binary
                Dim max As UShort = l.ReadUInt16()
                If tipo <> &HA5 AndAlso tipo <> &HAD Then l.ReadBytes(5)
                Dim b As Byte()
                If max = &HFFFF Then
                    If l.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream()
                    Do
                        Dim k As Integer = l.ReadInt32()
                        If k = 0 Then Exit Do
                        ms.Write(l.ReadBytes(k), 0, k)
                    Loop
                    b = ms.ToArray()
                Else
                    Dim n As UShort = l.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    b = l.ReadBytes(n)
                End If
                Return Decodificar(tipo, b)
            Case &H22, &H23, &H63 ' image, text, ntext
                l.ReadInt32()
                If tipo <> &H22 Then l.ReadBytes(5)
                Dim n As Integer = l.ReadInt32()
                If n = -1 Then Return DBNull.Value
                Return Decodificar(tipo, l.ReadBytes(n))
        End Select
        Throw New NotSupportedException("TDS type " & tipo)
    End Function

    Private Function Decodificar(ByVal tipo As Byte, ByVal b As Byte()) As Object
        If tipo = &HE7 OrElse tipo = &HEF OrElse tipo = &H63 Then Return Encoding.Unicode.GetString(b)
        If tipo = &HA7 OrElse tipo = &HAF OrElse tipo = &H23 Then Return Ansi.GetString(b)
        Return b
    End Function

    ' Runs the statements and writes each result set: INTEGER as bigint, REAL as float, TEXT as
    ' nvarchar(max), BLOB as varbinary(max); an error as an ERROR token.
    Private Sub Ejecutar(ByVal bd As SqliteConnection, ByVal r As BinaryWriter, ByVal sql As String, ByVal valores As List(Of SqliteParameter), ByVal rpc As Boolean)
        Dim intermedio As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Dim estado As UShort = &H10
        Dim afectadas As Long = 0
        Try
            Using cmd As New SqliteCommand(sql, bd)
                For Each v As SqliteParameter In valores
                    cmd.Parameters.Add(v)
                Next
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then EscribirResultado(r, rd, intermedio)
                    Loop While rd.NextResult()
                    afectadas = Math.Max(0, rd.RecordsAffected)
                End Using
            End Using
        Catch ex As Exception
            Dim msj As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            Dim srv As Byte() = Txt("SqlServer")
            r.Write(CByte(&HAA)) : r.Write(CUShort(4 + 1 + 1 + 2 + msj.Length + srv.Length + 1 + 4))
            r.Write(50000) : r.Write(CByte(1)) : r.Write(CByte(16))
            r.Write(CUShort(msj.Length \ 2)) : r.Write(msj) : r.Write(srv) : r.Write(CByte(0)) : r.Write(1)
            estado = 2
        End Try
        If rpc Then
            r.Write(CByte(&H79)) : r.Write(0)
            Hecho(r, &HFE, estado, afectadas)
        Else
            Hecho(r, &HFD, estado, afectadas)
        End If
    End Sub

    Private Sub EscribirResultado(ByVal r As BinaryWriter, ByVal rd As SqliteDataReader, ByVal fin As Byte)
        Dim filas As New List(Of Object())
        While rd.Read()
            Dim v(rd.FieldCount - 1) As Object
            rd.GetValues(v)
            filas.Add(v)
        End While
        Dim tipos(rd.FieldCount - 1) As Byte
        r.Write(CByte(&H81)) : r.Write(CUShort(rd.FieldCount))
        For i As Integer = 0 To rd.FieldCount - 1
            Dim t As Byte = 0
            For Each f As Object() In filas
                If f(i) Is Nothing OrElse IsDBNull(f(i)) Then Continue For
                Dim ti As Byte = &HE7
                If TypeOf f(i) Is Long OrElse TypeOf f(i) Is Integer OrElse TypeOf f(i) Is Short OrElse TypeOf f(i) Is Byte Then ti = &H26
                If TypeOf f(i) Is Double OrElse TypeOf f(i) Is Single OrElse TypeOf f(i) Is Decimal Then ti = &H6D
                If TypeOf f(i) Is Byte() Then ti = &HA5
                ' Each column's type is taken from its values, not from a declared type as in SQL
                ' Server. A mix of kinds, or a column with no non-null value, is described as
                ' nvarchar(max).
                t = If(t = 0 OrElse t = ti, ti, CByte(&HE7))
            Next
            tipos(i) = If(t = 0, CByte(&HE7), t)
            r.Write(0) : r.Write(CUShort(1)) : r.Write(tipos(i))
            If tipos(i) = &H26 OrElse tipos(i) = &H6D Then r.Write(CByte(8)) Else r.Write(CUShort(&HFFFF))
            If tipos(i) = &HE7 Then r.Write(Intercalacion)
            r.Write(Txt(rd.GetName(i)))
        Next
        For Each f As Object() In filas
            r.Write(CByte(&HD1))
            For i As Integer = 0 To f.Length - 1
                Dim nulo As Boolean = f(i) Is Nothing OrElse IsDBNull(f(i))
                If tipos(i) = &H26 OrElse tipos(i) = &H6D Then
                    r.Write(If(nulo, CByte(0), CByte(8)))
                    If Not nulo AndAlso tipos(i) = &H26 Then r.Write(Convert.ToInt64(f(i)))
                    If Not nulo AndAlso tipos(i) = &H6D Then r.Write(Convert.ToDouble(f(i)))
                ElseIf nulo Then
                    r.Write(ULong.MaxValue)
                Else
                    Dim b As Byte() = If(tipos(i) = &HA5, CType(f(i), Byte()), Encoding.Unicode.GetBytes(Convert.ToString(f(i), Globalization.CultureInfo.InvariantCulture)))
                    r.Write(CULng(b.Length))
                    If b.Length > 0 Then r.Write(b.Length) : r.Write(b)
                    r.Write(0)
                End If
            Next
        Next
        Hecho(r, fin, &H11, filas.Count)
    End Sub

End Module
