' One test a job, through the library's public classes as a caller joins them.
Public Class Trabajos

    ''' <summary>
    ''' Each test starts from empty tables, since the helpers insert rows with fixed keys.
    ''' </summary>
    Public Sub New()
        Limpiar()
    End Sub

    ' Subject 100 with two exams; student 1 passed the ordinario, student 2 got 5.5, student 3
    ' has no grade.
    Private Sub Termino_Ordinario()
        Materia(100, 1, 2)
        Inscribir(100, "01", 1, 2, 3)
        ' With these grades, the ordinario exam (type 4) lists student 3. The extra exam (type 5)
        ' lists student 2, because 5.5 lies from 5 to below 6. Type 6 lists nobody.
        Examenes(100, "01", 4, 5, 6)
        Kardex(1, 100, 1, "8")
        Kardex(2, 100, 1, "5.5")
    End Sub

    <Fact>
    Public Sub Sin_servidor_devuelve_Nothing()
        ' Nothing listens on port 1 of loopback, and Connect Timeout=2 ends the attempt quickly.
        ' The test holds that a failed connection yields Nothing rather than an exception.
        Dim formulario As New FRegresa_Datos("Data Source=127.0.0.1,1;User ID=sa;Password=x;Connect Timeout=2", CICLO, PERIODO, True, FRegresa_Datos.TIPOSEXAMEN.ORDINARIO, 1)
        Assert.Null(formulario.Busca_Calificaciones_Faltantes())
    End Sub

    <Fact>
    Public Sub Termino_ordinario_completo()
        Termino_Ordinario()
        Examenes(100, "01", 7)
        ' Student 9's earlier row, of type 1 with ordinario 0, is absent from the expected list,
        ' so a full ordinary run clears it.
        Registrar(9, 100, "01", 1, 0)

        Dim resultado = New FRegresa_Datos(CONEXION, CICLO, PERIODO, True, FRegresa_Datos.TIPOSEXAMEN.ORDINARIO, 1).Busca_Calificaciones_Faltantes()

        Assert.Equal({"3/100/01/4/1/1", "2/100/01/5/1/1", "1/100/01/7/1/1", "2/100/01/7/1/1", "3/100/01/7/1/1"}, Registrados())
        ' Only exams with missing grades come back. Type 6 has none and is left out, and type 7
        ' counts all three students.
        Assert.Equal({"100/01/4/900/1", "100/01/5/900/1", "100/01/7/900/3"}, Examenes_Faltantes(resultado))
    End Sub

    <Fact>
    Public Sub Termino_especial_completo()
        Materia(200, 1, 4)
        Inscribir(200, "01", 1, 2)
        Examenes(200, "01", 1, 2, 3, 4, 5, 6)
        ' Student 1 already has the type 1 grade, so type 1 lists only student 2 and counts 1,
        ' while types 2 to 6 list both students.
        Calificacion(200, "01", 1, 1, "8", 1)

        Dim resultado = New FRegresa_Datos(CONEXION, CICLO, PERIODO, True, FRegresa_Datos.TIPOSEXAMEN.ORDINARIO, 0).Busca_Calificaciones_Faltantes()

        Assert.Equal({"2/200/01/1/1/0", "1/200/01/2/1/0", "2/200/01/2/1/0", "1/200/01/3/1/0", "2/200/01/3/1/0", "1/200/01/4/1/0", "2/200/01/4/1/0",
                      "1/200/01/5/1/0", "2/200/01/5/1/0", "1/200/01/6/1/0", "2/200/01/6/1/0"}, Registrados())
        Assert.Equal({"200/01/1/900/1", "200/01/2/900/2", "200/01/3/900/2", "200/01/4/900/2", "200/01/5/900/2", "200/01/6/900/2"}, Examenes_Faltantes(resultado))
    End Sub

    <Fact>
    Public Sub Un_tipo_de_examen()
        Termino_Ordinario()
        Registrar(9, 100, "01", 4, 1)
        Registrar(9, 100, "01", 5, 1)

        Dim resultado = New FRegresa_Datos(CONEXION, CICLO, PERIODO, False, FRegresa_Datos.TIPOSEXAMEN.EXTRA, 1).Busca_Calificaciones_Faltantes()

        Assert.Equal({"9/100/01/4/1/1", "2/100/01/5/1/1"}, Registrados())
        Assert.Equal({"100/01/5/900/1"}, Examenes_Faltantes(resultado))
    End Sub

    ' Group 01: no student has a regularización grade, so all are recorded. Group 02: student 3
    ' has one (kardex type 4), so none is.
    <Fact>
    Public Sub Regularizacion()
        Materia(100, 1, 2)
        Inscribir(100, "01", 1, 2)
        Inscribir(100, "02", 3, 4)
        Examenes(100, "01", 4, 7)
        Examenes(100, "02", 4, 7)
        Kardex(3, 100, 4, "7")

        Dim resultado = New FRegresa_Datos(CONEXION, CICLO, PERIODO, False, FRegresa_Datos.TIPOSEXAMEN.REGULAR, 1).Busca_Calificaciones_Faltantes()

        Assert.Equal({"1/100/01/7/1/1", "2/100/01/7/1/1"}, Registrados())
        Assert.Equal({"100/01/7/900/2"}, Examenes_Faltantes(resultado))
    End Sub

    <Fact>
    Public Sub Un_grupo()
        Termino_Ordinario()
        Dim buscador As New BuscarAlumnos(CONEXION, CICLO, PERIODO, "100", "01", BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, True)

        buscador.Cargar_dll()

        Assert.Equal({"3/100/01/4/1/1"}, Registrados())
        ' Cargar_dll also writes the missing count on the group's exams: 1 for type 4 and 0 for
        ' types 5 and 6, which an ordinario search does not list.
        Assert.Equal({"4/1", "5/0", "6/0"}, Filas(Consultar("SELECT * FROM gruposExamenes ORDER BY clave_tipo_examen"), "clave_tipo_examen", "alumnos_faltan"))
        ' The grid dgv_datos is looked up by name. Student 3's grade shows as empty because &
        ' treats a null cell value as an empty string.
        Dim rejilla = CType(buscador.Controls("dgv_datos"), DataGridView)
        Assert.Equal({"1/8", "2/5.5", "3/"}, rejilla.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("clave_unica").Value & "/" & r.Cells("calificacion").Value))
    End Sub

    <Fact>
    Public Sub Un_grupo_regularizacion()
        Materia(100, 1, 2)
        Inscribir(100, "01", 1, 2)
        Examenes(100, "01", 7)
        Dim buscador As New BuscarAlumnos_Reg(CONEXION, CICLO, PERIODO, "100", "01", BuscarAlumnos_Reg.TIPOSEXAMEN.REGULAR)

        buscador.Cargar_dll()

        Assert.Equal({"1/100/01/7/1/1", "2/100/01/7/1/1"}, Registrados())
        ' The one exam of type 7 counts both students of the group.
        Assert.Equal({"7/2"}, Filas(Consultar("SELECT * FROM gruposExamenes"), "clave_tipo_examen", "alumnos_faltan"))
        Dim rejilla = CType(buscador.Controls("dgv_datos"), DataGridView)
        Assert.Equal(2, rejilla.Rows.Count)
    End Sub

End Class
