' Registers students, books, a loan and a return in a DataSet14, saves them to XML and loads them back.
Module Program
    Sub Main(args As String())
        ' The first command-line argument, if there is one, names the XML file. Otherwise
        ' records.xml is written and read in the current directory.
        Dim path = If(args.Length > 0, args(0), "records.xml")
        Dim library As New DataSet14()

        Dim ana = library.T_Alumnos.AddT_AlumnosRow("2026", "Ana Pérez", "RNE-1001", "Bachillerato", "3", "A", "Luis", "2026-03-01")
        library.T_Alumnos.AddT_AlumnosRow("2026", "Bruno Díaz", "RNE-1002", "Bachillerato", "3", "B", "Luis", "2026-03-01")
        Dim quijote = library.T_Inventario.AddT_InventarioRow("2026", "Don Quijote", "Cervantes", "Austral", "4", "Lengua", "LIB-1", "Bachillerato", "3", "A", "Luis", "2026-03-01")
        library.T_Inventario.AddT_InventarioRow("2026", "Ficciones", "Borges", "Sur", "2", "Lengua", "LIB-2", "Bachillerato", "3", "B", "Luis", "2026-03-01")
        ' The loan takes its student and book fields from the ana and quijote rows as they are
        ' now. It keeps its own strings, so the only tie between these tables is the repeated
        ' text.
        Dim loan = library.T_Prestamos.AddT_PrestamosRow("2026", ana.Nombre_del_Alumno, ana.RNE_del_Alumno, ana.Modalidad, ana.Curso, ana.Seccion, quijote.Codigo_del_Libro, quijote.Nombre_del_Libro, quijote.Nombre_del_Autor, quijote.Editorial, quijote.Materia, "Luis", "2026-03-02")
        ' The argument order differs from AddT_PrestamosRow. Here RNE_del_Alumno comes after
        ' Seccion, while the loan method takes it second, right after the name.
        Dim given = library.T_Entregas.AddT_EntregasRow("2026", loan.Nombre_del_Alumno, loan.Modalidad, loan.Curso, loan.Seccion, loan.RNE_del_Alumno, loan.Codigo_del_Libro, loan.Nombre_del_Libro, loan.Nombre_del_Autor, loan.Editorial, loan.Materia, "Marta", "2026-03-09")

        ' No_Registro was set by the table when the row was added (0 for this first student).
        ' Looking the key up again returns that same row.
        Console.WriteLine("Student {0}: {1}", ana.No_Registro, library.T_Alumnos.FindByNo_Registro(ana.No_Registro).Nombre_del_Alumno)
        Console.WriteLine("Book {0}: {1}", quijote.No_Registro, library.T_Inventario.FindByNo_Registro(quijote.No_Registro).Nombre_del_Libro)
        Console.WriteLine("Loan {0}: {1} to {2}", loan.No_Prestamo, library.T_Prestamos.FindByNo_Prestamo(loan.No_Prestamo).Nombre_del_Libro, loan.Nombre_del_Alumno)
        Console.WriteLine("Return {0}: received by {1}", given.No_Entrega, library.T_Entregas.FindByNo_Entrega(given.No_Entrega).Recibido_por)

        ' WriteSchema stores the schema in the file with the rows, so ReadXml into a fresh
        ' DataSet14 restores all four tables. The loop then prints 2, 2, 1 and 1 rows.
        library.WriteXml(path, XmlWriteMode.WriteSchema)
        Dim loaded As New DataSet14()
        loaded.ReadXml(path)
        Console.WriteLine("Read back from {0}:", path)
        For Each table As DataTable In loaded.Tables
            Console.WriteLine("  {0}: {1} rows", table.TableName, table.Rows.Count)
        Next
    End Sub
End Module
