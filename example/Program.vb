' Registers students and books, records a loan and a delivery, finds them by number,
' then saves the DataSet to the XML file named by the first argument and loads it back.
Imports Book_Provider

Module Program
    Sub Main(args As String())
        ' Without a path argument the program sets exit code 1 and returns before building any
        ' data, so no file is written.
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: Example.exe <file.xml>")
            Environment.ExitCode = 1
            Return
        End If
        Dim ds As New DataSet26()
        ' No registration number is passed here; the table assigns it, and the tests check that
        ' each new row gets the previous number plus one.
        Dim ana = ds.T_Alumnos.AddT_AlumnosRow("2026", "Ana Gomez", "RNE-1001", "Tecnica", "3", "A", "Luis Vera", "01/03/2026")
        ds.T_Alumnos.AddT_AlumnosRow("2026", "Pedro Ruiz", "RNE-1002", "General", "2", "B", "Luis Vera", "01/03/2026")
        Dim algebra = ds.T_Inventario.AddT_InventarioRow("2026", "Algebra", "Baldor", "Patria", "40", "Matematica", "MAT-01", "Tecnica", "3", "A", "Luis Vera", "01/03/2026")
        ds.T_Inventario.AddT_InventarioRow("2026", "Fisica", "Resnick", "Cecsa", "25", "Ciencias", "FIS-02", "General", "2", "B", "Luis Vera", "01/03/2026")
        ' The loan takes its student and book fields from the rows kept above instead of retyping
        ' them, so its values match those rows as they stand at this point.
        Dim prestamo = ds.T_Prestamos.AddT_PrestamosRow("2026", ana.Nombre_del_Alumno, ana.RNE_del_Alumno, ana.Modalidad, ana.Curso, ana.Seccion,
            algebra.Codigo_del_Libro, algebra.Nombre_del_Libro, algebra.Nombre_del_Autor, algebra.Editorial, algebra.Materia, "Marta Diaz", "02/03/2026")
        ' The argument order differs from the loan: here the RNE comes after the section, whereas
        ' the loan takes it right after the name.
        Dim entrega = ds.T_Entregas.AddT_EntregasRow("2026", ana.Nombre_del_Alumno, ana.Modalidad, ana.Curso, ana.Seccion, ana.RNE_del_Alumno,
            algebra.Codigo_del_Libro, algebra.Nombre_del_Libro, algebra.Nombre_del_Autor, algebra.Editorial, algebra.Materia, "Marta Diaz", "20/11/2026")

        ' Each row is found again by its own number, so the printed values come from the row that
        ' FindByNo_Registro returns.
        For Each alumno As DataSet26.T_AlumnosRow In ds.T_Alumnos
            Dim found = ds.T_Alumnos.FindByNo_Registro(alumno.No_Registro)
            Console.WriteLine("Alumno {0}: {1}, {2}, curso {3} {4}", found.No_Registro, found.Nombre_del_Alumno, found.RNE_del_Alumno, found.Curso, found.Seccion)
        Next
        For Each libro As DataSet26.T_InventarioRow In ds.T_Inventario
            Dim found = ds.T_Inventario.FindByNo_Registro(libro.No_Registro)
            Console.WriteLine("Libro {0}: {1} ({2}), {3}, cantidad {4}", found.No_Registro, found.Nombre_del_Libro, found.Nombre_del_Autor, found.Codigo_del_Libro, found.Cantidad)
        Next
        ' The lookup number is read from the row just added, so FindByNo_Prestamo returns that
        ' same loan.
        Dim p = ds.T_Prestamos.FindByNo_Prestamo(prestamo.No_Prestamo)
        Console.WriteLine("Prestamo {0}: {1} a {2}, el {3}", p.No_Prestamo, p.Nombre_del_Libro, p.Nombre_del_Alumno, p.Fecha_de_Prestamo)
        Dim e = ds.T_Entregas.FindByNo_Entrega(entrega.No_Entrega)
        Console.WriteLine("Entrega {0}: {1} de {2}, recibido por {3}, el {4}", e.No_Entrega, e.Nombre_del_Libro, e.Nombre_del_Alumno, e.Recibido_por, e.Fecha_de_Entrega)

        ' WriteSchema stores the table definitions in the file along with the rows, so the fresh
        ' DataSet26 below reads the data back into the same tables.
        ds.WriteXml(args(0), XmlWriteMode.WriteSchema)
        Dim loaded As New DataSet26()
        loaded.ReadXml(args(0))
        Console.WriteLine("Read back from {0}:", args(0))
        ' With the rows added above, the four tables should report 2, 2, 1 and 1 rows.
        For Each table As DataTable In loaded.Tables
            Console.WriteLine("  {0}: {1} rows", table.TableName, table.Rows.Count)
        Next
    End Sub
End Module
