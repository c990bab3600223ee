' Stand-in for Microsoft SQL Server, which can't run on these machines: it is not SQL Server.
' It listens on 127.0.0.1 (port 1433 unless the first argument says another), speaks the part of
' TDS 7.4 that the library's SqlClient calls use (PRELOGIN, LOGIN7, RPC and SQL batch requests)
' and hands each statement to a local MariaDB through MySqlConnector. Any login is accepted.
' MARIADB_CONEXION names the MariaDB connection string.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MySqlConnector

Module ServidorSql

    Private cadena_mariadb As String
    Private ReadOnly COLACION As Byte() = {&H9, &H4, &HD0, &H0, &H34} 'Latin1_General, página 1252

    Sub Main(ByVal args As String())
        ' The port comes from the first argument when one is given; otherwise it is 1433.
        Dim puerto As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        cadena_mariadb = If(Environment.GetEnvironmentVariable("MARIADB_CONEXION"),
                            "Server=127.0.0.1;Port=3306;User ID=escolar;Password=escolar;Database=escolar")
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("Servidor SQL de prueba en 127.0.0.1:" & puerto)
        Do
            Dim cliente As TcpClient = escucha.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Atender(cliente))
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub

    Private Class Sesion
        Public flujo As Stream
        Public tamano_paquete As Integer = 4096
    End Class

    Private Sub Atender(ByVal cliente As TcpClient)
        Dim sesion As New Sesion With {.flujo = cliente.GetStream()}
        Try
            Do
                Dim tipo As Byte
                Dim datos As Byte() = LeerMensaje(sesion.flujo, tipo)
                If datos Is Nothing Then Exit Do
                Select Case tipo
                    Case &H12 : Enviar(sesion, RespuestaPrelogin())
                    Case &H10 : Enviar(sesion, RespuestaLogin(sesion, datos))
                    Case &H1 : Enviar(sesion, Ejecutar(LeerLote(datos), New List(Of KeyValuePair(Of String, Object)), False))
                    Case &H3 : Enviar(sesion, EjecutarRpc(datos))
                    ' Any other packet type, including an attention request, is answered with an
                    ' error here. SQL Server acknowledges an attention request with a DONE token.
                    Case Else : Enviar(sesion, Fallo(False, "Tipo de paquete no soportado: " & tipo))
                End Select
            Loop
        Catch ex As IOException
        Finally
            cliente.Close()
        End Try
    End Sub

#Region "Paquetes"

    Private Function LeerExacto(ByVal flujo As Stream, ByVal cuantos As Integer) As Byte()
        Dim buffer(cuantos - 1) As Byte
        Dim leidos As Integer = 0
        While leidos < cuantos
            Dim n As Integer = flujo.Read(buffer, leidos, cuantos - leidos)
            If n = 0 Then Return Nothing
            leidos += n
        End While
        Return buffer
    End Function

    ' Joins the packets of one message until the one marked end of message.
    Private Function LeerMensaje(ByVal flujo As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Do
            Dim cabecera As Byte() = LeerExacto(flujo, 8)
            If cabecera Is Nothing Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo As Byte() = LeerExacto(flujo, cabecera(2) * 256 + cabecera(3) - 8)
            If cuerpo Is Nothing Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And 1) = 1 Then Return mensaje.ToArray()
        Loop
    End Function

    ' Sends a reply as tabular-result packets no longer than the negotiated size.
    Private Sub Enviar(ByVal sesion As Sesion, ByVal datos As Byte())
        Dim maximo As Integer = sesion.tamano_paquete - 8
        Dim posicion As Integer = 0
        Dim numero As Integer = 1
        Do
            Dim parte As Integer = Math.Min(maximo, datos.Length - posicion)
            Dim ultimo As Boolean = posicion + parte >= datos.Length
            Dim paquete(parte + 7) As Byte
            paquete(0) = &H4
            paquete(1) = If(ultimo, CByte(1), CByte(0))
            paquete(2) = CByte((parte + 8) >> 8)
            paquete(3) = CByte((parte + 8) And &HFF)
            paquete(6) = CByte(numero And &HFF)
            Array.Copy(datos, posicion, paquete, 8, parte)
            sesion.flujo.Write(paquete, 0, paquete.Length)
            posicion += parte
            numero += 1
            If ultimo Then Exit Do
        Loop
        sesion.flujo.Flush()
    End Sub

#End Region

#Region "Inicio de sesión"

    Private Function RespuestaPrelogin() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS, then the terminator.
        Dim opciones As Byte()() = {
            New Byte() {&H0, &HF, &H0, &H7, &HD0, &H0, &H0},
            New Byte() {&H1, &H2},
            New Byte() {&H2, &H0},
            New Byte() {&H4, &H0}}
        Dim salida As New MemoryStream
        Dim desplazamiento As Integer = opciones.Length * 5 + 1
        For Each opcion In opciones
            salida.WriteByte(opcion(0))
            salida.WriteByte(CByte(desplazamiento >> 8)) : salida.WriteByte(CByte(desplazamiento And &HFF))
            salida.WriteByte(0) : salida.WriteByte(CByte(opcion.Length - 1))
            desplazamiento += opcion.Length - 1
        Next
        salida.WriteByte(&HFF)
        For Each opcion In opciones
            salida.Write(opcion, 1, opcion.Length - 1)
        Next
        Return salida.ToArray()
    End Function

    Private Function RespuestaLogin(ByVal sesion As Sesion, ByVal login As Byte()) As Byte()
        Dim version As UInteger = BitConverter.ToUInt32(login, 4)
        Dim pedido As Integer = BitConverter.ToInt32(login, 8)
        If pedido >= 512 AndAlso pedido <= 32767 Then sesion.tamano_paquete = pedido
        Dim base As String = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2)
        ' An empty database name falls back to master here. SQL Server instead uses the login's
        ' default database, which need not be master.
        If base = "" Then base = "master"

        Dim salida As New MemoryStream
        Dim w As New BinaryWriter(salida)
        Dim programa As String = "ServidorSql"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + programa.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {CByte(version >> 24), CByte((version >> 16) And &HFF), CByte((version >> 8) And &HFF), CByte(version And &HFF)})
        EscribirBVarChar(w, programa)
        w.Write(New Byte() {15, 0, 0, 0})
        EscribirCambio(w, 1, Encoding.Unicode.GetBytes(base), True)
        EscribirCambio(w, 7, COLACION, False)
        EscribirCambio(w, 4, Encoding.Unicode.GetBytes(sesion.tamano_paquete.ToString()), True)
        w.Write(Done(&HFD, 0, 0))
        Return salida.ToArray()
    End Function

    ' ENVCHANGE with a new value and an empty old one; texto tells a B_VARCHAR from a B_VARBYTE.
    Private Sub EscribirCambio(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal valor As Byte(), ByVal texto As Boolean)
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + valor.Length + 1))
        w.Write(tipo)
        w.Write(CByte(If(texto, valor.Length \ 2, valor.Length)))
        w.Write(valor)
        w.Write(CByte(0))
    End Sub

#End Region

#Region "Peticiones"

    ' A SQL batch: ALL_HEADERS, then the text in UTF-16.
    Private Function LeerLote(ByVal datos As Byte()) As String
        Dim inicio As Integer = BitConverter.ToInt32(datos, 0)
        Return Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio)
    End Function

    ' An RPC: a procedure by name runs as CALL with its values in order; sp_executesql runs its
    ' text with the remaining parameters bound by name.
    Private Function EjecutarRpc(ByVal datos As Byte()) As Byte()
        Dim p As Integer = BitConverter.ToInt32(datos, 0)
        Dim nombre As String = Nothing
        Dim largo As Integer = BitConverter.ToUInt16(datos, p) : p += 2
        If largo = &HFFFF Then
            Dim id As Integer = BitConverter.ToUInt16(datos, p) : p += 2
            ' Only system procedure ID 10 is handled, and every other ID gets an error. SQL Server
            ' also runs its other numbered system procedures.
            If id <> 10 Then Return Fallo(True, "Procedimiento de sistema no soportado: " & id)
        Else
            nombre = Encoding.Unicode.GetString(datos, p, largo * 2) : p += largo * 2
        End If
        p += 2 'opciones
        Dim parametros As New List(Of KeyValuePair(Of String, Object))
        Try
            While p < datos.Length
                Dim cuantos As Integer = datos(p)
                Dim nombre_parametro As String = Encoding.Unicode.GetString(datos, p + 1, cuantos * 2)
                p += 1 + cuantos * 2 + 1
                parametros.Add(New KeyValuePair(Of String, Object)(nombre_parametro, LeerValor(datos, p)))
            End While
        Catch ex As NotSupportedException
            Return Fallo(True, ex.Message)
        End Try

        If nombre Is Nothing Then
            Dim texto As String = CStr(parametros(0).Value)
            Return Ejecutar(texto, parametros.Skip(2).ToList(), True)
        End If
        nombre = nombre.Substring(nombre.LastIndexOf("."c) + 1)
        Dim posicionales As New List(Of KeyValuePair(Of String, Object))
        For i As Integer = 0 To parametros.Count - 1
            ' Parameters reach the procedure in the order they were sent, renamed @p0, @p1 and so
            ' on, so their names are dropped. SQL Server binds named RPC parameters by name, so
            ' arguments sent out of order behave differently here.
            posicionales.Add(New KeyValuePair(Of String, Object)("@p" & i, parametros(i).Value))
        Next
        Dim llamada As String = "CALL `" & nombre & "`(" & String.Join(", ", posicionales.Select(Function(x) x.Key)) & ")"
        Return Ejecutar(llamada, posicionales, True)
    End Function

    ' Reads one parameter's TYPE_INFO and value.
    Private Function LeerValor(ByVal d As Byte(), ByRef p As Integer) As Object
        Dim tipo As Byte = d(p) : p += 1
        Select Case tipo
            Case &H26 'INTN of an int: empty when NULL
                p += 1
                Dim largo As Integer = d(p) : p += 1
                p += largo
                If largo = 0 Then Return Nothing
                Return BitConverter.ToInt32(d, p - 4)
            Case &HAF, &HE7 'CHAR, NVARCHAR
                p += 2 + 5
                Dim largo As Integer = BitConverter.ToUInt16(d, p) : p += 2
                If largo = &HFFFF Then Return Nothing
                p += largo
                If tipo = &HE7 Then Return Encoding.Unicode.GetString(d, p - largo, largo)
                Return Encoding.Latin1.GetString(d, p - largo, largo)
            Case Else
                ' Only int, char and nvarchar parameters are read here. SQL Server accepts every
                ' data type, so a decimal or date parameter fails here but not there.
                Throw New NotSupportedException("Tipo de parámetro no soportado: 0x" & tipo.ToString("X2"))
        End Select
    End Function

#End Region

#Region "Respuestas"

    ' Runs the statement on MariaDB and writes every result set with columns back in order.
    Private Function Ejecutar(ByVal sql As String, ByVal parametros As List(Of KeyValuePair(Of String, Object)), ByVal rpc As Boolean) As Byte()
        Dim salida As New MemoryStream
        Dim w As New BinaryWriter(salida)
        Dim afectados As Long = 0
        Try
            ' Each request opens its own MariaDB connection, so temporary tables, variables and
            ' transactions do not carry from one batch to the next as they do within one SQL
            ' Server session.
            Using conexion As New MySqlConnection(cadena_mariadb)
                conexion.Open()
                Using comando As New MySqlCommand(sql, conexion)
                    For Each parametro In parametros
                        comando.Parameters.AddWithValue(parametro.Key, If(parametro.Value, DBNull.Value))
                    Next
                    Using lector As MySqlDataReader = comando.ExecuteReader()
                        Do
                            If lector.FieldCount > 0 Then
                                Dim filas As Long = EscribirResultado(w, lector)
                                w.Write(Done(If(rpc, &HFF, &HFD), &H11, filas))
                            End If
                        Loop While lector.NextResult()
                        afectados = Math.Max(lector.RecordsAffected, 0)
                    End Using
                End Using
            End Using
        Catch ex As MySqlException
            w.Write(Fallo(rpc, ex.Message))
            Return salida.ToArray()
        End Try
        If rpc Then
            ' The RETURNSTATUS is always 0, whereas SQL Server returns the procedure's own return
            ' value.
            w.Write(CByte(&H79)) : w.Write(0)
            w.Write(Done(&HFE, 0, 0))
        Else
            w.Write(Done(&HFD, &H10, afectados))
        End If
        Return salida.ToArray()
    End Function

    Private Enum TipoColumna
        ENTERO4
        ENTERO8
        TEXTO
    End Enum

    Private Function TipoDe(ByVal tipo As Type) As TipoColumna
        Select Case Type.GetTypeCode(tipo)
            Case TypeCode.Int32
                Return TipoColumna.ENTERO4
            Case TypeCode.Int64
                Return TipoColumna.ENTERO8
        End Select
        Return TipoColumna.TEXTO
    End Function

    ' COLMETADATA, then a ROW token a row; returns the number of rows.
    Private Function EscribirResultado(ByVal w As BinaryWriter, ByVal lector As MySqlDataReader) As Long
        Dim tipos(lector.FieldCount - 1) As TipoColumna
        w.Write(CByte(&H81))
        w.Write(CUShort(lector.FieldCount))
        For i As Integer = 0 To lector.FieldCount - 1
            tipos(i) = TipoDe(lector.GetFieldType(i))
            w.Write(0) 'UserType
            w.Write(CUShort(1)) 'nullable
            Select Case tipos(i)
                Case TipoColumna.ENTERO4 : w.Write(CByte(&H26)) : w.Write(CByte(4))
                Case TipoColumna.ENTERO8 : w.Write(CByte(&H26)) : w.Write(CByte(8))
                ' Every column that is not a 32- or 64-bit integer is sent as nvarchar text. A
                ' reader therefore sees decimals and dates as strings, unlike SQL Server, which
                ' sends each column's own type.
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(COLACION)
            End Select
            EscribirBVarChar(w, lector.GetName(i))
        Next
        Dim filas As Long = 0
        While lector.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To lector.FieldCount - 1
                Dim valor As Object = lector.GetValue(i)
                Dim nulo As Boolean = valor Is DBNull.Value
                Select Case tipos(i)
                    Case TipoColumna.ENTERO4
                        If nulo Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(Convert.ToInt32(valor))
                    Case TipoColumna.ENTERO8
                        If nulo Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToInt64(valor))
                    Case Else
                        If nulo Then
                            w.Write(CUShort(&HFFFF))
                        Else
                            Dim texto As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture))
                            w.Write(CUShort(texto.Length)) : w.Write(texto)
                        End If
                End Select
            Next
            filas += 1
        End While
        Return filas
    End Function

    ' DONE (FD), DONEPROC (FE) or DONEINPROC (FF).
    Private Function Done(ByVal token As Byte, ByVal estado As UShort, ByVal filas As Long) As Byte()
        Dim salida As New MemoryStream
        Dim w As New BinaryWriter(salida)
        w.Write(token) : w.Write(estado) : w.Write(CUShort(0)) : w.Write(filas)
        Return salida.ToArray()
    End Function

    ' An ERROR token, so that SqlClient throws, then the closing DONE with the error flag.
    Private Function Fallo(ByVal rpc As Boolean, ByVal mensaje As String) As Byte()
        Dim salida As New MemoryStream
        Dim w As New BinaryWriter(salida)
        Dim servidor As String = "ServidorSql"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + servidor.Length * 2 + 1 + 4))
        ' Every failure is reported as error 50000, state 1, severity 16. SQL Server gives each
        ' error its own number, state and severity.
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(mensaje.Length)) : w.Write(Encoding.Unicode.GetBytes(mensaje))
        EscribirBVarChar(w, servidor)
        w.Write(CByte(0))
        w.Write(0)
        w.Write(Done(If(rpc, &HFE, &HFD), 2, 0))
        Return salida.ToArray()
    End Function

    Private Sub EscribirBVarChar(ByVal w As BinaryWriter, ByVal texto As String)
        w.Write(CByte(texto.Length))
        w.Write(Encoding.Unicode.GetBytes(texto))
    End Sub

#End Region

End Module
