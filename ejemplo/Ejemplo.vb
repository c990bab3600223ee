' Finds a term's missing grades with FRegresa_Datos and prints the table of exams it returns.
' Arguments: connection string, ciclo, periodo, todos (True/False), exam type number, es_ordinario (0/1).
Module Ejemplo

    Sub Main(ByVal args As String())
        If args.Length < 6 Then
            Console.WriteLine("Uso: Ejemplo.exe <conexion> <ciclo> <periodo> <todos True|False> <tipo de examen> <es_ordinario 0|1>")
            Environment.Exit(2)
        End If
        Dim formulario As New FRegresa_Datos(args(0), args(1), args(2), CBool(args(3)), CInt(args(4)), CShort(args(5)))
        Dim tabla As DataTable = formulario.Busca_Calificaciones_Faltantes()
        If tabla Is Nothing Then
            Console.WriteLine("Ningún examen tiene calificaciones faltantes.")
            Return
        End If
        Console.WriteLine(String.Join(vbTab, tabla.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine(String.Join(vbTab, fila.ItemArray))
        Next
    End Sub

End Module
