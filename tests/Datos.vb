' Rows for each test, written through the stand-in in stubs/ like any SqlClient caller.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Datos

    Public Const CONEXION As String = "Data Source=127.0.0.1,1433;Initial Catalog=escolar;User ID=sa;Password=x"
    Public Const CICLO As String = "2024-2025"
    Public Const PERIODO As String = "01"
    ''' <summary>
    ''' Examenes writes this as rpe_profesor on every exam group, which is why the expected result
    ''' rows in Trabajos carry 900.
    ''' </summary>
    Public Const PROFESOR As Integer = 900

    Public Function Consultar(ByVal sql As String, ByVal ParamArray valores As Object()) As DataTable
        Using conexion_bd As New SqlClient.SqlConnection(CONEXION)
            Dim adaptador As New SqlClient.SqlDataAdapter(sql, conexion_bd)
            For i As Integer = 0 To valores.Length - 1
                adaptador.SelectCommand.Parameters.AddWithValue("@v" & i, valores(i))
            Next
            Dim tabla As New DataTable
            adaptador.Fill(tabla)
            Return tabla
        End Using
    End Function

    Public Sub Limpiar()
        ' Every listed table is emptied before each test. The assembly-wide CollectionBehavior
        ' turns off parallel test runs because all tests share one database.
        For Each tabla In {"alumnos", "materias", "inscripciones", "calificaciones", "kardex", "gruposExamenes", "Alumnos_Faltan_Calificaciones"}
            Consultar("DELETE FROM " & tabla)
        Next
    End Sub

    Public Sub Materia(ByVal clave As Integer, ByVal area As Integer, ByVal numero_examenes As Integer)
        Consultar("INSERT INTO materias VALUES (@v0, @v1, @v2)", clave, area, numero_examenes)
    End Sub

    ' Enrols the students in the group, under the same subject for the kardex.
    Public Sub Inscribir(ByVal materia As Integer, ByVal grupo As String, ByVal ParamArray claves As Integer())
        For Each clave In claves
            ' INSERT IGNORE is MariaDB syntax passed through unchanged. It skips a student already
            ' in alumnos, so the same key can be enrolled again under another group or subject.
            Consultar("INSERT IGNORE INTO alumnos VALUES (@v0, @v1)", clave, "Alumno " & clave)
            Consultar("INSERT INTO inscripciones VALUES (@v0, @v1, @v2, @v3, @v4, @v2)", CICLO, PERIODO, materia, grupo, clave)
        Next
    End Sub

    Public Sub Examenes(ByVal materia As Integer, ByVal grupo As String, ByVal ParamArray tipos As Integer())
        For Each tipo In tipos
            ' Columns not listed, alumnos_faltan among them, take the table's defaults. Tests
            ' later read the count the library writes into alumnos_faltan.
            Consultar("INSERT INTO gruposExamenes (CLAVE_CICLO_ESCOLAR, PERIODO, clave_tipo_examen, rpe_profesor, CLAVE_MATERIA, clave_grupo) VALUES (@v0, @v1, @v2, @v3, @v4, @v5)",
                      CICLO, PERIODO, tipo, PROFESOR, materia, grupo)
        Next
    End Sub

    Public Sub Calificacion(ByVal materia As Integer, ByVal grupo As String, ByVal clave As Integer, ByVal tipo As Integer, ByVal calificacion_ As String, ByVal publicada As Integer)
        Consultar("INSERT INTO calificaciones VALUES (@v0, @v1, @v2, @v3, @v4, @v5, @v6, @v7)", CICLO, PERIODO, materia, grupo, clave, tipo, calificacion_, publicada)
    End Sub

    Public Sub Kardex(ByVal clave As Integer, ByVal materia As Integer, ByVal tipo_kardex As Integer, ByVal calificacion_ As String)
        Consultar("INSERT INTO kardex VALUES (@v0, @v1, @v2, @v3, @v4, @v5)", CICLO, PERIODO, clave, materia, tipo_kardex, calificacion_)
    End Sub

    Public Sub Registrar(ByVal clave As Integer, ByVal materia As Integer, ByVal grupo As String, ByVal tipo As Integer, ByVal ordinario As Integer)
        Consultar("INSERT INTO Alumnos_Faltan_Calificaciones VALUES (@v0, @v1, @v2, @v3, 1, @v4)", clave, materia, grupo, tipo, ordinario)
    End Sub

    ' Alumnos_Faltan_Calificaciones as "clave/materia/grupo/tipo/publicada/ordinario".
    Public Function Registrados() As String()
        ' The ORDER BY fixes the order tests compare against: subject, group, exam type, then
        ' student. For example, 3/100/01/4/1/1 is student 3, subject 100, group 01, exam type 4,
        ' publicada 1, ordinario 1.
        Return Filas(Consultar("SELECT * FROM Alumnos_Faltan_Calificaciones ORDER BY clave_materia, clave_grupo, tipo_examen, clave_unica"),
                     "clave_unica", "clave_materia", "clave_grupo", "tipo_examen", "publicada", "ordinario")
    End Function

    Public Function Filas(ByVal tabla As DataTable, ByVal ParamArray columnas As String()) As String()
        If tabla Is Nothing Then Return Nothing
        ' A Nothing table gives Nothing, so an assertion against it fails rather than throwing
        ' here. Otherwise each row keeps the table's order, joined from the named columns.
        Return tabla.Rows.Cast(Of DataRow)().Select(Function(fila) String.Join("/", columnas.Select(Function(c) CStr(fila(c))))).ToArray()
    End Function

    ' The table that Busca_Calificaciones_Faltantes returned, as "materia/grupo/tipo/profesor/faltan".
    Public Function Examenes_Faltantes(ByVal tabla As DataTable) As String()
        Return Filas(tabla, "clave_materia", "clave_grupo", "tipo_examen", "rpe_profesor", "alumnos_faltan")
    End Function

End Module
