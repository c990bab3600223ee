''' <summary>
''' Builds a grid of the students in one group and subject who still lack a grade for a chosen exam
''' type, and records each of them through stored procedures. Cargar_dll drives the work:
''' Cargar_Datos fetches one multi-table DataSet and checks the subject's area and exam count, and
''' TipoExamen_vs_NumExamenes checks the exam type against that count and the cycle kind.
''' CargarDatos then fills and binds a DataTable row by row, and each student left without a grade
''' is inserted before the pending count is updated. The keys given to the constructor and the
''' single sqlconexion are shared by every step, so the full constructor must run before Cargar_dll.
''' </summary>
Public Class BuscarAlumnos

#Region "Variables, Constantes y Enumeraciones"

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

        ''' <summary>
        ''' FALTAS_P1 to FALTAS_P3 and NADA appear in none of the cases of
        ''' TipoExamen_vs_NumExamenes, so a load requested for them stops there and nothing is shown
        ''' or inserted.
        ''' </summary>
        FALTAS_P1 = 10
        FALTAS_P2 = 11
        FALTAS_P3 = 12
    End Enum

    ''' <summary>
    ''' Positions of the result sets that Consulta_Capturas7 returns, used as table indexes into the
    ''' filled DataSet, so the member order has to follow the procedure's result order: INSCRIP is
    ''' table 0 and NUM_EXAMENES is table 8.
    ''' </summary>
    Enum TABLAS
        INSCRIP
        PARCIAL_PUB 'PARCIAL_PUBLICADA
        CALIF_NO_PUB 'CALIFICACION_PARCIAL_NO_PUBLICADA
        KARDEX
        AREA
        NO_CLASES
        INSCRIP_REV 'TABLA DE INSCRIPCIONES DE REVALIDACION
        FALTAS
        NUM_EXAMENES
    End Enum

    Enum COLUMNAS
        FP1 = 3
        P1
        FP2
        P2
        FP3
        P3
        ORD
        EXTR
        TIT
        REG
    End Enum

    ''' <summary>
    ''' Keys of the cycle, period, subject and group being processed, set once by the constructor
    ''' and reused as stored-procedure parameters by every query and insert.
    ''' </summary>
    Private clave_ciclo_escolar As String
    Private periodo As String
    Private clave_materia As String
    Private clave_grupo As String
    ''' <summary>
    ''' Shared by every database call in this class; each call opens it and closes it again, so two
    ''' calls must not run at the same time on it.
    ''' </summary>
    Private sqlconexion As SqlClient.SqlConnection
    Private DT_Inscripciones As DataTable 'TABLA DE INSCRIPCIONES
    ''' <summary>
    ''' Holds the TIPOSEXAMEN value chosen by the caller, stored as a Short and passed back as the
    ''' enum.
    ''' </summary>
    Private obj_tipo_examen As Short
    ''' <summary>
    ''' Filled by Regresa_Area through the ByRef argument of Cargar_Datos; -1 when no area row came
    ''' back.
    ''' </summary>
    Private area_materia As Integer
    Private DT_grupos As DataTable 'TABLA DE GRUPOS
    ''' <summary>
    ''' Filled by Regresa_Num_Examenes; stays 0 when the subject key is not among the rows, and
    ''' TipoExamen_vs_NumExamenes rejects 0.
    ''' </summary>
    Private num_examenes As Short 'NÚMERO DE EXAMENES DE LA MATERIA
    Private ordinario As Boolean 'DETERMINA SI EL CICLO ES ORDINARIO O ESPECIAL 1=ORDINARIO, 0=ESPECIAL
#End Region

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Parameterless form constructor; it leaves the keys and the exam type unset, so Cargar_dll is
    ''' meant to follow the full constructor.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'CONSTRUCTOR
    Public Sub New(ByVal cadena_conexion As String, _
                   ByVal ciclo_escolar As String, _
                   ByVal priodo As String, _
                   ByVal cve_materia As String, _
                   ByVal grupo As String, _
                   ByVal tipo_examen_capturar As BuscarAlumnos.TIPOSEXAMEN, _
                   ByVal es_ordinario As Boolean)

        InitializeComponent()
        ' InitializeComponent runs first so dgv_datos exists; the keys are only stored here and no
        ' query runs until Cargar_dll.
        Me.clave_ciclo_escolar = ciclo_escolar
        Me.periodo = priodo
        Me.clave_materia = cve_materia
        Me.clave_grupo = grupo
        Me.obj_tipo_examen = tipo_examen_capturar
        ' The connection is built from My.Settings.conexion right after the passed string is
        ' assigned to ChangeConnectionString, so the string used is whatever conexion holds after
        ' that assignment.
        My.Settings.ChangeConnectionString = cadena_conexion
        sqlconexion = New SqlClient.SqlConnection(My.Settings.conexion.ToString())
        ordinario = es_ordinario
    End Sub

    ''' <summary>
    ''' Runs the whole load and insert sequence; every path returns Nothing, so the caller sees the
    ''' result only through the grid and the database writes. When either of the first two checks
    ''' fails, the sequence stops before any grid or database work.
    ''' </summary>
    Public Function Cargar_dll() As DataTable
        Dim DS_Datos As DataSet
        DS_Datos = New DataSet

        ' Cargar_Datos fills DS_Datos and, through ByRef arguments, the area_materia,
        ' DT_Inscripciones and num_examenes fields; it fails on no inscriptions, a missing or
        ' rejected area, or no exam-count rows.
        If Cargar_Datos(DS_Datos, clave_ciclo_escolar, periodo, clave_grupo, clave_materia, area_materia, DT_Inscripciones, num_examenes) = True Then
            ' Example: a subject with 2 exams in an ordinary cycle accepts EXTRA but rejects
            ' PARCIAL1, so nothing is shown or inserted for a first partial.
            If TipoExamen_vs_NumExamenes(obj_tipo_examen, num_examenes, ordinario) = True Then
                ' CargarDatos may already insert students; the loop below then inserts, with
                ' publicada 1, every grid row whose grade cell is still empty.
                If Cargar_DatagridView(dgv_datos, area_materia, DS_Datos) Then
                    If dgv_datos.DataSource IsNot Nothing Then
                        If dgv_datos.Rows.Count > 0 Then
                            For x As Short = 0 To dgv_datos.Rows.Count - 1
                                ' A cell counts as empty when it is Nothing, DBNull or only
                                ' spaces; for REGULAR and PASANTIA in an ordinary cycle no grade
                                ' is ever copied into the row, so every listed student qualifies.
                                If dgv_datos.Rows(x).Cells("calificacion").Value Is Nothing OrElse dgv_datos.Rows(x).Cells("calificacion").Value Is DBNull.Value OrElse
                                    CStr(dgv_datos.Rows(x).Cells("calificacion").Value).Trim = "" Then
                                    ' The last argument turns the ordinario Boolean into 1 or 0
                                    ' for the procedure's Int parameter.
                                    Inserta_Alumnos_BD(CStr(dgv_datos.Rows(x).Cells("clave_unica").Value), clave_materia, clave_grupo, obj_tipo_examen, 1, IIf(ordinario = True, 1, 0))
                                End If
                            Next
                        End If
                    End If
                    ' Runs after the inserts so the pending count can include them; it also runs
                    ' when the grid has no rows.
                    Actualiza_Numero_Alumnos_Faltan_BD(clave_ciclo_escolar, periodo, obj_tipo_examen)
                    Return Nothing
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
        Return Nothing
    End Function

#Region "Cargar Datagridview"

    ''' <summary>
    ''' Loads the DataSet and derives subject data in a fixed order: inscriptions must exist, then
    ''' the area must be accepted, then the exam-count table must have rows. The ByRef parameters
    ''' share names with fields and Cargar_dll passes those fields, so the fields receive the
    ''' results.
    ''' </summary>
    Private Function Cargar_Datos(ByRef DS_Datos As DataSet, ByVal clave_ciclo_escolar As String, ByVal periodo As String, ByVal clave_grupo As String, ByVal clave_materia As String, ByRef area_materia As Integer, ByRef DT_Inscripciones As DataTable, ByRef num_examenes As Short) As Boolean
        ' A fresh connection from the current settings replaces the one made in the constructor
        ' before the query runs.
        sqlconexion = New SqlClient.SqlConnection(My.Settings.conexion.ToString())
        DS_Datos = Consulta_Capturas_BD(clave_ciclo_escolar, periodo, clave_grupo, clave_materia)
        ' OrElse keeps Tables from being read when the query returned Nothing.
        If DS_Datos Is Nothing OrElse DS_Datos.Tables(TABLAS.INSCRIP).Rows.Count = 0 Then 'NO SE ENCONTRARON DATOS
            Return False
        Else
            If Regresa_Area(DS_Datos.Tables(TABLAS.AREA), area_materia) = False Then 'OBTIENE EL AREA DE LA MATERIA
                Return False
            Else 'OBTIENE EL NÚMERO DE EXAMENES QUE SE APLICAN EN LA MATERIA
                If Regresa_Num_Examenes(DS_Datos.Tables(TABLAS.NUM_EXAMENES), clave_materia, num_examenes) = False Then
                    Return False
                Else
                    ' DT_Inscripciones is left Nothing when INSCRIP_REV is empty; the kardex
                    ' lookups read INSCRIP_REV straight from the DataSet either way.
                    If DS_Datos.Tables(TABLAS.INSCRIP_REV) IsNot Nothing AndAlso DS_Datos.Tables(TABLAS.INSCRIP_REV).Rows.Count > 0 Then
                        DT_Inscripciones = DS_Datos.Tables(TABLAS.INSCRIP_REV)
                    Else 'NO SE ENCONTRARON INSCRIPCIONES DE REVALIDACIÓN
                        DT_Inscripciones = Nothing
                    End If
                    Return True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the first cell of the first AREA row as the area. Areas 4 and 5 are kept in
    ''' area_materia but make the function return False, which stops Cargar_dll; an empty or missing
    ''' table sets -1 and also fails. Example: a value of 3 gives True.
    ''' </summary>
    Private Function Regresa_Area(ByVal DT_Area As DataTable, ByRef area_materia As Integer) As Boolean
        If DT_Area IsNot Nothing AndAlso DT_Area.Rows.Count > 0 Then
            area_materia = DT_Area.Rows(0)(0)
            If area_materia = 4 OrElse area_materia = 5 Then
                Return False
            End If
        Else
            area_materia = -1
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Points the form's grid field at the passed grid, lets CargarDatos bind and fill it, and
    ''' hands it back through the ByRef parameter. CargarDatos has a single Return True, so this
    ''' yields True unless that call throws.
    ''' </summary>
    Private Function Cargar_DatagridView(ByRef datagridview_datos As DataGridView, ByRef area_materia As Integer, ByVal DS_Datos As DataSet) As Boolean
        dgv_datos = datagridview_datos
        If CargarDatos(datagridview_datos, clave_ciclo_escolar, periodo, clave_grupo, clave_materia, area_materia, DS_Datos, obj_tipo_examen) = True Then
            datagridview_datos = dgv_datos
        Else
            Return False
        End If
        Return True
    End Function

#End Region

#Region "Funciones con BD"

    Private Function Consulta_Capturas_BD(ByVal ciclo As String, ByVal periodo As String, ByVal grupo As String, ByVal clave_materia As String) As DataSet 'CONSULTAR CAPTURAS HECHAS POR LOS MAESTROS
        Dim sqladaptador As SqlClient.SqlDataAdapter
        sqladaptador = New SqlClient.SqlDataAdapter("Consulta_Capturas7", sqlconexion)
        Dim dataset As DataSet = Nothing
        sqladaptador.SelectCommand.CommandType = CommandType.StoredProcedure

        sqladaptador.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        sqladaptador.SelectCommand.Parameters("@ciclo").Value = ciclo
        sqladaptador.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        sqladaptador.SelectCommand.Parameters("@periodo").Value = periodo
        sqladaptador.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        sqladaptador.SelectCommand.Parameters("@clave_grupo").Value = grupo
        sqladaptador.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        sqladaptador.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        sqladaptador.SelectCommand.Parameters.Add("@examen_regu", SqlDbType.Int, 1)
        sqladaptador.SelectCommand.Parameters("@examen_regu").Value = 0
        sqladaptador.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Int, 1)
        sqladaptador.SelectCommand.Parameters("@ordinario").Value = ordinario

        ' Opening before Fill keeps the connection open across all result sets; on an exception
        ' the check below closes it if it is still open.
        Try
            sqlconexion.Open()
            dataset = New DataSet
            sqladaptador.Fill(dataset)
            sqladaptador.Dispose()
            sqlconexion.Close()
            If dataset IsNot Nothing AndAlso dataset.Tables.Count > 0 Then
                Return dataset
            End If
        Catch ex As Exception
        End Try
        ' Reached only when the normal return did not happen, so the connection is closed and the
        ' adapter disposed on the failure path too.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqladaptador.Dispose()
        Return Nothing
    End Function

#End Region

#Region "Datagridview"

    ''' <summary>
    ''' Binds an empty table built for the exam type, formats the columns, then adds one row per
    ''' inscription. existen_calificaciones from the row builders becomes continuar_datos; once any
    ''' student has a grade of the requested type it stays True and blocks both insert passes below.
    ''' Otherwise unpublished grades of that type are inserted with publicada 0, and if none were,
    ''' listed students are inserted with publicada 1, except for ORDINARIO.
    ''' </summary>
    Private Function CargarDatos(ByRef dgv_datos As DataGridView, ByVal clave_ciclo_escolar As String, _
                                 ByVal periodo As String, ByVal clave_grupo As String, ByVal clave_materia As String, _
                                 ByVal area_materia As Integer, ByVal DS_dATOS As DataSet, ByVal obj_tipo_examen As TIPOSEXAMEN) As Boolean
        Dim DT_kardex As DataTable = Crea_Columnas_DataTablexCodigo(obj_tipo_examen)
        Dim datosinsertados As Boolean = False
        Dim continuar_datos As Boolean = False

        ' Clearing the source first drops any earlier binding; binding DT_kardex must come before
        ' Prepara_Columnas_DataGridView, which reads the generated columns by name.
        dgv_datos.DataSource = Nothing
        dgv_datos.DataSource = DT_kardex

        dgv_datos = Prepara_Columnas_DataGridView(dgv_datos, obj_tipo_examen)

        'SI SE ENCUENTRAN INSCRIPCIONES
        If DS_dATOS.Tables(TABLAS.INSCRIP) IsNot Nothing AndAlso DS_dATOS.Tables(TABLAS.INSCRIP).Rows.Count > 0 Then
            ' Cargar_Datos already returned False for an empty INSCRIP, so on this path the loop
            ' always has rows.
            For x As Short = 0 To DS_dATOS.Tables(TABLAS.INSCRIP).Rows.Count - 1
                ' Rows are added to the table that is already bound, so the grid shows them
                ' without rebinding; the loop index becomes the numero value.
                DT_kardex = Inserta_Renglones_DataTablexCodigo(DS_dATOS.Tables(TABLAS.INSCRIP).Rows(x), DT_kardex, x, DS_dATOS, obj_tipo_examen, continuar_datos)
            Next
        End If

        If continuar_datos = False Then
            'VERIFICA SI EXISTEN CALIFICACIONES DEL PARCIAL
            If DS_dATOS.Tables(TABLAS.CALIF_NO_PUB) IsNot Nothing AndAlso DS_dATOS.Tables(TABLAS.CALIF_NO_PUB).Rows.Count > 0 Then
                For x As Short = 0 To DS_dATOS.Tables(TABLAS.CALIF_NO_PUB).Rows.Count - 1
                    ' Only unpublished grades for the requested exam type count; numero_parcial is
                    ' compared directly with the enum value, e.g. 2 for PARCIAL2.
                    If DS_dATOS.Tables(TABLAS.CALIF_NO_PUB).Rows(x)("numero_parcial") = obj_tipo_examen Then
                        Inserta_Alumnos_BD(DS_dATOS.Tables(TABLAS.CALIF_NO_PUB).Rows(x)("clave_unica"), Me.clave_materia, Me.clave_grupo, obj_tipo_examen, 0, IIf(ordinario = True, 1, 0))
                        datosinsertados = True
                    End If
                Next
            End If
        End If

        ' Runs only when nothing was found: no captured grade of this type for any student and no
        ' unpublished grade of this type.
        If datosinsertados = False Then
            If continuar_datos = False Then
                If DT_kardex.Rows.Count > 0 Then
                    ' ORDINARIO is left out of this pass; its students are inserted only by the
                    ' empty-cell loop in Cargar_dll.
                    If obj_tipo_examen <> TIPOSEXAMEN.ORDINARIO Then
                        If DS_dATOS.Tables(TABLAS.INSCRIP) IsNot Nothing AndAlso DS_dATOS.Tables(TABLAS.INSCRIP).Rows.Count > 0 Then
                            For x As Short = 0 To DT_kardex.Rows.Count - 1
                                For y As Short = 0 To DS_dATOS.Tables(TABLAS.INSCRIP).Rows.Count - 1
                                    ' Each grid row is matched to its inscription by clave_unica,
                                    ' so students left out of the grid, such as skipped EXTRA or
                                    ' TITULO rows, are not inserted here.
                                    If DT_kardex.Rows(x)("clave_unica") = DS_dATOS.Tables(TABLAS.INSCRIP).Rows(y)("clave_unica") Then
                                        Inserta_Alumnos_BD(DS_dATOS.Tables(TABLAS.INSCRIP).Rows(y)("clave_unica"), Me.clave_materia, Me.clave_grupo, obj_tipo_examen, 1, IIf(ordinario = True, 1, 0))
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' numero, clave_unica and nombre_alumno reject nulls. calificacion is a nullable string so
    ''' that values like "NP" and "SD" fit beside numbers. It is created only for exam types 1 to 8;
    ''' any other type produces a table without it.
    ''' </summary>
    Private Function Crea_Columnas_DataTablexCodigo(ByVal obj_tipo_examen As TIPOSEXAMEN) As DataTable
        Dim DT_kardex As New DataTable("Datos")
        Dim dc As DataColumn = Nothing

        dc = New DataColumn("numero")
        ' numero is an Int16 column, so the text value such as "1" set by
        ' Inserta_Renglones_DataTablexCodigo is converted by the column on assignment.
        dc.DataType = Type.GetType("System.Int16")
        dc.AllowDBNull = False
        dc.ReadOnly = False
        DT_kardex.Columns.Add(dc)


        dc = New DataColumn("clave_unica")
        dc.DataType = Type.GetType("System.Int64")
        dc.AllowDBNull = False
        dc.ReadOnly = False
        DT_kardex.Columns.Add(dc)

        dc = New DataColumn("nombre_alumno")
        dc.DataType = Type.GetType("System.String")
        dc.AllowDBNull = False
        dc.ReadOnly = False
        DT_kardex.Columns.Add(dc)

        If obj_tipo_examen = TIPOSEXAMEN.EXTRA Then
            dc = New DataColumn("calificacion")
            dc.DataType = Type.GetType("System.String")
            dc.AllowDBNull = True
            dc.ReadOnly = False
            DT_kardex.Columns.Add(dc)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.TITULO Then
            dc = New DataColumn("calificacion")
            dc.DataType = Type.GetType("System.String")
            dc.AllowDBNull = True
            dc.ReadOnly = False
            DT_kardex.Columns.Add(dc)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.ORDINARIO Then
            dc = New DataColumn("calificacion")
            dc.DataType = Type.GetType("System.String")
            dc.AllowDBNull = True
            dc.ReadOnly = False
            DT_kardex.Columns.Add(dc)
        Else
            If obj_tipo_examen = TIPOSEXAMEN.PARCIAL1 OrElse obj_tipo_examen = TIPOSEXAMEN.PARCIAL2 OrElse obj_tipo_examen = TIPOSEXAMEN.PARCIAL3 OrElse obj_tipo_examen = TIPOSEXAMEN.REGULAR OrElse obj_tipo_examen = TIPOSEXAMEN.PASANTIA Then
                dc = New DataColumn("calificacion")
                dc.DataType = Type.GetType("System.String")
                dc.AllowDBNull = True
                dc.ReadOnly = False
                DT_kardex.Columns.Add(dc)
            End If
        End If
        Return DT_kardex
    End Function

    ''' <summary>
    ''' Sets headers and widths for the three fixed columns, then titles the grade column from the
    ''' type and cycle kind. In an ordinary cycle ORDINARIO, EXTRA and TITULO keep their own titles;
    ''' in a special cycle they appear as Parcial 4, 5 and 6. REGULAR, PASANTIA, and partials in an
    ''' ordinary cycle leave the grade column with its generated header.
    ''' </summary>
    Private Function Prepara_Columnas_DataGridView(ByVal dgv_datos As DataGridView, _
                                                   ByVal obj_tipo_examen As TIPOSEXAMEN) As DataGridView

        ' numero is the only column passed with agregada True, so its alignment and width
        ' arguments are ignored and it sizes to the displayed cells.
        dgv_datos = Configura_Columna(dgv_datos, "numero", "Num.", True, True, True, DataGridViewContentAlignment.NotSet, DataGridViewContentAlignment.MiddleCenter, Color.White, 0)
        ' Every call passes solo_lectura True, so all columns are read-only and the grid only
        ' displays the data.
        dgv_datos = Configura_Columna(dgv_datos, "clave_unica", "Clave Única", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 1)
        dgv_datos = Configura_Columna(dgv_datos, "nombre_alumno", "Nombre de Alumno", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleLeft, Color.White, 0)
        If obj_tipo_examen = TIPOSEXAMEN.EXTRA AndAlso ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Extraordinario", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.White, 3)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.TITULO AndAlso ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Título", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 3)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.ORDINARIO AndAlso ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Ordinario", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 3)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.PARCIAL1 AndAlso Not ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Parcial 1", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 3)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.PARCIAL2 AndAlso Not ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Parcial 2", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 3)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.PARCIAL3 AndAlso Not ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Parcial 3", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 3)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.ORDINARIO AndAlso Not ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Parcial 4", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 3)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.EXTRA AndAlso Not ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Parcial 5", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 3)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.TITULO AndAlso Not ordinario Then
            dgv_datos = Configura_Columna(dgv_datos, "calificacion", "Parcial 6", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 3)
        End If
        Return dgv_datos
    End Function

    ''' <summary>
    ''' Applies font, sort mode, visibility, header text and read-only state to the named column,
    ''' which must already exist in the grid. When agregada is True the alignment arguments and
    ''' ancho are ignored and cells are centred; otherwise ancho 0 fills, 1 fits the header, 2 fits
    ''' displayed cells, and any other value, such as the 3 passed for the grade column, fixes the
    ''' width at 100.
    ''' </summary>
    Private Function Configura_Columna(ByVal dgv_datos As DataGridView, ByVal col_nombre As String, ByVal encabezado As String, _
                                       ByVal visible As Boolean, ByVal solo_lectura As Boolean, ByVal agregada As Boolean, _
                                       ByVal align_header As DataGridViewContentAlignment, ByVal align_cell As DataGridViewContentAlignment, ByVal col_col As Color, Optional ByVal ancho As Short = 0) As DataGridView
        'ancho = 3 se ocupa para poner el ancho del header del datagridview
        If agregada = True Then
            dgv_datos.Font = New Font("ARIAL", 9)
            dgv_datos.Columns(col_nombre).SortMode = DataGridViewColumnSortMode.NotSortable
            dgv_datos.Columns(col_nombre).Visible = visible
            dgv_datos.Columns(col_nombre).HeaderText = encabezado
            dgv_datos.Columns(col_nombre).ReadOnly = solo_lectura
            dgv_datos.Columns(col_nombre).AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
            dgv_datos.Columns(col_nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Else 'no se agrego
            dgv_datos.Font = New Font("ARIAL", 9)
            dgv_datos.Columns(col_nombre).HeaderCell.Style.Alignment = align_header
            dgv_datos.Columns(col_nombre).DefaultCellStyle.Alignment = align_cell
            dgv_datos.Columns(col_nombre).SortMode = DataGridViewColumnSortMode.NotSortable
            dgv_datos.Columns(col_nombre).Visible = visible
            dgv_datos.Columns(col_nombre).HeaderText = encabezado
            dgv_datos.Columns(col_nombre).ReadOnly = solo_lectura
            If ancho = 0 Then
                dgv_datos.Columns(col_nombre).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            ElseIf ancho = 1 Then
                dgv_datos.Columns(col_nombre).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
            ElseIf ancho = 2 Then
                dgv_datos.Columns(col_nombre).AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
            Else
                dgv_datos.Columns(col_nombre).Width = 100
            End If
        End If
        Return dgv_datos
    End Function

    ''' <summary>
    ''' Builds one grid row from an inscription row and decides whether to add it. In an ordinary
    ''' cycle EXTRA, TITULO and ORDINARIO look the student up in the kardex through INSCRIP_REV; in
    ''' a special cycle types 1 to 6 read the published partials; any other case adds the row
    ''' without a grade. The table is returned so CargarDatos can keep reassigning its reference.
    ''' </summary>
    Private Function Inserta_Renglones_DataTablexCodigo(ByVal obj_participantes As DataRow, ByVal DT_gridview As DataTable, ByVal indice As Short, ByVal DS_Datos As DataSet, _
                                                        ByVal obj_tipo_examen As TIPOSEXAMEN, ByRef existen_calificaciones As Boolean) As DataTable
        Dim renglon As DataRow = Nothing
        Dim insertar_renglon As Boolean = False
        renglon = DT_gridview.NewRow
        ' indice is the position in INSCRIP, so numero keeps that position: if students at index 0
        ' and 2 are shown and index 1 is skipped, the grid reads 1 and 3.
        renglon(0) = CStr(indice + 1)
        renglon("clave_unica") = obj_participantes("clave_unica")
        renglon("nombre_alumno") = obj_participantes("alumno")
        If obj_tipo_examen = TIPOSEXAMEN.EXTRA AndAlso ordinario Then
            ' A student absent from INSCRIP_REV never gets insertar_renglon set by this lookup, so
            ' for EXTRA and TITULO that student is not added.
            renglon = Busca_Faltas_Calificaciones_KardexClaveUnica_Ext(DS_Datos.Tables(TABLAS.KARDEX), CStr(obj_participantes("clave_unica")), renglon, obj_tipo_examen, existen_calificaciones, DS_Datos.Tables(TABLAS.INSCRIP_REV), insertar_renglon)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.TITULO AndAlso ordinario Then
            renglon = Busca_Faltas_Calificaciones_KardexClaveUnica_Tit(DS_Datos.Tables(TABLAS.KARDEX), CStr(obj_participantes("clave_unica")), renglon, obj_tipo_examen, existen_calificaciones, DS_Datos.Tables(TABLAS.INSCRIP_REV), insertar_renglon)
        ElseIf obj_tipo_examen = TIPOSEXAMEN.ORDINARIO AndAlso ordinario Then
            ' ORDINARIO rows are added whatever the lookup finds, so insertar_renglon is not
            ' consulted for them.
            renglon = Busca_Faltas_Calificaciones_KardexClaveUnica_Ord(DS_Datos.Tables(TABLAS.KARDEX), CStr(obj_participantes("clave_unica")), renglon, obj_tipo_examen, existen_calificaciones, DS_Datos.Tables(TABLAS.INSCRIP_REV), insertar_renglon)
        Else
            Dim tomarencuenta As Boolean
            ' tomarencuenta is True only in a special cycle for types 1 to 6, the same
            ' combinations that Prepara_Columnas_DataGridView heads Parcial 1 to Parcial 6.
            If Not ordinario Then
                Select Case obj_tipo_examen
                    Case TIPOSEXAMEN.PARCIAL1, TIPOSEXAMEN.PARCIAL2, TIPOSEXAMEN.PARCIAL3, TIPOSEXAMEN.ORDINARIO, TIPOSEXAMEN.EXTRA, TIPOSEXAMEN.TITULO
                        tomarencuenta = True
                    Case Else
                        tomarencuenta = False
                End Select
            Else
                tomarencuenta = False
            End If

            If tomarencuenta = True Then
                renglon = Busca_Faltas_Calificaciones_ParcialesxClaveUnica(DS_Datos.Tables(TABLAS.PARCIAL_PUB), CStr(obj_participantes("clave_unica")), renglon, obj_tipo_examen, existen_calificaciones)
            End If
        End If

        ' Only EXTRA and TITULO in an ordinary cycle can drop a row: it is added only when a
        ' kardex entry set insertar_renglon. Setting renglon to Nothing just discards the detached
        ' row.
        If (obj_tipo_examen = TIPOSEXAMEN.EXTRA OrElse obj_tipo_examen = TIPOSEXAMEN.TITULO) AndAlso ordinario Then

            If insertar_renglon = False Then
                renglon = Nothing
            Else
                DT_gridview.Rows.Add(renglon)
            End If
        Else
            DT_gridview.Rows.Add(renglon)
        End If


        Return DT_gridview
    End Function

    ''' <summary>
    ''' Decides whether a student belongs on the ordinary-cycle EXTRA grid. The student must appear
    ''' in the inscriptions table, and only kardex rows with the same clave_unica and a
    ''' clave_materia equal to clave_materia_insertar are used. A type 1 row shows the student when
    ''' its grade passes Valida_Calificacion_ExtraOrdinario; a type 2 row shows the student and
    ''' copies its grade. EXTRA (5) minus 3 is 2, so a type 2 row sets existen_calificaciones. An
    ''' exception ends the search and returns the row as built so far.
    ''' </summary>
    Private Function Busca_Faltas_Calificaciones_KardexClaveUnica_Ext(ByVal DT_Kardex As DataTable, ByVal clave_unica As String, ByVal renglon As DataRow, ByVal obj_tipo_examen As TIPOSEXAMEN, ByRef existen_calificaciones As Boolean, ByVal DT_Inscripciones As DataTable, ByRef mostrar_alumno As Boolean) As DataRow
        Try
            If DT_Inscripciones IsNot Nothing AndAlso DT_Inscripciones.Rows.Count > 0 Then
                'BUSCA CLAVE UNICA EN LAS INSCRIPICONES
                For x As Short = 0 To DT_Inscripciones.Rows.Count - 1
                    If DT_Inscripciones.Rows(x)("clave_unica") = clave_unica Then
                        'BUSCA CLAVE UNICA Y CLAVE_MATERIA EN EL KARDEX
                        If DT_Kardex IsNot Nothing AndAlso DT_Kardex.Rows.Count > 0 Then
                            For y As Short = 0 To DT_Kardex.Rows.Count - 1
                                ' The subject is matched through clave_materia_insertar from the
                                ' inscription row, not through the form's clave_materia.
                                If DT_Inscripciones.Rows(x)("clave_unica") = DT_Kardex.Rows(y)("clave_unica") AndAlso DT_Inscripciones.Rows(x)("clave_materia_insertar") = DT_Kardex.Rows(y)("clave_materia") Then
                                    ' Types 3 and 4 never show the student; a student with rows of
                                    ' several types is shown if any one of them qualifies, and the
                                    ' last type 2 row's grade stays in the cell.
                                    Select Case DT_Kardex.Rows(y)("clave_tipo_examen")
                                        Case Is = 1
                                            If Valida_Calificacion_ExtraOrdinario(DT_Kardex.Rows(y)("calificacion")) = True Then
                                                mostrar_alumno = True
                                            End If
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case Is = 2
                                            mostrar_alumno = True
                                            ' A copied grade fills the cell, so the empty-cell
                                            ' loop in Cargar_dll will not insert this student.
                                            renglon("calificacion") = DT_Kardex.Rows(y)("calificacion")
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case Is = 3
                                            'si es 3 se mantienen las calificaciones anteriores
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case Is = 4
                                            'cuando esta en 4, ya no se toma para que aparezca en capturas
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                    End Select
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return renglon
    End Function

    'BUSCA CALIFICACIONES DE EXTRAORDINARIO
    Private Function Valida_Calificacion_ExtraOrdinario(ByVal calificacion As String) As Boolean
        ' True only for a numeric grade strictly between 4.9 and 6, e.g. "5"; "4.9", "6", "NP",
        ' "SD" and blank give False, and text CDbl cannot parse throws and is caught as False.
        Try
            If calificacion.Trim <> "" AndAlso calificacion.Trim.Length > 0 Then
                If calificacion.Trim <> "NP" AndAlso calificacion.Trim <> "SD" Then
                    If CDbl(calificacion.Trim) > 4.9 AndAlso CDbl(calificacion.Trim) < 6 Then
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same search as the EXTRA lookup, for TITULO in an ordinary cycle, with other rules per
    ''' kardex type: type 1 shows the student when Valida_Calificacion_Ordinario_Tit passes, type 2
    ''' when Valida_Calificacion_ExtraOrdinario_Tit passes, and type 3 always shows the student and
    ''' copies its grade. TITULO (6) minus 3 is 3, so a type 3 row sets existen_calificaciones.
    ''' </summary>
    Private Function Busca_Faltas_Calificaciones_KardexClaveUnica_Tit(ByVal DT_Kardex As DataTable, ByVal clave_unica As String, ByVal renglon As DataRow, ByVal obj_tipo_examen As TIPOSEXAMEN, ByRef existen_calificaciones As Boolean, ByVal DT_Inscripciones As DataTable, ByRef mostrar_alumno As Boolean) As DataRow
        Try
            If DT_Inscripciones IsNot Nothing AndAlso DT_Inscripciones.Rows.Count > 0 Then
                'BUSCA CLAVE UNICA EN LAS INSCRIPCIONES
                For x As Short = 0 To DT_Inscripciones.Rows.Count - 1
                    If DT_Inscripciones.Rows(x)("clave_unica") = clave_unica Then
                        'BUSCA CLAVE UNICA Y CLAVE_MATERIA EN EL KARDEX
                        If DT_Kardex IsNot Nothing AndAlso DT_Kardex.Rows.Count > 0 Then
                            For y As Short = 0 To DT_Kardex.Rows.Count - 1
                                If DT_Inscripciones.Rows(x)("clave_unica") = DT_Kardex.Rows(y)("clave_unica") AndAlso DT_Inscripciones.Rows(x)("clave_materia_insertar") = DT_Kardex.Rows(y)("clave_materia") Then
                                    Select Case DT_Kardex.Rows(y)("clave_tipo_examen")
                                        Case Is = 1
                                            If Valida_Calificacion_Ordinario_Tit(DT_Kardex.Rows(y)("calificacion")) = True Then
                                                mostrar_alumno = True
                                            End If
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case Is = 2
                                            If Valida_Calificacion_ExtraOrdinario_Tit(DT_Kardex.Rows(y)("calificacion")) = True Then
                                                mostrar_alumno = True
                                            End If
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case Is = 3
                                            mostrar_alumno = True
                                            ' A copied grade fills the cell, so the empty-cell
                                            ' loop in Cargar_dll will not insert this student.
                                            renglon("calificacion") = DT_Kardex.Rows(y)("calificacion")
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case Is = 4
                                            'cuando esta en 4, ya no se toma para que aparezca en capturas
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                    End Select
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return renglon
    End Function

    Private Function Valida_Calificacion_Ordinario_Tit(ByVal calificacion As String) As Boolean
        ' True for a numeric grade below 5 or for exactly "NP"; "SD", blank, and 5 or above give
        ' False. Example: "4" gives True, "5" gives False; unparseable text is caught as False.
        Try
            If calificacion.Trim <> "" AndAlso calificacion.Trim.Length > 0 Then
                If calificacion.Trim <> "NP" AndAlso calificacion.Trim <> "SD" Then
                    If CDbl(calificacion.Trim) < 5 Then
                        Return True
                    End If
                ElseIf calificacion.Trim = "NP" Then
                    Return True
                End If
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Function Valida_Calificacion_ExtraOrdinario_Tit(ByVal calificacion As String) As Boolean
        ' Same checks as Valida_Calificacion_Ordinario_Tit with the bound at 6: "5" and "NP" give
        ' True, "6" and "SD" give False; unparseable text is caught as False.
        Try
            If calificacion.Trim <> "" AndAlso calificacion.Trim.Length > 0 Then
                If calificacion.Trim <> "NP" AndAlso calificacion.Trim <> "SD" Then
                    If CDbl(calificacion.Trim) < 6 Then
                        Return True
                    End If
                ElseIf calificacion.Trim = "NP" Then
                    Return True
                End If
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' ORDINARIO lookup for an ordinary cycle: each kardex type 1 row matching the student and
    ''' clave_materia_insertar copies its grade into the row, and since ORDINARIO (4) minus 3 is 1,
    ''' such a row also sets existen_calificaciones. It never sets mostrar_alumno.
    ''' </summary>
    Private Function Busca_Faltas_Calificaciones_KardexClaveUnica_Ord(ByVal DT_Kardex As DataTable, ByVal clave_unica As String, ByVal renglon As DataRow, ByVal obj_tipo_examen As TIPOSEXAMEN, ByRef existen_calificaciones As Boolean, ByVal DT_Inscripciones As DataTable, ByRef mostrar_alumno As Boolean) As DataRow
        Try
            If DT_Inscripciones IsNot Nothing AndAlso DT_Inscripciones.Rows.Count > 0 Then
                'BUSCA CLAVE UNICA EN LAS INSCRIPICONES
                For x As Short = 0 To DT_Inscripciones.Rows.Count - 1
                    If DT_Inscripciones.Rows(x)("clave_unica") = clave_unica Then
                        'BUSCA CLAVE UNICA Y CLAVE_MATERIA EN EL KARDEX
                        If DT_Kardex IsNot Nothing AndAlso DT_Kardex.Rows.Count > 0 Then
                            For y As Short = 0 To DT_Kardex.Rows.Count - 1
                                If DT_Inscripciones.Rows(x)("clave_unica") = DT_Kardex.Rows(y)("clave_unica") AndAlso DT_Inscripciones.Rows(x)("clave_materia_insertar") = DT_Kardex.Rows(y)("clave_materia") Then
                                    Select Case DT_Kardex.Rows(y)("clave_tipo_examen")
                                        Case Is = 1
                                            ' A student without a matching type 1 row keeps an
                                            ' empty cell, which makes the empty-cell loop in
                                            ' Cargar_dll insert that student.
                                            renglon("calificacion") = DT_Kardex.Rows(y)("calificacion")
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(y)("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                    End Select
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return renglon
    End Function

#End Region

#Region "Funciones con BD"

    ''' <summary>
    ''' Calls Inserta_Alumnos_Faltan_Calificaciones2 for one student and exam type; publicada is 0
    ''' for unpublished grades and 1 otherwise, and ordinario is the cycle flag as 1 or 0. Success
    ''' is read from the first cell of the first two result sets: -1 and -1 gives False, 0 and 1
    ''' gives True, and 1 in the first gives True whatever the second holds. Any other result, an
    ''' exception or no tables gives False.
    ''' </summary>
    Private Function Inserta_Alumnos_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal clave_grupo As String, ByVal tipo_examen As TIPOSEXAMEN, ByVal publicada As Short, ByVal ordinario As Short) As Boolean
        Dim sqlAdaptador As SqlClient.SqlDataAdapter
        sqlAdaptador = New SqlClient.SqlDataAdapter("Inserta_Alumnos_Faltan_Calificaciones2", sqlconexion)
        Dim dataset As DataSet = Nothing

        sqlAdaptador.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlAdaptador.SelectCommand.Parameters.Add("@clave", SqlDbType.Int, 7)
        ' clave_unica arrives as text and is assigned to an Int parameter; the provider converts
        ' it when the command runs, so non-numeric text makes the call fail and return False.
        sqlAdaptador.SelectCommand.Parameters("@clave").Value = clave_unica

        sqlAdaptador.SelectCommand.Parameters.Add("@materia", SqlDbType.Int, 5)
        sqlAdaptador.SelectCommand.Parameters("@materia").Value = clave_materia

        sqlAdaptador.SelectCommand.Parameters.Add("@grupo", SqlDbType.Char, 3)
        sqlAdaptador.SelectCommand.Parameters("@grupo").Value = clave_grupo

        sqlAdaptador.SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 1)
        ' The enum value itself is sent, e.g. 5 for EXTRA.
        sqlAdaptador.SelectCommand.Parameters("@tipo_examen").Value = tipo_examen

        sqlAdaptador.SelectCommand.Parameters.Add("@publicada", SqlDbType.Int, 1)
        sqlAdaptador.SelectCommand.Parameters("@publicada").Value = publicada

        sqlAdaptador.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Int, 1)
        sqlAdaptador.SelectCommand.Parameters("@ordinario").Value = ordinario

        Try
            ' Opening before Fill keeps the connection open across both result sets that are read
            ' below.
            sqlconexion.Open()
            dataset = New DataSet
            sqlAdaptador.Fill(dataset)
            sqlAdaptador.Dispose()
            sqlconexion.Close()
            If dataset IsNot Nothing AndAlso dataset.Tables.Count > 0 Then
                ' AndAlso stops before Tables(1) when the first cell is not -1, so a single table
                ' whose first cell is 1 still reaches the True branch; a single table holding -1
                ' throws on Tables(1), which is caught as False.
                If dataset.Tables(0).Rows(0).Item(0) = -1 AndAlso dataset.Tables(1).Rows(0).Item(0) = -1 Then
                    Return False
                ElseIf dataset.Tables(0).Rows(0).Item(0) = 0 AndAlso dataset.Tables(1).Rows(0).Item(0) = 1 Then
                    Return True
                ElseIf dataset.Tables(0).Rows(0).Item(0) = 1 Then
                    Return True
                End If
            Else

            End If
        Catch ex As Exception
        End Try
        ' Reached on every outcome other than True, so the connection and adapter are released on
        ' failure as well.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqlAdaptador.Dispose()
        Return False
    End Function

    ''' <summary>
    ''' Calls Actualiza_Numero_Alumnos_Faltan_Calificaciones for the cycle, period and exam type,
    ''' taking subject and group from the fields. It returns True only when the first cell of the
    ''' first returned row is 1; an exception shows an error box and returns False.
    ''' </summary>
    Private Function Actualiza_Numero_Alumnos_Faltan_BD(ByVal ciclo As String, ByVal periodo As String, ByVal obj_tipo_examen As TIPOSEXAMEN) As Boolean
        Dim sqlAdaptador As SqlClient.SqlDataAdapter
        sqlAdaptador = New SqlClient.SqlDataAdapter("Actualiza_Numero_Alumnos_Faltan_Calificaciones", sqlconexion)
        Dim DT As DataTable = Nothing

        sqlAdaptador.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlAdaptador.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        sqlAdaptador.SelectCommand.Parameters("@ciclo").Value = ciclo

        sqlAdaptador.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        sqlAdaptador.SelectCommand.Parameters("@periodo").Value = periodo

        sqlAdaptador.SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 1)
        sqlAdaptador.SelectCommand.Parameters("@tipo_examen").Value = obj_tipo_examen

        sqlAdaptador.SelectCommand.Parameters.Add("@cve_materia", SqlDbType.Char, 5)
        sqlAdaptador.SelectCommand.Parameters("@cve_materia").Value = clave_materia

        sqlAdaptador.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        sqlAdaptador.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo

        Try
            sqlconexion.Open()
            DT = New DataTable
            sqlAdaptador.Fill(DT)
            sqlAdaptador.Dispose()
            sqlconexion.Close()
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                If DT.Rows(0).Item(0) = 1 Then
                    Return True
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error al consultar los datos", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqlAdaptador.Dispose()
        Return False
    End Function


#End Region

#Region "Funciones Diversas"

    ''' <summary>
    ''' Finds the subject's row by comparing clave_materia as text and copies numero_examenes. A
    ''' non-empty table without the subject still returns True and leaves num_examenes unchanged,
    ''' which is 0 on a first load; only a missing or empty table sets -1 and returns False.
    ''' </summary>
    Private Function Regresa_Num_Examenes(ByVal DT_Materias As DataTable, ByVal clave_materia As String, ByRef num_examenes As Short) As Boolean
        If DT_Materias IsNot Nothing AndAlso DT_Materias.Rows.Count > 0 Then
            For x As Short = 0 To DT_Materias.Rows.Count - 1
                ' Both sides are compared as strings, so the passed key must match the column's
                ' text form exactly; Exit For keeps the first matching row.
                If clave_materia = CStr(DT_Materias.Rows(x)("clave_materia")) Then
                    num_examenes = DT_Materias.Rows(x)("numero_examenes")
                    Exit For
                End If
            Next
        Else
            num_examenes = -1
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks that the exam type fits the subject's exam count and cycle kind. Counts 1 to 3 allow
    ''' ORDINARIO, REGULAR, PASANTIA, EXTRA and TITULO in an ordinary cycle and PARCIAL1 to PARCIAL3
    ''' in a special one. Counts 4 to 6 allow only a special cycle, with PARCIAL1 to PARCIAL3,
    ''' ORDINARIO, EXTRA and TITULO. Other counts, such as 0 or -1, return False. Example: 5 exams,
    ''' special cycle, TITULO gives True; 5 exams, ordinary cycle, ORDINARIO gives False.
    ''' </summary>
    Private Function TipoExamen_vs_NumExamenes(ByVal obj_tipo_examen As TIPOSEXAMEN, ByVal num_examenes As Short, ByVal ordinario As Boolean) As Boolean
        Select Case num_examenes
            Case 1 'UNA SOLA OPORTUNIDAD DE EXAMEN
                If ordinario Then
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.ORDINARIO, TIPOSEXAMEN.REGULAR, TIPOSEXAMEN.PASANTIA, TIPOSEXAMEN.EXTRA, TIPOSEXAMEN.TITULO
                            Return True
                    End Select
                Else 'significa que es especial o regularización
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.PARCIAL1, TIPOSEXAMEN.PARCIAL2, TIPOSEXAMEN.PARCIAL3
                            Return True
                    End Select
                End If
            Case 2
                If ordinario Then
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.ORDINARIO, TIPOSEXAMEN.REGULAR, TIPOSEXAMEN.PASANTIA, TIPOSEXAMEN.EXTRA, TIPOSEXAMEN.TITULO
                            Return True
                    End Select
                Else 'significa que es especial o regularización
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.PARCIAL1, TIPOSEXAMEN.PARCIAL2, TIPOSEXAMEN.PARCIAL3
                            Return True
                    End Select
                End If
            Case 3
                If ordinario Then
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.ORDINARIO, TIPOSEXAMEN.REGULAR, TIPOSEXAMEN.PASANTIA, TIPOSEXAMEN.EXTRA, TIPOSEXAMEN.TITULO
                            Return True
                    End Select
                Else 'significa que es especial o regularización
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.PARCIAL1, TIPOSEXAMEN.PARCIAL2, TIPOSEXAMEN.PARCIAL3
                            Return True
                    End Select
                End If
            Case 4
                If Not ordinario Then
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.PARCIAL1, TIPOSEXAMEN.PARCIAL2, TIPOSEXAMEN.PARCIAL3, TIPOSEXAMEN.ORDINARIO, TIPOSEXAMEN.EXTRA, TIPOSEXAMEN.TITULO
                            Return True
                    End Select
                End If
            Case 5
                If Not ordinario Then
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.PARCIAL1, TIPOSEXAMEN.PARCIAL2, TIPOSEXAMEN.PARCIAL3, TIPOSEXAMEN.ORDINARIO, TIPOSEXAMEN.EXTRA, TIPOSEXAMEN.TITULO
                            Return True
                    End Select
                End If
            Case 6
                If Not ordinario Then
                    Select Case obj_tipo_examen
                        Case TIPOSEXAMEN.PARCIAL1, TIPOSEXAMEN.PARCIAL2, TIPOSEXAMEN.PARCIAL3, TIPOSEXAMEN.ORDINARIO, TIPOSEXAMEN.EXTRA, TIPOSEXAMEN.TITULO
                            Return True
                    End Select
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Copies the student's published grade for the requested partial into the row. The row filter
    ''' already requires numero_parcial to equal the type, so each Case fires only for its own type:
    ''' types 1 to 3 set existen_calificaciones, and types 4 to 6 set it only in a special cycle,
    ''' which is the only cycle this is called for. With several matching rows the last one's grade
    ''' stays. Errors show a message box and return the row as built.
    ''' </summary>
    Private Function Busca_Faltas_Calificaciones_ParcialesxClaveUnica(ByVal DT_Parciales As DataTable, ByVal clave_unica As String, ByVal renglon As DataRow, ByVal obj_tipo_examen As TIPOSEXAMEN, ByRef existen_calificaciones As Boolean) As DataRow
        Try
            If DT_Parciales IsNot Nothing AndAlso DT_Parciales.Rows.Count > 0 Then
                For x As Short = 0 To DT_Parciales.Rows.Count - 1
                    ' Only the student's row whose numero_parcial is the requested type fills the
                    ' grade cell and sets existen_calificaciones.
                    If DT_Parciales.Rows(x)("clave_unica") = clave_unica AndAlso DT_Parciales.Rows(x)("numero_parcial") = obj_tipo_examen Then
                        Select Case DT_Parciales.Rows(x)("numero_parcial")
                            Case Is = 1
                                renglon("calificacion") = DT_Parciales.Rows(x)("calificacion")
                                If obj_tipo_examen = TIPOSEXAMEN.PARCIAL1 Then
                                    existen_calificaciones = True
                                End If
                            Case Is = 2
                                renglon("calificacion") = DT_Parciales.Rows(x)("calificacion")
                                If obj_tipo_examen = TIPOSEXAMEN.PARCIAL2 Then
                                    existen_calificaciones = True
                                End If
                            Case Is = 3
                                renglon("calificacion") = DT_Parciales.Rows(x)("calificacion")
                                If obj_tipo_examen = TIPOSEXAMEN.PARCIAL3 Then
                                    existen_calificaciones = True
                                End If
                            Case Is = 4
                                renglon("calificacion") = DT_Parciales.Rows(x)("calificacion")
                                If obj_tipo_examen = TIPOSEXAMEN.ORDINARIO AndAlso Not ordinario Then
                                    existen_calificaciones = True
                                End If
                            Case Is = 5
                                renglon("calificacion") = DT_Parciales.Rows(x)("calificacion")
                                If obj_tipo_examen = TIPOSEXAMEN.EXTRA AndAlso Not ordinario Then
                                    existen_calificaciones = True
                                End If
                            Case Is = 6
                                renglon("calificacion") = DT_Parciales.Rows(x)("calificacion")
                                If obj_tipo_examen = TIPOSEXAMEN.TITULO AndAlso Not ordinario Then
                                    existen_calificaciones = True
                                End If
                        End Select
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error al buscar parciales", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return renglon
    End Function


#End Region


End Class
