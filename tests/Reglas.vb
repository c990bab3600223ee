' The rules that the jobs rest on, through BuscarAlumnos, BuscarAlumnos_Reg and FRegresa_Datos.
Public Class Reglas

    Public Sub New()
        Limpiar()
    End Sub

    Private Sub Buscar(ByVal materia As Integer, ByVal grupo As String, ByVal tipo As BuscarAlumnos.TIPOSEXAMEN, ByVal ordinario As Boolean)
        Call New BuscarAlumnos(CONEXION, CICLO, PERIODO, CStr(materia), grupo, tipo, ordinario).Cargar_dll()
    End Sub

    ' Subjects of 1 to 3 exams allow ORDINARIO, PASANTIA, EXTRA and TITULO in an ordinary term
    ' and the parciales in a special one; of 4 to 6, every type in a special term only; any other
    ' count none.
    <Theory>
    <InlineData(2, BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, True, True)>
    <InlineData(2, BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, False, False)>
    <InlineData(2, BuscarAlumnos.TIPOSEXAMEN.PASANTIA, True, True)>
    <InlineData(2, BuscarAlumnos.TIPOSEXAMEN.PARCIAL1, False, True)>
    <InlineData(4, BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, True, False)>
    <InlineData(4, BuscarAlumnos.TIPOSEXAMEN.TITULO, False, True)>
    <InlineData(7, BuscarAlumnos.TIPOSEXAMEN.PARCIAL1, False, False)>
    Public Sub Numero_de_examenes_contra_tipo_y_termino(ByVal examenes As Integer, ByVal tipo As BuscarAlumnos.TIPOSEXAMEN, ByVal ordinario As Boolean, ByVal busca As Boolean)
        Materia(100, 1, examenes)
        Inscribir(100, "01", 1)

        Buscar(100, "01", tipo, ordinario)

        Assert.Equal(If(busca, 1, 0), Registrados().Length)
    End Sub

    <Theory>
    <InlineData(4)>
    <InlineData(5)>
    Public Sub Areas_4_y_5_se_omiten(ByVal area As Integer)
        Materia(100, area, 2)
        Inscribir(100, "01", 1)
        Examenes(100, "01", 4, 7)

        Buscar(100, "01", BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, True)
        Call New BuscarAlumnos_Reg(CONEXION, CICLO, PERIODO, "100", "01", BuscarAlumnos_Reg.TIPOSEXAMEN.REGULAR).Cargar_dll()

        Assert.Empty(Registrados())
    End Sub

    ' EXTRA lists an ordinario grade from 5 to below 6; TITULO an ordinario below 5 or NP, or an
    ' extraordinario below 6 or NP.
    <Fact>
    Public Sub Umbrales_de_extra_y_titulo()
        Materia(100, 1, 2)
        Inscribir(100, "01", 1, 2, 3, 4, 5, 6, 7, 8)
        Dim ordinarios = {"4.9", "5", "5.9", "6", "NP", "5", "5", "5"}
        For i As Integer = 0 To 7
            Kardex(i + 1, 100, 1, ordinarios(i))
        Next
        Kardex(6, 100, 2, "5.9")
        Kardex(7, 100, 2, "6")
        Kardex(8, 100, 2, "NP")

        Buscar(100, "01", BuscarAlumnos.TIPOSEXAMEN.EXTRA, True)
        Buscar(100, "01", BuscarAlumnos.TIPOSEXAMEN.TITULO, True)

        Assert.Equal({"2/100/01/5/1/1", "3/100/01/5/1/1", "1/100/01/6/1/1", "5/100/01/6/1/1", "6/100/01/6/1/1", "8/100/01/6/1/1"}, Registrados())
    End Sub

    ' Where a student has the grade, only those without one are recorded, another published parcial
    ' aside; where none has it, every student is.
    <Fact>
    Public Sub Algun_alumno_con_la_calificacion_contra_ninguno()
        Materia(200, 1, 4)
        Inscribir(200, "01", 1, 2, 5)
        Inscribir(200, "02", 3, 4)
        Calificacion(200, "01", 1, 2, "8", 1)
        Calificacion(200, "01", 5, 1, "9", 1)
        Calificacion(200, "02", 3, 1, "8", 1)

        Buscar(200, "01", BuscarAlumnos.TIPOSEXAMEN.PARCIAL2, False)
        Buscar(200, "02", BuscarAlumnos.TIPOSEXAMEN.PARCIAL2, False)

        Assert.Equal({"2/200/01/2/1/0", "5/200/01/2/1/0", "3/200/02/2/1/0", "4/200/02/2/1/0"}, Registrados())
    End Sub

    <Fact>
    Public Sub Calificaciones_no_publicadas_con_publicada_0()
        Materia(100, 1, 2)
        Inscribir(100, "01", 1, 2)
        Inscribir(100, "02", 3, 4)
        Calificacion(100, "01", 1, 4, "8", 0)
        Calificacion(100, "02", 3, 7, "8", 0)

        Buscar(100, "01", BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, True)
        Call New BuscarAlumnos_Reg(CONEXION, CICLO, PERIODO, "100", "02", BuscarAlumnos_Reg.TIPOSEXAMEN.REGULAR).Cargar_dll()

        Assert.Equal({"1/100/01/4/0/1", "2/100/01/4/1/1", "3/100/02/7/0/1"}, Registrados())
    End Sub

    ' A group with no enrolments records nothing and keeps its count; a term with no groups clears
    ' nothing and returns Nothing.
    <Fact>
    Public Sub Grupo_sin_inscripciones_y_termino_sin_grupos()
        Materia(100, 1, 2)
        Examenes(100, "01", 4)
        Consultar("UPDATE gruposExamenes SET alumnos_faltan = @v0", 3)
        Registrar(9, 100, "05", 4, 1)

        Buscar(100, "01", BuscarAlumnos.TIPOSEXAMEN.ORDINARIO, True)
        Dim resultado = New FRegresa_Datos(CONEXION, "2030-2031", PERIODO, True, FRegresa_Datos.TIPOSEXAMEN.ORDINARIO, 1).Busca_Calificaciones_Faltantes()

        Assert.Equal({"9/100/05/4/1/1"}, Registrados())
        Assert.Equal({"3"}, Filas(Consultar("SELECT alumnos_faltan FROM gruposExamenes"), "alumnos_faltan"))
        Assert.Null(resultado)
    End Sub

End Class
