''' <summary>
''' Collects the students who are missing grades for one school cycle and period and returns them as
''' a DataTable. The constructor stores the cycle, period, exam type and ordinary flag, creates a
''' SqlConnection from settings and loads the groups to check: regular groups, regularización groups
''' or both. The Load handler loads them again the same way. Busca_Calificaciones_Faltantes then
''' clears rows of Alumnos_Faltan_Calificaciones, runs a BuscarAlumnos or BuscarAlumnos_Reg searcher
''' for each group and exam type, and finally reads the result through a stored procedure. All
''' queries share the one sqlconexion, opening and closing it around each call, and failures or
''' empty results come back as Nothing.
''' </summary>
Public Class FRegresa_Datos

    ''' <summary>
    ''' Subject and group rows returned by the Consulta_Grupos stored procedure; Nothing when the
    ''' query fails or finds no rows.
    ''' </summary>
    Dim dt_grupos As DataTable
    Dim sqlconexion As SqlClient.SqlConnection
    Dim tipo_examen As TIPOSEXAMEN
    ''' <summary>
    ''' Distinct teacher, subject and group rows of exam type 4 from gruposExamenes, used for
    ''' regularización searches; Nothing when none are found.
    ''' </summary>
    Dim dt_grupos_regus As DataTable
    Dim dt_resultado As DataTable
    Dim ciclo_escolar As String
    Dim periodo As String
    ''' <summary>
    ''' When True, every exam type is processed and the stored list is cleared without a filter.
    ''' </summary>
    Dim examenes_todos As Boolean
    Dim obj_tipo_examen As TIPOSEXAMEN
    ''' <summary>
    ''' A value of 1 selects the ordinary-term path (ORDINARIO, EXTRA, TITULO); any other value
    ''' selects the partial-exam path.
    ''' </summary>
    Dim ordinario As Short

    Enum TIPOSEXAMEN
        NADA = 0
        PARCIAL1 = 1
        PARCIAL2 = 2
        PARCIAL3 = 3
        ORDINARIO = 4
        EXTRA = 5
        TITULO = 6
        REGULAR = 7
        PASANTIA = 8
        FALTAS_P1 = 10
        FALTAS_P2 = 11
        FALTAS_P3 = 12
    End Enum

    Private Sub FRegresa_Datos_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
    ''' <summary>
    ''' Leaves every field at its default (Nothing, False, NADA, 0), so the Load handler then
    ''' queries groups with a Nothing cycle and period.
    ''' </summary>
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub


    Public Sub New(ByVal cadena_conexion As String, ByVal ciclo As String, ByVal priodo As String, ByVal todos_examenes As Boolean, ByVal tipo_examen As TIPOSEXAMEN, ByVal es_ordinario As Short)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Me.ciclo_escolar = ciclo
        ' The parameter is spelled priodo; it fills the periodo field.
        Me.periodo = priodo
        Me.examenes_todos = todos_examenes
        Me.obj_tipo_examen = tipo_examen
        Me.ordinario = es_ordinario

        ' The connection string goes into settings before the connection is built from
        ' My.Settings.conexion, and every searcher later receives My.Settings.conexion as well.
        My.Settings.ChangeConnectionString = cadena_conexion
        sqlconexion = New SqlClient.SqlConnection(My.Settings.conexion)

        ' With all exams, both group lists are loaded; a REGULAR exam needs only the
        ' regularización groups; any other type needs only the regular groups.
        If (examenes_todos = True) Then
            dt_grupos = Consulta_Grupos_BD(ciclo_escolar, periodo)
            dt_grupos_regus = Consulta_Grupos_Regus_TE(ciclo_escolar, periodo)
        ElseIf (obj_tipo_examen = TIPOSEXAMEN.REGULAR) Then
            dt_grupos_regus = Consulta_Grupos_Regus_TE(ciclo_escolar, periodo)
        Else
            dt_grupos = Consulta_Grupos_BD(ciclo_escolar, periodo)
        End If

    End Sub

    ''' <summary>
    ''' Also handles MyBase.Load: it builds a new connection and repeats the constructor's queries,
    ''' replacing the tables loaded there.
    ''' </summary>
    Private Sub PruebaBuscarAlumnos_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        sqlconexion = New SqlClient.SqlConnection(My.Settings.conexion)
        If (examenes_todos = True) Then
            dt_grupos = Consulta_Grupos_BD(ciclo_escolar, periodo)
            dt_grupos_regus = Consulta_Grupos_Regus_TE(ciclo_escolar, periodo)
        ElseIf (obj_tipo_examen = TIPOSEXAMEN.REGULAR) Then
            dt_grupos_regus = Consulta_Grupos_Regus_TE(ciclo_escolar, periodo)
        Else
            dt_grupos = Consulta_Grupos_BD(ciclo_escolar, periodo)
        End If
    End Sub

    ''' <summary>
    ''' Runs Consulta_Grupos with the cycle and period; a result with zero rows is returned as
    ''' Nothing, the same as a failure.
    ''' </summary>
    Private Function Consulta_Grupos_BD(ByVal ciclo As String, ByVal periodo As String) As DataTable
        Dim coma As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("Consulta_Grupos", sqlconexion)
        Dim datatable_ As DataTable = Nothing

        coma.SelectCommand.CommandType = CommandType.StoredProcedure
        ' Fixed-length char parameters of 9 and 2 characters for the cycle and period.
        coma.SelectCommand.Parameters.Add("@ciclo_escolar", SqlDbType.Char, 9)
        coma.SelectCommand.Parameters("@ciclo_escolar").Value = ciclo
        coma.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        coma.SelectCommand.Parameters("@periodo").Value = periodo


        Try
            sqlconexion.Open()
            datatable_ = New DataTable
            coma.Fill(datatable_)
            coma.Dispose()
            sqlconexion.Close()
            If datatable_ IsNot Nothing AndAlso datatable_.Rows.Count > 0 Then
                Return datatable_
            End If
        Catch ex As Exception

        End Try

        ' Reached after an exception or an empty result; the connection is closed only if it is
        ' still open, so the next query can open it again.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        coma.Dispose()

        Return Nothing

    End Function

    ''' <summary>
    ''' The literal 4 in the WHERE clause equals TIPOSEXAMEN.ORDINARIO, so only groups with ordinary
    ''' exams are listed.
    ''' </summary>
    Private Function Consulta_Grupos_Regus_TE(ByVal ciclo As String, ByVal periodo As String) As DataTable
        Dim consulta = " SELECT distinct rpe_profesor, clave_materia, clave_grupo " & vbCrLf & _
" FROM gruposExamenes " & vbCrLf & _
" WHERE CLAVE_CICLO_ESCOLAR = @ciclo AND PERIODO = @periodo" & vbCrLf & _
" and clave_tipo_examen = 4 " & vbCrLf & _
" ORDER BY rpe_profesor, CLAVE_MATERIA, clave_grupo "

        Dim coma As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(consulta, sqlconexion)
        Dim datatable_ As DataTable = Nothing

        coma.SelectCommand.CommandType = CommandType.Text
        ' If() swaps a Nothing cycle or period for an empty string so AddWithValue always has a
        ' value to send.
        coma.SelectCommand.Parameters.AddWithValue("@ciclo", If(ciclo, ""))
        coma.SelectCommand.Parameters.AddWithValue("@periodo", If(periodo, ""))


        Try
            sqlconexion.Open()
            datatable_ = New DataTable
            coma.Fill(datatable_)
            coma.Dispose()
            sqlconexion.Close()
            If datatable_ IsNot Nothing AndAlso datatable_.Rows.Count > 0 Then
                Return datatable_
            End If
        Catch ex As Exception

        End Try

        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        coma.Dispose()

        Return Nothing
    End Function

    ''' <summary>
    ''' The stored list is cleared only when at least one group was found. With no groups, nothing
    ''' is cleared and the final query still runs. When the clearing fails, Nothing is returned.
    ''' </summary>
    Public Function Busca_Calificaciones_Faltantes() As DataTable
        Dim buscador As BuscarAlumnos
        Dim buscador_regu As BuscarAlumnos_Reg


        ' Regularización groups are only searched inside the dt_grupos check, so with no regular
        ' groups no regularización search runs either.
        If examenes_todos = True Then
            If dt_grupos IsNot Nothing AndAlso dt_grupos.Rows.Count > 0 Then
                If Not Me.Borrar_Alumnos_Faltan_TE(TIPOSEXAMEN.ORDINARIO, Me.ordinario, Me.examenes_todos) Then Return Nothing
                ' For each group, an ordinary term runs three searches (ORDINARIO, EXTRA, TITULO)
                ' with True; otherwise six run (PARCIAL1 to PARCIAL3, ORDINARIO, EXTRA, TITULO)
                ' with False. For example, 10 groups give 30 or 60 Cargar_dll calls.
                For i As Integer = 0 To dt_grupos.Rows.Count - 1
                    If (ordinario = 1) Then
                        'a true ordinario  and negar a false parciales
                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, True)
                        buscador.Cargar_dll()

                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.EXTRA, True)
                        buscador.Cargar_dll()

                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.TITULO, True)
                        buscador.Cargar_dll()
                    Else
                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.PARCIAL1, False)
                        buscador.Cargar_dll()

                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.PARCIAL2, False)
                        buscador.Cargar_dll()

                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.PARCIAL3, False)
                        buscador.Cargar_dll()

                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, False)
                        buscador.Cargar_dll()

                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.EXTRA, False)
                        buscador.Cargar_dll()

                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), BuscarAlumnos.TIPOSEXAMEN.TITULO, False)
                        buscador.Cargar_dll()

                    End If
                Next
                ' In an ordinary term the regularización groups are checked as well.
                If ordinario = 1 AndAlso dt_grupos_regus IsNot Nothing AndAlso dt_grupos_regus.Rows.Count > 0 Then
                    For i As Integer = 0 To dt_grupos_regus.Rows.Count - 1
                        ' Each regularización group gets its own BuscarAlumnos_Reg searcher fixed
                        ' to REGULAR.
                        buscador_regu = New BuscarAlumnos_Reg(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos_regus.Rows(i)("clave_materia"), dt_grupos_regus.Rows(i)("clave_grupo"), BuscarAlumnos_Reg.TIPOSEXAMEN.REGULAR)
                        buscador_regu.Cargar_dll()
                    Next
                End If
            End If

        Else
            ' With a single exam type, the delete is filtered by that type and the ordinary flag,
            ' so rows of other types stay in the table.
            If obj_tipo_examen = TIPOSEXAMEN.REGULAR Then
                If dt_grupos_regus IsNot Nothing AndAlso dt_grupos_regus.Rows.Count > 0 Then
                    If Not Me.Borrar_Alumnos_Faltan_TE(obj_tipo_examen, Me.ordinario, Me.examenes_todos) Then Return Nothing
                    For i As Integer = 0 To dt_grupos_regus.Rows.Count - 1
                        buscador_regu = New BuscarAlumnos_Reg(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos_regus.Rows(i)("clave_materia"), dt_grupos_regus.Rows(i)("clave_grupo"), obj_tipo_examen)
                        buscador_regu.Cargar_dll()
                    Next
                End If
            Else
                If dt_grupos IsNot Nothing AndAlso dt_grupos.Rows.Count > 0 Then
                    If Not Me.Borrar_Alumnos_Faltan_TE(obj_tipo_examen, Me.ordinario, Me.examenes_todos) Then Return Nothing
                    For i As Integer = 0 To dt_grupos.Rows.Count - 1
                        ' The Short ordinario flag is passed where the calls above pass True or
                        ' False, and the form's exam type is passed in place of
                        ' BuscarAlumnos.TIPOSEXAMEN.
                        buscador = New BuscarAlumnos(My.Settings.conexion.ToString, ciclo_escolar, periodo, dt_grupos.Rows(i)("clave_materia"), dt_grupos.Rows(i)("clave_grupo"), obj_tipo_examen, ordinario)
                        buscador.Cargar_dll()
                    Next
                End If
            End If
        End If


        Return Regresa_Datos_Examenes_Calificaciones_Faltantes_BD(ciclo_escolar, periodo, IIf(examenes_todos = False, 0, 1), IIf(obj_tipo_examen = TIPOSEXAMEN.REGULAR, 1, 0), obj_tipo_examen)

    End Function

    Private Function Borrar_Alumnos_Faltan_TE(ByVal obj_tipo_examen As TIPOSEXAMEN, ByVal ordinario As Short, ByVal todos As Boolean) As Boolean
        Dim consulta_borra As String = ""
        If todos = True Then
            consulta_borra = " delete from Alumnos_Faltan_Calificaciones "
        Else

            ' Concatenation puts in the enum's numeric value, so ORDINARIO with ordinario 1 gives
            ' "where tipo_examen = 4 and ordinario = 1".
            consulta_borra = "  delete from Alumnos_Faltan_Calificaciones  " & _
 " where tipo_examen = " & obj_tipo_examen & " and ordinario = " & ordinario
        End If
        ' The DELETE is run through an adapter's Fill, which executes the statement even though it
        ' returns no rows.
        Dim comando As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(consulta_borra, sqlconexion)
        Dim datatable_ As DataTable = Nothing

        comando.SelectCommand.CommandType = CommandType.Text

        Try
            sqlconexion.Open()
            datatable_ = New DataTable
            comando.Fill(datatable_)
            comando.Dispose()
            sqlconexion.Close()
            If datatable_ IsNot Nothing AndAlso datatable_.Rows.Count > 0 Then
                ' True is returned whenever the statement completes, whether or not a row comes
                ' back; only an exception leads to False below.
                If datatable_.Rows(0)(0) = 1 Then
                    Return True
                End If
            End If
            Return True
        Catch ex As Exception

        End Try

        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        comando.Dispose()

        Return False

    End Function


    ''' <summary>
    ''' Runs Regresa_Datos_Examenes_Calificaciones_Faltantes2 with the cycle, period and four
    ''' integer flags and returns its rows.
    ''' </summary>
    Private Function Regresa_Datos_Examenes_Calificaciones_Faltantes_BD(ByVal ciclo As String, ByVal periodo As String, ByVal todos As Short, ByVal regularizacion As Short, ByVal obj_tipo_examen As TIPOSEXAMEN) As DataTable
        Dim coma As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("Regresa_Datos_Examenes_Calificaciones_Faltantes2", sqlconexion)
        Dim datatable_ As DataTable = Nothing

        coma.SelectCommand.CommandType = CommandType.StoredProcedure
        coma.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        coma.SelectCommand.Parameters("@ciclo").Value = ciclo
        coma.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        coma.SelectCommand.Parameters("@periodo").Value = periodo
        coma.SelectCommand.Parameters.Add("@todos", SqlDbType.Int, 1)
        coma.SelectCommand.Parameters("@todos").Value = todos

        coma.SelectCommand.Parameters.Add("@regularizacion", SqlDbType.Int, 1)
        coma.SelectCommand.Parameters("@regularizacion").Value = regularizacion
        coma.SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 1)
        coma.SelectCommand.Parameters("@tipo_examen").Value = obj_tipo_examen
        coma.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Int, 1)
        ' @ordinario comes from the form's field, not from a parameter of this function.
        coma.SelectCommand.Parameters("@ordinario").Value = ordinario

        Try
            sqlconexion.Open()
            datatable_ = New DataTable
            coma.Fill(datatable_)
            coma.Dispose()
            sqlconexion.Close()
            If datatable_ IsNot Nothing AndAlso datatable_.Rows.Count > 0 Then
                ' A first cell equal to -1 is treated as no data and returns Nothing, just like an
                ' empty result or an exception.
                If datatable_.Rows(0)(0) <> -1 Then
                    Return datatable_
                End If
            End If
        Catch ex As Exception
        End Try

        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        coma.Dispose()

        Return Nothing
    End Function

End Class
