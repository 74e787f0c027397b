Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports Book_Provider
Imports Xunit

Public Class DataSet26Tests

    ''' <summary>
    ''' Builds the shared fixture: two students and one row in each other table. Later tests read it
    ''' by index: T_Alumnos(1) is Pedro Ruiz, and T_Prestamos(0) and T_Entregas(0) are the only loan
    ''' and delivery.
    ''' </summary>
    Private Shared Function Filled() As DataSet26
        Dim ds As New DataSet26()
        ds.T_Alumnos.AddT_AlumnosRow("2026", "Ana Gomez", "RNE-1", "Tecnica", "3", "A", "Luis", "01/03/2026")
        ds.T_Alumnos.AddT_AlumnosRow("2026", "Pedro Ruiz", "RNE-2", "General", "2", "B", "Luis", "02/03/2026")
        ds.T_Inventario.AddT_InventarioRow("2026", "Algebra", "Baldor", "Patria", "40", "Matematica", "MAT-01", "Tecnica", "3", "A", "Luis", "01/03/2026")
        ds.T_Prestamos.AddT_PrestamosRow("2026", "Ana Gomez", "RNE-1", "Tecnica", "3", "A", "MAT-01", "Algebra", "Baldor", "Patria", "Matematica", "Luis", "02/03/2026")
        ds.T_Entregas.AddT_EntregasRow("2026", "Ana Gomez", "Tecnica", "3", "A", "RNE-1", "MAT-01", "Algebra", "Baldor", "Patria", "Matematica", "Marta", "20/11/2026")
        Return ds
    End Function

    ''' <summary>
    ''' Compares table count, then row count and each row's ItemArray by position. Rows must
    ''' therefore come back in the same order, and the auto-assigned numbers are compared too.
    ''' </summary>
    Private Shared Sub AssertSameRows(expected As DataSet26, actual As DataSet26)
        Assert.Equal(expected.Tables.Count, actual.Tables.Count)
        For Each table As DataTable In expected.Tables
            ' If a table of that name is missing, other is Nothing and the next line throws, which
            ' still fails the test.
            Dim other = actual.Tables(table.TableName)
            Assert.Equal(table.Rows.Count, other.Rows.Count)
            For i = 0 To table.Rows.Count - 1
                Assert.Equal(table.Rows(i).ItemArray, other.Rows(i).ItemArray)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The four numbering tests share one pattern: numbers rise by one, lookup returns the same
    ''' instance, fields keep argument order, and after removal only the removed number stops
    ''' resolving.
    ''' </summary>
    <Fact> Public Sub Students_AreNumberedFoundAndRemoved()
        Dim ds As New DataSet26()
        Dim first = ds.T_Alumnos.AddT_AlumnosRow("2026", "Ana Gomez", "RNE-1", "Tecnica", "3", "A", "Luis", "01/03/2026")
        Dim second = ds.T_Alumnos.AddT_AlumnosRow("2025", "Pedro Ruiz", "RNE-2", "General", "2", "B", "Marta", "02/03/2026")
        ' The rows differ in every value passed, yet the numbers are consecutive, because the
        ' number is not an argument of the Add call.
        Assert.Equal(first.No_Registro + 1, second.No_Registro)

        Dim number = second.No_Registro
        Dim found = ds.T_Alumnos.FindByNo_Registro(number)
        Assert.Same(second, found)
        ' The expected array follows the argument order of the Add call, so each property is
        ' checked against the argument that fills it.
        Assert.Equal({"2025", "Pedro Ruiz", "RNE-2", "General", "2", "B", "Marta", "02/03/2026"},
                     {found.Anio_Electivo, found.Nombre_del_Alumno, found.RNE_del_Alumno, found.Modalidad, found.Curso, found.Seccion, found.Registrado_por, found.Fecha_de_Registro})

        ds.T_Alumnos.RemoveT_AlumnosRow(found)
        ' Looking up a removed number returns Nothing instead of throwing.
        Assert.Null(ds.T_Alumnos.FindByNo_Registro(number))
        Assert.Same(first, ds.T_Alumnos.FindByNo_Registro(first.No_Registro))
    End Sub

    <Fact> Public Sub Books_AreNumberedFoundAndRemoved()
        Dim ds As New DataSet26()
        Dim first = ds.T_Inventario.AddT_InventarioRow("2026", "Algebra", "Baldor", "Patria", "40", "Matematica", "MAT-01", "Tecnica", "3", "A", "Luis", "01/03/2026")
        Dim second = ds.T_Inventario.AddT_InventarioRow("2025", "Fisica", "Resnick", "Cecsa", "12", "Ciencias", "FIS-02", "General", "4", "B", "Marta", "05/03/2026")
        Assert.Equal(first.No_Registro + 1, second.No_Registro)

        Dim number = second.No_Registro
        Dim found = ds.T_Inventario.FindByNo_Registro(number)
        Assert.Same(second, found)
        Assert.Equal({"2025", "Fisica", "Resnick", "Cecsa", "12", "Ciencias", "FIS-02", "General", "4", "B", "Marta", "05/03/2026"},
                     {found.Anio_Electivo, found.Nombre_del_Libro, found.Nombre_del_Autor, found.Editorial, found.Cantidad, found.Materia, found.Codigo_del_Libro, found.Modalidad, found.Curso, found.Seccion, found.Registrado_por, found.Fecha_de_Registro})

        ds.T_Inventario.RemoveT_InventarioRow(found)
        Assert.Null(ds.T_Inventario.FindByNo_Registro(number))
        Assert.Same(first, ds.T_Inventario.FindByNo_Registro(first.No_Registro))
    End Sub

    <Fact> Public Sub Loans_AreNumberedFoundAndRemoved()
        Dim ds As New DataSet26()
        Dim first = ds.T_Prestamos.AddT_PrestamosRow("2026", "Ana Gomez", "RNE-1", "Tecnica", "3", "A", "MAT-01", "Algebra", "Baldor", "Patria", "Matematica", "Luis", "02/03/2026")
        Dim second = ds.T_Prestamos.AddT_PrestamosRow("2025", "Pedro Ruiz", "RNE-2", "General", "4", "B", "FIS-02", "Fisica", "Resnick", "Cecsa", "Ciencias", "Marta", "06/03/2026")
        Assert.Equal(first.No_Prestamo + 1, second.No_Prestamo)

        Dim number = second.No_Prestamo
        Dim found = ds.T_Prestamos.FindByNo_Prestamo(number)
        Assert.Same(second, found)
        ' In a loan the twelfth argument fills Entregado_por; in a delivery the same position
        ' fills Recibido_por.
        Assert.Equal({"2025", "Pedro Ruiz", "RNE-2", "General", "4", "B", "FIS-02", "Fisica", "Resnick", "Cecsa", "Ciencias", "Marta", "06/03/2026"},
                     {found.Anio_Electivo, found.Nombre_del_Alumno, found.RNE_del_Alumno, found.Modalidad, found.Curso, found.Seccion, found.Codigo_del_Libro, found.Nombre_del_Libro, found.Nombre_del_Autor, found.Editorial, found.Materia, found.Entregado_por, found.Fecha_de_Prestamo})

        ds.T_Prestamos.RemoveT_PrestamosRow(found)
        Assert.Null(ds.T_Prestamos.FindByNo_Prestamo(number))
        Assert.Same(first, ds.T_Prestamos.FindByNo_Prestamo(first.No_Prestamo))
    End Sub

    <Fact> Public Sub Deliveries_AreNumberedFoundAndRemoved()
        Dim ds As New DataSet26()
        Dim first = ds.T_Entregas.AddT_EntregasRow("2026", "Ana Gomez", "Tecnica", "3", "A", "RNE-1", "MAT-01", "Algebra", "Baldor", "Patria", "Matematica", "Marta", "20/11/2026")
        Dim second = ds.T_Entregas.AddT_EntregasRow("2025", "Pedro Ruiz", "General", "4", "B", "RNE-2", "FIS-02", "Fisica", "Resnick", "Cecsa", "Ciencias", "Luis", "21/11/2026")
        Assert.Equal(first.No_Entrega + 1, second.No_Entrega)

        Dim number = second.No_Entrega
        Dim found = ds.T_Entregas.FindByNo_Entrega(number)
        Assert.Same(second, found)
        ' The RNE sits sixth here, after the section, unlike in loans where it is third, so
        ' swapping the two orders would put values in the wrong properties.
        Assert.Equal({"2025", "Pedro Ruiz", "General", "4", "B", "RNE-2", "FIS-02", "Fisica", "Resnick", "Cecsa", "Ciencias", "Luis", "21/11/2026"},
                     {found.Anio_Electivo, found.Nombre_del_Alumno, found.Modalidad, found.Curso, found.Seccion, found.RNE_del_Alumno, found.Codigo_del_Libro, found.Nombre_del_Libro, found.Nombre_del_Autor, found.Editorial, found.Materia, found.Recibido_por, found.Fecha_de_Entrega})

        ds.T_Entregas.RemoveT_EntregasRow(found)
        Assert.Null(ds.T_Entregas.FindByNo_Entrega(number))
        Assert.Same(first, ds.T_Entregas.FindByNo_Entrega(first.No_Entrega))
    End Sub

    ''' <summary>
    ''' Four handlers record each event name with its action. Adding and then deleting one row must
    ''' give exactly Changing, Changed, Deleting and Deleted, in that order.
    ''' </summary>
    <Fact> Public Sub ChangeEvents_FireWithTheTypedRowAndAction()
        Dim table = New DataSet26().T_Inventario
        Dim seen As New List(Of String)
        Dim rows As New List(Of DataSet26.T_InventarioRow)
        Dim record = Sub(name As String, e As DataSet26.T_InventarioRowChangeEvent)
                         seen.Add(name & ":" & e.Action.ToString())
                         rows.Add(e.Row)
                     End Sub
        AddHandler table.T_InventarioRowChanging, Sub(s, e) record("Changing", e)
        AddHandler table.T_InventarioRowChanged, Sub(s, e) record("Changed", e)
        AddHandler table.T_InventarioRowDeleting, Sub(s, e) record("Deleting", e)
        AddHandler table.T_InventarioRowDeleted, Sub(s, e) record("Deleted", e)

        Dim row = table.AddT_InventarioRow("2026", "Algebra", "Baldor", "Patria", "40", "Matematica", "MAT-01", "Tecnica", "3", "A", "Luis", "01/03/2026")
        ' Deleting a row that was added and never accepted removes it from the table, but the
        ' delete events still fire.
        row.Delete()

        Assert.Equal({"Changing:Add", "Changed:Add", "Deleting:Delete", "Deleted:Delete"}, seen)
        ' Every event carries the same typed row instance that the Add call returned.
        Assert.All(rows, Sub(r) Assert.Same(row, r))
    End Sub

    <Fact> Public Sub WriteXmlWithSchema_ReadsBackIntoTypedTables()
        Dim ds = Filled()
        Dim stream As New MemoryStream()
        ds.WriteXml(stream, XmlWriteMode.WriteSchema)
        ' The stream is rewound so that ReadXml starts at the beginning; left at the end, it would
        ' find nothing to read.
        stream.Position = 0

        Dim back As New DataSet26()
        back.ReadXml(stream)
        AssertSameRows(ds, back)
        ' The typed indexer on the new data set proves the rows landed in the typed table.
        Assert.Equal("Algebra", back.T_Inventario(0).Nombre_del_Libro)
    End Sub

    <Fact> Public Sub XmlSerializer_RoundTripsTheDataSet()
        ' Both schema modes run in one test, so each serialization path is checked against the
        ' same fixture.
        For Each mode In {SchemaSerializationMode.IncludeSchema, SchemaSerializationMode.ExcludeSchema}
            Dim ds = Filled()
            ds.SchemaSerializationMode = mode
            Dim serializer As New XmlSerializer(GetType(DataSet26))
            Dim text As New StringWriter()
            serializer.Serialize(text, ds)

            Dim back = CType(serializer.Deserialize(New StringReader(text.ToString())), DataSet26)
            AssertSameRows(ds, back)
            Assert.Equal("Pedro Ruiz", back.T_Alumnos(1).Nombre_del_Alumno)
        Next
    End Sub

    ''' <summary>
    ''' After a binary round trip, numbering continues where the original stopped. Filled's students
    ''' are 0 and 1, since a fresh table starts at 0, so the added row gets 2.
    ''' </summary>
    <Fact> Public Sub BinaryFormatter_RoundTripsAndKeepsNumbering()
        For Each mode In {SchemaSerializationMode.IncludeSchema, SchemaSerializationMode.ExcludeSchema}
            Dim ds = Filled()
            ds.SchemaSerializationMode = mode
            Dim formatter As New BinaryFormatter()
            Dim stream As New MemoryStream()
            formatter.Serialize(stream, ds)
            stream.Position = 0

            Dim back = CType(formatter.Deserialize(stream), DataSet26)
            AssertSameRows(ds, back)
            Assert.Equal("Ana Gomez", back.T_Prestamos(0).Nombre_del_Alumno)
            Dim added = back.T_Alumnos.AddT_AlumnosRow("2026", "Sofia Paz", "RNE-3", "Tecnica", "1", "C", "Luis", "03/03/2026")
            Assert.Equal(ds.T_Alumnos(1).No_Registro + 1, added.No_Registro)
        Next
    End Sub

    <Fact> Public Sub CopyKeepsRows_CloneKeepsOnlyTypedTables()
        Dim ds = Filled()
        ' Copy carries both structure and rows, so the comparison covers every table.
        Dim copy = CType(ds.Copy(), DataSet26)
        AssertSameRows(ds, copy)
        Assert.Equal("MAT-01", copy.T_Entregas(0).Codigo_del_Libro)

        ' Clone carries structure only. The four typed tables exist but are empty, so their counts
        ' sum to 0; a missing table would make .Count throw.
        Dim clone = CType(ds.Clone(), DataSet26)
        Assert.Equal(0, clone.T_Alumnos.Count + clone.T_Inventario.Count + clone.T_Prestamos.Count + clone.T_Entregas.Count)
    End Sub

    ''' <summary>
    ''' The table is serialized on its own, with no containing data set, and must still keep its row
    ''' and typed access.
    ''' </summary>
    <Fact> Public Sub XmlSerializer_RoundTripsAStandaloneTable()
        Dim table As New DataSet26.T_InventarioDataTable()
        table.AddT_InventarioRow("2026", "Algebra", "Baldor", "Patria", "40", "Matematica", "MAT-01", "Tecnica", "3", "A", "Luis", "01/03/2026")
        Dim serializer As New XmlSerializer(GetType(DataSet26.T_InventarioDataTable))
        Dim text As New StringWriter()
        serializer.Serialize(text, table)

        Dim back = CType(serializer.Deserialize(New StringReader(text.ToString())), DataSet26.T_InventarioDataTable)
        Assert.Equal(1, back.Count)
        Assert.Equal(table(0).ItemArray, back(0).ItemArray)
        Assert.Equal("Baldor", back(0).Nombre_del_Autor)
    End Sub

    ''' <summary>
    ''' Passing Nothing stores a null field. The Is...Null check reports it, and reading the
    ''' property throws a StrongTypingException whose message quotes both the column and the table
    ''' name.
    ''' </summary>
    <Fact> Public Sub NullFields_ThrowStrongTypingExceptionUntilSet()
        Dim row = New DataSet26().T_Prestamos.AddT_PrestamosRow(Nothing, "Ana Gomez", "RNE-1", "Tecnica", "3", "A", "MAT-01", "Algebra", "Baldor", "Patria", "Matematica", "Luis", "02/03/2026")
        Assert.True(row.IsAnio_ElectivoNull())
        Dim ex = Assert.Throws(Of StrongTypingException)(Function() row.Anio_Electivo)
        Assert.Contains("'Anio_Electivo'", ex.Message)
        Assert.Contains("'T_Prestamos'", ex.Message)

        row.Anio_Electivo = "2026"
        Assert.False(row.IsAnio_ElectivoNull())
        ' SetMateriaNull makes a field that was set null again, after which reading it throws as
        ' before.
        row.SetMateriaNull()
        Assert.True(row.IsMateriaNull())
        Assert.Throws(Of StrongTypingException)(Function() row.Materia)
    End Sub

    <Fact> Public Sub ColumnRules_RefuseLongTextAndNumberChanges()
        Dim row = New DataSet26().T_Alumnos.AddT_AlumnosRow("2026", "Ana Gomez", "RNE-1", "Tecnica", "3", "A", "Luis", "01/03/2026")
        ' The name column accepts 255 characters and rejects 256. ThrowsAny also accepts
        ' subclasses of ArgumentException.
        Assert.ThrowsAny(Of ArgumentException)(Sub() row.Nombre_del_Alumno = New String("x"c, 256))
        row.Nombre_del_Alumno = New String("x"c, 255)
        ' No_Registro is read-only, so the failed assignment leaves the first row's number at 0.
        Assert.Throws(Of ReadOnlyException)(Sub() row.No_Registro = 7)
        Assert.Equal(0, row.No_Registro)
    End Sub

    <Fact> Public Sub RemovingATable_LeavesItsPropertyNothing()
        Dim ds = Filled()
        ' Once the table is removed from Tables, its typed property returns Nothing, while the
        ' other tables keep their rows.
        ds.Tables.Remove(ds.T_Prestamos)
        Assert.Null(ds.T_Prestamos)
        Assert.Equal(2, ds.T_Alumnos.Count)
    End Sub
End Class
