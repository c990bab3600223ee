' Shows the enrolled students for one cycle, period, subject and group in a grid, with any
' ordinary or extraordinary grade found in their kardex, and sends students to an insertion
' procedure when no grade of the selected exam type exists. Cargar_dll sets the order:
' Cargar_Datos runs Consulta_Capturas7 and checks the subject area, then Cargar_DatagridView
' builds the grid and makes the insert calls. Actualiza_Numero_Alumnos_Faltan_BD runs last, and
' only if both earlier steps succeed. The keys and exam type given to the constructor are kept in
' private fields that every step reads, and all procedures share one sqlconexion, which each opens
' and closes around its own query. Result sets are read by position through the TABLAS values, so
' the procedure's output order is part of the contract.
Imports System.Data.SqlClient

Public Class BuscarAlumnos_Reg
#Region "VARIABLES"
    ''' <summary>
    ''' The cycle, period, subject and group keys are set only by the constructor and are sent as
    ''' stored procedure parameters. Cargar_Datos and CargarDatos receive them as arguments with the
    ''' same names, which hide these fields inside those methods.
    ''' </summary>
    Private clave_ciclo_escolar As String
    Private periodo As String
    Private clave_materia As String
    Private clave_grupo As String
    ''' <summary>
    ''' Every database method uses this connection, opening it before filling and closing it
    ''' afterwards. It must be closed when a query starts, because Open on an already open
    ''' SqlConnection throws and the query would then end in its Catch.
    ''' </summary>
    Private sqlconexion As SqlConnection
    ''' <summary>
    ''' Cargar_Datos sets this to the INSCRIP_REV result set, or to Nothing when that set has no
    ''' rows.
    ''' </summary>
    Private DT_Inscripciones As DataTable
    Private obj_tipo_examen As Int16
    ''' <summary>
    ''' Filled through the ByRef argument of Cargar_Datos with the first cell of the AREA result
    ''' set, or with AREAS.OTRA when that set is empty.
    ''' </summary>
    Private area_materia As Int32
    Dim DT_grupos As DataTable
#End Region
#Region "ENUMERACIONES"
    ''' <summary>
    ''' Exam type codes as stored in the kardex clave_tipo_examen column. The kardex search compares
    ''' each code with the selected type minus 3, so REGULAR (7) looks for ORDINARIO (4) and
    ''' PASANTIA (8) looks for EXTRA (5).
    ''' </summary>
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
    ''' <summary>
    ''' Positions of the result sets that Consulta_Capturas7 returns in the filled DataSet. The
    ''' procedure's output order must match these indexes, and an index past the last returned table
    ''' throws.
    ''' </summary>
    Enum TABLAS
        INSCRIP = 0
        PARCIAL_PUB = 1
        CALIF_NO_PUB = 2
        KARDEX = 3
        AREA = 4
        NO_CLASES = 5
        INSCRIP_REV = 6
        FALTAS = 7
    End Enum
    Public Enum COLUMNAS
        FP1 = 3
        P1 = 4
        FP2 = 5
        P2 = 6
        FP3 = 7
        P3 = 8
        ORD = 9
        EXTR = 10
        TIT = 11
        REG = 12
    End Enum
    Enum TIPOCALIFACION
        DES = 0
        P1 = 1
        P2 = 2
        P3 = 3
        ORD = 4
        EXT = 5
        TIT = 6
        REG = 7
    End Enum
    Enum TIPO_VALIDACION
        ALPHA_NUMERO = 1
        ENTEROS = 2
        LETRAS = 3
    End Enum
    Enum FALTAS
        NADA = 0
        PARCIAL1 = 1
        PARCIAL2 = 2
        PARCIAL3 = 3
    End Enum
    Enum RET_VAL
        INCORRECTO
        CORRECTO
        CONDICION
        CORRECTO_LETRA
    End Enum
    Enum INSERCION
        BIEN = 1
        MAL = 2
        EXTRAMAL = 3
    End Enum
    ''' <summary>
    ''' Regresa_Area rejects the DUI and SS areas, and OTRA marks a missing area row.
    ''' </summary>
    Enum AREAS
        OTRA = -1
        DUI = 4
        SS = 5
    End Enum

    ''' <summary>
    ''' Only stores the keys and builds the connection object; no query runs until Cargar_dll is
    ''' called.
    ''' </summary>
    Public Sub New(ByVal cadena_conexion As String, ByVal ciclo_escolar As String, ByVal priodo As String, ByVal cve_materia As String, ByVal grupo As String, ByVal tipo_examen_capturar As TIPOSEXAMEN)
        InitializeComponent()
        clave_ciclo_escolar = ciclo_escolar
        periodo = priodo
        clave_materia = cve_materia
        clave_grupo = grupo
        obj_tipo_examen = tipo_examen_capturar
        My.Settings.ChangeConnectionString = cadena_conexion
        sqlconexion = New SqlClient.SqlConnection(My.Settings.conexion.ToString)
    End Sub
#End Region
    ''' <summary>
    ''' Empty, so showing the form loads nothing; the grid is filled by calling Cargar_dll.
    ''' </summary>
    Private Sub BuscarAlumnos_Reg_Load( _
ByVal sender As System.Object, ByVal e As System.EventArgs) _
Handles MyBase.Load

    End Sub
#Region "FUNCIONES"
    ''' <summary>
    ''' Runs the load in a fixed order: query and area check, then grid build with insertions, then
    ''' the count update. Each step runs only if the one before returned True, so an empty enrolment
    ''' set or a DUI or SS area leaves the grid untouched and skips every procedure after the query.
    ''' The DataSet created here is replaced through the ByRef parameter of Cargar_Datos.
    ''' </summary>
    Function Cargar_dll() As DataTable
        Dim DS_Datos As DataSet
        DS_Datos = New DataSet
        If Cargar_Datos(DS_Datos, clave_ciclo_escolar, periodo, clave_grupo, clave_materia, area_materia, DT_Inscripciones) Then
            If Cargar_DatagridView(dgv_datos, area_materia, DS_Datos) Then
                ' Runs only after the grid was built and the insert calls were made, and its
                ' result is not checked.
                Actualiza_Numero_Alumnos_Faltan_BD(clave_ciclo_escolar, periodo, obj_tipo_examen)
            End If
        Else
        End If
        ' Returns Nothing on every path; the outcome shows only in dgv_datos and in the database.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True only when the query produced a DataSet, its INSCRIP table has at least one row
    ''' and Regresa_Area accepts the area. The outputs are DS_Datos, area_materia and the field
    ''' DT_Inscripciones; the DT_Inscripciones parameter itself is not assigned.
    ''' </summary>
    Private Function Cargar_Datos(ByRef DS_Datos As DataSet, ByVal clave_ciclo_escolar As String, ByVal periodo As String, ByVal clave_grupo As String, ByVal clave_materia As String, ByRef area_materia As Integer, ByRef DT_Inscripciones As DataTable) As Boolean
        ' A new connection object is built from the settings on each load and replaces the one
        ' made by the constructor.
        sqlconexion = New SqlClient.SqlConnection(My.Settings.conexion.ToString)
        DS_Datos = Consulta_Capturas_BD(clave_ciclo_escolar, periodo, clave_grupo, clave_materia)
        If DS_Datos IsNot Nothing AndAlso DS_Datos.Tables(TABLAS.INSCRIP).Rows.Count > 0 Then
            If Regresa_Area(DS_Datos.Tables(TABLAS.AREA), area_materia) Then
                ' INSCRIP_REV is optional, and an empty set still counts as success. Later kardex
                ' lookups then find nothing, because the search walks this table.
                If DS_Datos.Tables(TABLAS.INSCRIP_REV) IsNot Nothing AndAlso DS_Datos.Tables(TABLAS.INSCRIP_REV).Rows.Count > 0 Then
                    Me.DT_Inscripciones = DS_Datos.Tables(TABLAS.INSCRIP_REV)
                Else
                    Me.DT_Inscripciones = Nothing
                End If
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds a fresh four-column table, binds it to the grid and adds one row for each INSCRIP
    ''' record. hay_insc becomes True once any student has a kardex grade matching the selected exam
    ''' type, and then stays True. Students go to Inserta_Alumnos_BD only when no such grade exists:
    ''' first the CALIF_NO_PUB rows for this exam with publicada 0, or, if none of those matched,
    ''' every enrolled student with publicada 1.
    ''' </summary>
    Private Function CargarDatos(ByRef dgv_datos As DataGridView, ByVal clave_ciclo_escolar As String, ByVal periodo As String, ByVal clave_grupo As String, ByVal clave_materia As String, ByVal area_materia As Integer, ByVal DS_dATOS As DataSet) As Boolean
        Dim DT_gridview As DataTable
        DT_gridview = Crea_Columnas_DataTablexCodigo()
        Dim bien_inserta As Boolean = False
        Dim hay_insc As Boolean = False
        dgv_datos.DataSource = Nothing
        ' The DataSource is cleared before binding so the grid regenerates its columns from
        ' DT_gridview, which Prepara_Columnas_DataGridView then looks up by name.
        dgv_datos.DataSource = DT_gridview
        dgv_datos = Prepara_Columnas_DataGridView(dgv_datos)
        If DS_dATOS.Tables(TABLAS.INSCRIP) IsNot Nothing AndAlso DS_dATOS.Tables(TABLAS.INSCRIP).Rows.Count > 0 Then
            ' Int16 counters limit each loop in this method to 32767 rows; a larger result set
            ' overflows the counter.
            For num_renglon As Int16 = 0 To DS_dATOS.Tables(TABLAS.INSCRIP).Rows.Count - 1
                DT_gridview = Inserta_Renglones_DataTablexCodigo(DS_dATOS.Tables(TABLAS.INSCRIP).Rows(num_renglon), DT_gridview, num_renglon, DS_dATOS, obj_tipo_examen, hay_insc)
            Next
        End If
        If hay_insc = False Then
            If DS_dATOS.Tables(TABLAS.CALIF_NO_PUB) IsNot Nothing AndAlso DS_dATOS.Tables(TABLAS.CALIF_NO_PUB).Rows.Count > 0 Then
                For num_renglon As Int16 = 0 To DS_dATOS.Tables(TABLAS.CALIF_NO_PUB).Rows.Count - 1
                    ' Rows for other exam numbers are skipped. bien_inserta is set for each
                    ' matching row whatever Inserta_Alumnos_BD returns, so a failed insert still
                    ' prevents the fallback below.
                    If DS_dATOS.Tables(TABLAS.CALIF_NO_PUB).Rows(num_renglon).Item("numero_parcial") = obj_tipo_examen Then
                        Inserta_Alumnos_BD(DS_dATOS.Tables(TABLAS.CALIF_NO_PUB).Rows(num_renglon).Item("clave_unica"), Me.clave_materia, Me.clave_grupo, obj_tipo_examen, 0)
                        bien_inserta = True
                    End If
                Next
            End If
        End If
        ' Fallback for when there are no grades and no unpublished rows for this exam: each grid
        ' row is matched back to INSCRIP by clave_unica and inserted as published. Since the grid
        ' rows come from INSCRIP, each student matches at least its own source row. A clave_unica
        ' repeated in INSCRIP is inserted once per matching pair, so two copies give four calls.
        If bien_inserta = False AndAlso hay_insc = False AndAlso DT_gridview.Rows.Count > 0 Then
            If DS_dATOS.Tables(TABLAS.INSCRIP) IsNot Nothing AndAlso DS_dATOS.Tables(TABLAS.INSCRIP).Rows.Count > 0 Then
                For num_renglon As Int16 = 0 To DT_gridview.Rows.Count - 1
                    For num_renglon_ins As Int16 = 0 To DS_dATOS.Tables(TABLAS.INSCRIP).Rows.Count - 1
                        If DT_gridview.Rows(num_renglon)("clave_unica") = DS_dATOS.Tables(TABLAS.INSCRIP).Rows(num_renglon_ins)("clave_unica") Then
                            Inserta_Alumnos_BD(DS_dATOS.Tables(TABLAS.INSCRIP).Rows(num_renglon_ins)("clave_unica"), Me.clave_materia, Me.clave_grupo, obj_tipo_examen, 1)
                        End If
                    Next
                Next
            End If
        End If
        ' Every path returns True, so failed insert calls are not reported to the caller.
        Return True
    End Function
    ''' <summary>
    ''' Points the form's dgv_datos field at the given grid and lets CargarDatos fill it. Since
    ''' CargarDatos returns True on every path, so does this method.
    ''' </summary>
    Private Function Cargar_DatagridView(ByRef datagridview_datos As DataGridView, ByRef area_materia As Integer, ByVal DS_Datos As DataSet) As Boolean
        dgv_datos = datagridview_datos
        If CargarDatos(datagridview_datos, clave_ciclo_escolar, periodo, clave_grupo, clave_materia, area_materia, DS_Datos) = True Then
            datagridview_datos = dgv_datos
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' For one student, finds the INSCRIP_REV rows with the same clave_unica and then, for each of
    ''' them, the student's kardex rows whose clave_materia equals that row's
    ''' clave_materia_insertar. This method only ever sets existen_calificaciones and mostrar_alumno
    ''' to True and never resets them, so the caller's flags accumulate across students. The
    ''' returned row is the same object that was passed in, possibly with regularizacion filled.
    ''' </summary>
    Private Function Busca_Faltas_Calificaciones_KardexClaveUnica(ByVal DT_Kardex As DataTable, ByVal clave_unica As String, ByVal renglon As DataRow, ByVal obj_tipo_examen As TIPOSEXAMEN, ByRef existen_calificaciones As Boolean, ByVal DT_Inscripciones As DataTable, ByRef mostrar_alumno As Boolean) As DataRow
        Try
            ' With a null or empty inscription table the search does nothing and the row comes
            ' back unchanged.
            If DT_Inscripciones IsNot Nothing AndAlso DT_Inscripciones.Rows.Count > 0 Then
                For num_insc As Int16 = 0 To DT_Inscripciones.Rows.Count - 1
                    If DT_Inscripciones.Rows(num_insc).Item("clave_unica") = clave_unica Then
                        If DT_Kardex IsNot Nothing AndAlso DT_Kardex.Rows.Count > 0 Then
                            For num_kardex As Int16 = 0 To DT_Kardex.Rows.Count - 1
                                If DT_Inscripciones.Rows(num_insc).Item("clave_unica") = DT_Kardex.Rows(num_kardex).Item("clave_unica") AndAlso DT_Inscripciones.Rows(num_insc).Item("clave_materia_insertar") = DT_Kardex.Rows(num_kardex).Item("clave_materia") Then
                                    ' Kardex codes 1 to 3 only flag an existing grade, codes 4 and
                                    ' 5 also copy the grade into the row, and any other code is
                                    ' ignored. For example, with REGULAR (7) selected, 7 - 3 = 4,
                                    ' so an ORDINARIO kardex row sets both flags while a PARCIAL1
                                    ' row does not.
                                    Select Case DT_Kardex.Rows(num_kardex).Item("clave_tipo_examen")
                                        Case TIPOSEXAMEN.PARCIAL1
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(num_kardex).Item("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case TIPOSEXAMEN.PARCIAL2
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(num_kardex).Item("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case TIPOSEXAMEN.PARCIAL3
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(num_kardex).Item("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                            End If
                                        Case TIPOSEXAMEN.ORDINARIO, TIPOSEXAMEN.EXTRA
                                            ' The grade is copied for each ordinary or
                                            ' extraordinary match whatever type is selected, so
                                            ' with several matches the last one in kardex order
                                            ' stays in the cell.
                                            renglon.Item("regularizacion") = DT_Kardex.Rows(num_kardex).Item("calificacion")
                                            If obj_tipo_examen - 3 = DT_Kardex.Rows(num_kardex).Item("clave_tipo_examen") Then
                                                existen_calificaciones = True
                                                mostrar_alumno = True
                                            End If
                                    End Select
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception, for example a column missing from a result set, ends the search with
            ' a message. The row keeps whatever was filled before the failure and the caller still
            ' adds it.
            MessageBox.Show("Error al buscar calificaciones", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return renglon
    End Function

    Private Function Consulta_Capturas_BD(ByVal ciclo As String, ByVal periodo As String, ByVal grupo As String, ByVal clave_materia As String) As DataSet
#Region "OBJETOS"
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter
        Dim DataSet_resultado As DataSet = Nothing
#End Region
        sqlDataAdapter = New SqlClient.SqlDataAdapter("Consulta_Capturas7", sqlconexion)
        sqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
#Region "PARAMETROS DEL PROCEDIMIENTO ALMACENADO"
        sqlDataAdapter.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        sqlDataAdapter.SelectCommand.Parameters("@ciclo").Value = ciclo
        sqlDataAdapter.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        sqlDataAdapter.SelectCommand.Parameters("@periodo").Value = periodo
        sqlDataAdapter.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        sqlDataAdapter.SelectCommand.Parameters("@clave_grupo").Value = grupo
        sqlDataAdapter.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        ' clave_materia is a string assigned to an Int parameter, so a non-numeric key fails when
        ' the command executes and ends in the Catch below.
        sqlDataAdapter.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        sqlDataAdapter.SelectCommand.Parameters.Add("@examen_regu", SqlDbType.Int, 1)
        sqlDataAdapter.SelectCommand.Parameters("@examen_regu").Value = 1
        sqlDataAdapter.SelectCommand.Parameters.Add("@ordinario", SqlDbType.Int, 1)
        sqlDataAdapter.SelectCommand.Parameters("@ordinario").Value = 1
#End Region
        Try
            sqlconexion.Open()
            DataSet_resultado = New DataSet
            sqlDataAdapter.Fill(DataSet_resultado)
            sqlDataAdapter.Dispose()
            sqlconexion.Close()
            ' A procedure that returns no result set leaves the DataSet with zero tables, which is
            ' reported as no data found.
            If DataSet_resultado IsNot Nothing AndAlso DataSet_resultado.Tables.Count > 0 Then
                Return DataSet_resultado
            Else
                MessageBox.Show("NO fueron encontrados Datos", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error al consultar los datos", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Reached only on failure or an empty result: closes the connection if an exception left
        ' it open, then disposes the adapter before returning Nothing.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        sqlDataAdapter.Dispose()
        Return Nothing
    End Function

#Region "FUNCIONES PARA INSERTAR"

    ''' <summary>
    ''' Defines the table behind the grid. numero, clave_unica and nombre_alumno reject DBNull, so a
    ''' student whose alumno value is null makes Rows.Add in Inserta_Renglones_DataTablexCodigo
    ''' throw, and nothing in this class catches that. regularizacion stays null when no ordinary or
    ''' extraordinary grade is found.
    ''' </summary>
    Private Function Crea_Columnas_DataTablexCodigo() As DataTable
        Dim DT_data As DataTable
        DT_data = New DataTable("Datos")
        Dim columna As DataColumn = Nothing
        columna = New DataColumn("numero")
        columna.DataType = System.Type.GetType("System.Int16")
        columna.AllowDBNull = False
        columna.ReadOnly = False
        DT_data.Columns.Add(columna)
        columna = New DataColumn("clave_unica")
        columna.DataType = System.Type.GetType("System.Int64")
        columna.AllowDBNull = False
        columna.ReadOnly = False
        DT_data.Columns.Add(columna)
        columna = New DataColumn("nombre_alumno")
        columna.DataType = System.Type.GetType("System.String")
        columna.AllowDBNull = False
        columna.ReadOnly = False
        DT_data.Columns.Add(columna)
        columna = New DataColumn("regularizacion")
        columna.DataType = System.Type.GetType("System.String")
        columna.AllowDBNull = True
        columna.ReadOnly = False
        DT_data.Columns.Add(columna)

        Return DT_data
    End Function
    ''' <summary>
    ''' Adds an unbound text column at the left end of the grid, using the given name as both header
    ''' and name, and clears the selection.
    ''' </summary>
    Private Function Inserta_Columna(ByVal nombre As String, ByVal dgv As DataGridView) As DataGridView
        Dim columna_vinculo As New DataGridViewColumn
        With columna_vinculo
            .HeaderText = nombre
            .Name = nombre
            .CellTemplate = New DataGridViewTextBoxCell
        End With
        dgv.Columns.Insert(0, columna_vinculo)
        dgv.ClearSelection()
        Return dgv
    End Function
    ''' <summary>
    ''' Formats the four columns generated from the bound table. Each name must exist in the grid,
    ''' because Columns(name) returns Nothing for an unknown name and the property access that
    ''' follows throws. The last argument picks the sizing: 1 sizes to the header, 0 fills and 3
    ''' sets a fixed width of 100; numero takes the agregada branch, which ignores it.
    ''' </summary>
    Private Function Prepara_Columnas_DataGridView(ByVal dgv_datos As DataGridView) As DataGridView
        dgv_datos = Configura_Columna(dgv_datos, "numero", "Num.", True, True, True, DataGridViewContentAlignment.NotSet, DataGridViewContentAlignment.MiddleCenter, Color.White, 0)
        dgv_datos = Configura_Columna(dgv_datos, "clave_unica", "Clave Única", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.LightGray, 1)
        dgv_datos = Configura_Columna(dgv_datos, "nombre_alumno", "Nombre de Alumno", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleLeft, Color.White, 0)
        dgv_datos = Configura_Columna(dgv_datos, "regularizacion", "Regularización", True, True, False, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleCenter, Color.White, 3)

        Return dgv_datos
    End Function
    ''' <summary>
    ''' With agregada True the layout is fixed: centered cells and DisplayedCells sizing, and the
    ''' alignment and width arguments are not applied. Otherwise both alignments are applied and
    ''' ancho picks the sizing: 0 is Fill, 1 is ColumnHeader, 2 is DisplayedCells and any other
    ''' value gives a fixed Width of 100.
    ''' </summary>
    Private Function Configura_Columna(ByVal dgv_datos As DataGridView, ByVal col_nombre As String, ByVal encabezado As String, ByVal visible As Boolean, ByVal solo_lectura As Boolean, ByVal agregada As Boolean, ByVal align_header As DataGridViewContentAlignment, ByVal align_cell As DataGridViewContentAlignment, ByVal col_col As Color, Optional ByVal ancho As Int16 = 0) As DataGridView
        If agregada Then
            dgv_datos.Font = New Font("ARIAL", 9)
            dgv_datos.Columns(col_nombre).SortMode = DataGridViewColumnSortMode.NotSortable
            dgv_datos.Columns(col_nombre).Visible = visible
            dgv_datos.Columns(col_nombre).HeaderText = encabezado
            dgv_datos.Columns(col_nombre).ReadOnly = solo_lectura
            dgv_datos.Columns(col_nombre).AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
            dgv_datos.Columns(col_nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Else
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
    ''' Builds one grid row from an INSCRIP record: numero is the position plus one, followed by the
    ''' student key, the alumno name and then regularizacion from the kardex search.
    ''' existen_calificaciones is passed ByRef, so it reaches the caller's hay_insc; mostrar_alumno
    ''' is local to each call.
    ''' </summary>
    Private Function Inserta_Renglones_DataTablexCodigo(ByVal obj_participantes As DataRow, ByVal DT_gridview As DataTable, ByVal indice As Int16, ByVal DS_Datos As DataSet, ByVal obj_tipo_examen As TIPOSEXAMEN, ByRef existen_calificaciones As Boolean) As DataTable
        Dim renglon As DataRow = Nothing
        Dim mostrar_alumno As Boolean = False
        renglon = DT_gridview.NewRow
        ' indice is zero-based, so the first INSCRIP row gets 1, and the column converts the
        ' string to Int16.
        renglon.Item(0) = CStr(indice + 1)
        renglon.Item("clave_unica") = obj_participantes("clave_unica")
        renglon.Item("nombre_alumno") = obj_participantes("alumno")
        renglon = Busca_Faltas_Calificaciones_KardexClaveUnica(DS_Datos.Tables(TABLAS.KARDEX), obj_participantes("clave_unica"), renglon, obj_tipo_examen, existen_calificaciones, DS_Datos.Tables(TABLAS.INSCRIP_REV), mostrar_alumno)
        DT_gridview.Rows.Add(renglon)
        Return DT_gridview
    End Function
    ''' <summary>
    ''' Returns True only when an area row exists and its first cell is neither 4 (DUI) nor 5 (SS).
    ''' Area 4, for example, is still stored in area_materia but returns False, which stops
    ''' Cargar_dll before the grid is built. A null or empty table stores -1 and returns False.
    ''' </summary>
    Private Function Regresa_Area(ByVal DT_Area As DataTable, ByRef area_materia As Integer) As Boolean
        If DT_Area IsNot Nothing AndAlso DT_Area.Rows.Count > 0 Then
            ' A DBNull first cell cannot convert to Integer and throws here.
            area_materia = DT_Area.Rows(0)(0)
            If area_materia = AREAS.DUI OrElse area_materia = AREAS.SS Then
                Return False
            End If
        Else
            area_materia = AREAS.OTRA
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Runs Inserta_Alumnos_Faltan_Calificaciones for one student and reads the answer from the
    ''' first cell of the first two result sets. A 1 in the first set returns True without reading
    ''' the second, 0 then 1 returns True, -1 and -1 return False, and any other combination falls
    ''' through to False. If a needed row or the second table is missing, the indexing throws, a
    ''' message is shown and False is returned.
    ''' </summary>
    Private Function Inserta_Alumnos_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal clave_grupo As String, ByVal tipo_examen As TIPOSEXAMEN, ByVal publicada As Int16) As Boolean
#Region "OBJETOS"
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter
        Dim DataSet_resultado As DataSet = Nothing
#End Region
        sqlDataAdapter = New SqlClient.SqlDataAdapter("Inserta_Alumnos_Faltan_Calificaciones", sqlconexion)
        sqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
#Region "PARAMETROS DEL PROCEDIMIENTO ALMACENADO"
        ' publicada is 0 for rows taken from CALIF_NO_PUB and 1 for the INSCRIP fallback in
        ' CargarDatos.
        sqlDataAdapter.SelectCommand.Parameters.Add("@clave", SqlDbType.Int, 7)
        sqlDataAdapter.SelectCommand.Parameters("@clave").Value = clave_unica
        sqlDataAdapter.SelectCommand.Parameters.Add("@materia", SqlDbType.Int, 5)
        sqlDataAdapter.SelectCommand.Parameters("@materia").Value = clave_materia
        sqlDataAdapter.SelectCommand.Parameters.Add("@grupo", SqlDbType.Char, 2)
        sqlDataAdapter.SelectCommand.Parameters("@grupo").Value = clave_grupo
        sqlDataAdapter.SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 1)
        sqlDataAdapter.SelectCommand.Parameters("@tipo_examen").Value = tipo_examen
        sqlDataAdapter.SelectCommand.Parameters.Add("@publicada", SqlDbType.Int, 1)
        sqlDataAdapter.SelectCommand.Parameters("@publicada").Value = publicada
#End Region
        Try
            sqlconexion.Open()
            DataSet_resultado = New DataSet
            sqlDataAdapter.Fill(DataSet_resultado)
            sqlDataAdapter.Dispose()
            sqlconexion.Close()
            If DataSet_resultado IsNot Nothing AndAlso DataSet_resultado.Tables.Count > 0 Then
                If DataSet_resultado.Tables(0).Rows(0)(0) = -1 AndAlso DataSet_resultado.Tables(1).Rows(0)(0) = -1 Then
                    Return False
                ElseIf DataSet_resultado.Tables(0).Rows(0)(0) = 0 AndAlso DataSet_resultado.Tables(1).Rows(0)(0) = 1 Then
                    Return True
                ElseIf DataSet_resultado.Tables(0).Rows(0)(0) = 1 Then
                    Return True
                Else
                End If
            Else
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error al consultar los datos", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        sqlDataAdapter.Dispose()
        Return False
    End Function
#End Region
#Region "FUNCIONES VALIDACION"


    ''' <summary>
    ''' Runs Actualiza_Numero_Alumnos_Faltan_Calificaciones with the given cycle, period and type
    ''' plus the subject and group fields. Returns True only when the first cell of the first row
    ''' equals 1; an empty result, any other value or an error returns False, with a message shown
    ''' for the error.
    ''' </summary>
    Private Function Actualiza_Numero_Alumnos_Faltan_BD(ByVal ciclo As String, ByVal periodo As String, ByVal obj_tipo_examen As TIPOSEXAMEN) As Boolean
#Region "OBJETOS"
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter
        Dim DT_resultado As DataTable = Nothing
#End Region
        sqlDataAdapter = New SqlDataAdapter("Actualiza_Numero_Alumnos_Faltan_Calificaciones", sqlconexion)
        sqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
#Region "PARAMETROS DEL PROCEDIMIENTO ALMACENADO"
        sqlDataAdapter.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        sqlDataAdapter.SelectCommand.Parameters("@ciclo").Value = ciclo
        sqlDataAdapter.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        sqlDataAdapter.SelectCommand.Parameters("@periodo").Value = periodo
        sqlDataAdapter.SelectCommand.Parameters.Add("@tipo_examen", SqlDbType.Int, 1)
        sqlDataAdapter.SelectCommand.Parameters("@tipo_examen").Value = obj_tipo_examen
        ' Here the subject key is sent as Char(5), while the query and insert procedures receive
        ' it as Int.
        sqlDataAdapter.SelectCommand.Parameters.Add("@cve_materia", SqlDbType.Char, 5)
        sqlDataAdapter.SelectCommand.Parameters("@cve_materia").Value = clave_materia
        sqlDataAdapter.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 2)
        sqlDataAdapter.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo
#End Region
        Try
            sqlconexion.Open()
            DT_resultado = New DataTable
            sqlDataAdapter.Fill(DT_resultado)
            sqlDataAdapter.Dispose()
            sqlconexion.Close()
            If DT_resultado IsNot Nothing AndAlso DT_resultado.Rows.Count > 0 AndAlso DT_resultado.Rows(0)(0) = 1 Then
                Return True
            End If
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error al consultar los datos", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        sqlDataAdapter.Dispose()
        Return False
    End Function

#End Region

#End Region

#Region "PROCEDMIENTOS ALMACENADOS"

#Region "CAPTURAR DE CALIFICACIONES"

#Region "OBSOLETOS"

#End Region

#Region "ACTIVOS"

#Region "PARCIALES"


#End Region

#Region "ORDINARIO-EXTRAORDINARIO"

#End Region

#Region "TITULO"


#End Region

#End Region

#End Region


#End Region
End Class
