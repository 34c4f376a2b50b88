''' <summary>
''' These xUnit tests check the typed DataSet14 against the behaviour its callers rely on: table and
''' column shape, adding, finding, changing and removing rows, null fields, schema constraints, row
''' events, XML schema registration, and round trips through XML files, XmlSerializer,
''' BinaryFormatter, Clone and Copy. NewRecords builds one row per table, and each round-trip test
''' passes it through a serializer or copy and then checks the result with AssertSameRecords. Every
''' test builds its own DataSet14, so no state is shared between tests. Only the XML file test
''' touches disk, and it deletes its temporary file in a Finally block.
''' </summary>
Public Class DataSet14Tests

    ''' <summary>
    ''' The set is new, so each table's single row gets key 0. The text values are the ones
    ''' AssertSameRecords expects.
    ''' </summary>
    Private Shared Function NewRecords() As DataSet14
        Dim ds As New DataSet14()
        ds.T_Alumnos.AddT_AlumnosRow("2026", "Ana Pérez", "RNE-1", "Bachillerato", "3", "A", "Luis", "2026-03-01")
        ds.T_Inventario.AddT_InventarioRow("2026", "Don Quijote", "Cervantes", "Austral", "4", "Lengua", "LIB-1", "Bachillerato", "3", "A", "Luis", "2026-03-01")
        ds.T_Prestamos.AddT_PrestamosRow("2026", "Ana Pérez", "RNE-1", "Bachillerato", "3", "A", "LIB-1", "Don Quijote", "Cervantes", "Austral", "Lengua", "Luis", "2026-03-02")
        ds.T_Entregas.AddT_EntregasRow("2026", "Ana Pérez", "Bachillerato", "3", "A", "RNE-1", "LIB-1", "Don Quijote", "Cervantes", "Austral", "Lengua", "Marta", "2026-03-09")
        Return ds
    End Function

    ''' <summary>
    ''' Looks up key 0 in each table and compares it with the fixed values from NewRecords, not with
    ''' the fields of expected. It therefore fits only sets built by NewRecords.
    ''' </summary>
    Private Shared Sub AssertSameRecords(expected As DataSet14, actual As DataSet14)
        Assert.Equal("Ana Pérez", actual.T_Alumnos.FindByNo_Registro(0).Nombre_del_Alumno)
        Assert.Equal("Don Quijote", actual.T_Inventario.FindByNo_Registro(0).Nombre_del_Libro)
        Assert.Equal("Luis", actual.T_Prestamos.FindByNo_Prestamo(0).Entregado_por)
        Assert.Equal("Marta", actual.T_Entregas.FindByNo_Entrega(0).Recibido_por)
        ' Each table of expected is found in actual by name, so a table missing after a round trip
        ' fails here.
        For Each table As DataTable In expected.Tables
            Assert.Equal(table.Rows.Count, actual.Tables(table.TableName).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub NewDataSetHoldsTheFourTypedTables()
        Dim ds As New DataSet14()
        Assert.Equal("DataSet14", ds.DataSetName)
        Assert.Equal("http://tempuri.org/DataSet14.xsd", ds.Namespace)
        Assert.Same(ds.T_Alumnos, ds.Tables("T_Alumnos"))
        Assert.Same(ds.T_Inventario, ds.Tables("T_Inventario"))
        Assert.Same(ds.T_Prestamos, ds.Tables("T_Prestamos"))
        Assert.Same(ds.T_Entregas, ds.Tables("T_Entregas"))
        ' Each count is the Add method's argument count plus the key, for example 8 + 1 = 9 for
        ' T_Alumnos and 13 + 1 = 14 for T_Prestamos.
        Assert.Equal(9, ds.T_Alumnos.Columns.Count)
        Assert.Equal(13, ds.T_Inventario.Columns.Count)
        Assert.Equal(14, ds.T_Prestamos.Columns.Count)
        Assert.Equal(14, ds.T_Entregas.Columns.Count)
        ' Each key column counts up from 0, cannot be written and allows no repeats. Every other
        ' column in its table is text limited to 255 characters.
        For Each key As DataColumn In {ds.T_Alumnos.No_RegistroColumn, ds.T_Inventario.No_RegistroColumn, ds.T_Prestamos.No_PrestamoColumn, ds.T_Entregas.No_EntregaColumn}
            Assert.True(key.AutoIncrement AndAlso key.ReadOnly AndAlso key.Unique)
            Assert.Equal(0L, key.AutoIncrementSeed)
            For Each column As DataColumn In key.Table.Columns
                If column IsNot key Then Assert.Equal(255, column.MaxLength)
            Next
        Next
    End Sub

    <Fact>
    Public Sub StudentsAreAddedFoundChangedListedAndRemoved()
        Dim alumnos = New DataSet14().T_Alumnos
        Dim ana = alumnos.AddT_AlumnosRow("2026", "Ana", "RNE-1", "Bachillerato", "3", "A", "Luis", "2026-03-01")
        Dim prepared = alumnos.NewT_AlumnosRow()
        prepared.Nombre_del_Alumno = "Bruno"
        prepared.Curso = "4"
        alumnos.AddT_AlumnosRow(prepared)

        ' Keys follow add order, whether the row came from the value overload or from a row
        ' prepared by NewT_AlumnosRow and added afterwards.
        Assert.Equal(0, ana.No_Registro)
        Assert.Equal(1, prepared.No_Registro)
        Assert.Same(prepared, alumnos.FindByNo_Registro(1))
        ' A key that is not present gives Nothing rather than an exception.
        Assert.Null(alumnos.FindByNo_Registro(7))
        Assert.Equal("RNE-1", ana.RNE_del_Alumno)
        ana.Seccion = "B"
        ' The indexer returns the same row object as ana, so the edit is visible through it.
        Assert.Equal("B", alumnos(0).Seccion)
        Assert.Equal(2, alumnos.Count)
        Dim names As New List(Of String)
        ' Enumerating the table yields the typed rows in insertion order.
        For Each row As DataSet14.T_AlumnosRow In alumnos
            names.Add(row.Nombre_del_Alumno)
        Next
        Assert.Equal({"Ana", "Bruno"}, names)

        ' Removal takes the row out of the table, not just marks it deleted. Key 0 is no longer
        ' found, and the remaining row moves to index 0.
        alumnos.RemoveT_AlumnosRow(ana)
        Assert.Null(alumnos.FindByNo_Registro(0))
        Assert.Same(prepared, alumnos(0))
    End Sub

    <Fact>
    Public Sub BooksAreAddedFoundChangedListedAndRemoved()
        Dim inventario = New DataSet14().T_Inventario
        Dim quijote = inventario.AddT_InventarioRow("2026", "Don Quijote", "Cervantes", "Austral", "4", "Lengua", "LIB-1", "Bachillerato", "3", "A", "Luis", "2026-03-01")
        Dim prepared = inventario.NewT_InventarioRow()
        prepared.Nombre_del_Libro = "Ficciones"
        inventario.AddT_InventarioRow(prepared)

        Assert.Same(prepared, inventario.FindByNo_Registro(1))
        Assert.Null(inventario.FindByNo_Registro(2))
        Assert.Equal("4", quijote.Cantidad)
        quijote.Cantidad = "3"
        Assert.Equal("3", inventario(0).Cantidad)
        ' Cast works because the table enumerates T_InventarioRow objects.
        Assert.Equal({"Don Quijote", "Ficciones"}, inventario.Cast(Of DataSet14.T_InventarioRow).Select(Function(r) r.Nombre_del_Libro))
        inventario.RemoveT_InventarioRow(quijote)
        Assert.Equal(1, inventario.Count)
    End Sub

    <Fact>
    Public Sub LoansAreAddedFoundChangedListedAndRemoved()
        Dim prestamos = New DataSet14().T_Prestamos
        Dim loan = prestamos.AddT_PrestamosRow("2026", "Ana", "RNE-1", "Bachillerato", "3", "A", "LIB-1", "Don Quijote", "Cervantes", "Austral", "Lengua", "Luis", "2026-03-02")
        Dim prepared = prestamos.NewT_PrestamosRow()
        prepared.Codigo_del_Libro = "LIB-2"
        prestamos.AddT_PrestamosRow(prepared)

        Assert.Same(prepared, prestamos.FindByNo_Prestamo(1))
        Assert.Null(prestamos.FindByNo_Prestamo(2))
        Assert.Equal("2026-03-02", loan.Fecha_de_Prestamo)
        loan.Entregado_por = "Marta"
        Assert.Equal("Marta", prestamos(0).Entregado_por)
        Assert.Equal({"LIB-1", "LIB-2"}, prestamos.Cast(Of DataSet14.T_PrestamosRow).Select(Function(r) r.Codigo_del_Libro))
        prestamos.RemoveT_PrestamosRow(loan)
        Assert.Equal(1, prestamos.Count)
    End Sub

    <Fact>
    Public Sub ReturnsAreAddedFoundChangedListedAndRemoved()
        Dim entregas = New DataSet14().T_Entregas
        Dim given = entregas.AddT_EntregasRow("2026", "Ana", "Bachillerato", "3", "A", "RNE-1", "LIB-1", "Don Quijote", "Cervantes", "Austral", "Lengua", "Marta", "2026-03-09")
        Dim prepared = entregas.NewT_EntregasRow()
        prepared.Codigo_del_Libro = "LIB-2"
        entregas.AddT_EntregasRow(prepared)

        Assert.Same(prepared, entregas.FindByNo_Entrega(1))
        Assert.Null(entregas.FindByNo_Entrega(2))
        Assert.Equal("RNE-1", given.RNE_del_Alumno)
        given.Fecha_de_Entrega = "2026-03-10"
        Assert.Equal("2026-03-10", entregas(0).Fecha_de_Entrega)
        Assert.Equal({"LIB-1", "LIB-2"}, entregas.Cast(Of DataSet14.T_EntregasRow).Select(Function(r) r.Codigo_del_Libro))
        entregas.RemoveT_EntregasRow(given)
        Assert.Equal(1, entregas.Count)
    End Sub

    ' Every text field of every table: SetXNull empties that field alone, IsXNull sees it,
    ' reading it throws StrongTypingException naming the column and the table, and its property writes and reads its own column.
    <Fact>
    Public Sub EachTextFieldCanBeEmptiedAndReadingItThrows()
        ' Each of the four tables holds exactly one row here.
        Dim ds = NewRecords()
        For Each table As DataTable In ds.Tables
            Dim row As DataRow = table.Rows(0)
            Dim rowType = row.GetType()
            For Each column As DataColumn In table.Columns
                ' Key columns are not String, so only text fields are checked.
                If column.DataType IsNot GetType(String) Then Continue For
                Dim name = column.ColumnName
                Assert.False(CBool(rowType.GetMethod("Is" & name & "Null").Invoke(row, Nothing)))
                rowType.GetMethod("Set" & name & "Null").Invoke(row, Nothing)
                Assert.True(CBool(rowType.GetMethod("Is" & name & "Null").Invoke(row, Nothing)))
                Assert.Equal(1, row.ItemArray.Count(Function(v) v Is DBNull.Value))
                ' Reflection wraps the exception thrown by the property getter in
                ' TargetInvocationException, so the StrongTypingException is read from
                ' InnerException.
                Dim e = Assert.Throws(Of Reflection.TargetInvocationException)(Function() rowType.GetProperty(name).GetValue(row))
                Dim typing = Assert.IsType(Of StrongTypingException)(e.InnerException)
                Assert.Contains("'" & name & "'", typing.Message)
                Assert.Contains("'" & table.TableName & "'", typing.Message)
                ' The column's own name is used as the value, so each column gets distinct text.
                ' Reading it back through the row and the property shows the property maps to that
                ' column.
                rowType.GetProperty(name).SetValue(row, name)
                Assert.Equal(name, CStr(row(column)))
                Assert.Equal(name, CStr(rowType.GetProperty(name).GetValue(row)))
            Next
        Next
    End Sub

    <Fact>
    Public Sub SchemaRulesRefuseLongTextChangedKeysAndRepeatedKeys()
        Dim ds = NewRecords()
        Dim ana = ds.T_Alumnos(0)
        ' The limit is 255 characters: 256 raises ArgumentException, and the 255-character value
        ' on the next line is accepted.
        Assert.Throws(Of ArgumentException)(Sub() ana.Nombre_del_Alumno = New String("x"c, 256))
        ana.Nombre_del_Alumno = New String("x"c, 255)
        ' On a row already in the table, the read-only key refuses any write with
        ' ReadOnlyException.
        Assert.Throws(Of ReadOnlyException)(Sub() ana.No_Registro = 5)
        Assert.Throws(Of ReadOnlyException)(Sub() ds.T_Prestamos(0).No_Prestamo = 5)

        Dim twin = ds.T_Inventario.NewT_InventarioRow()
        ' A detached row from NewT_InventarioRow does accept a key. The Unique rule only applies
        ' when the row is added, and it raises ConstraintException.
        twin.No_Registro = ds.T_Inventario(0).No_Registro
        Assert.Throws(Of ConstraintException)(Sub() ds.T_Inventario.AddT_InventarioRow(twin))
        Dim twinReturn = ds.T_Entregas.NewT_EntregasRow()
        ' 0 is the key of the return row created by NewRecords.
        twinReturn.No_Entrega = 0
        Assert.Throws(Of ConstraintException)(Sub() ds.T_Entregas.AddT_EntregasRow(twinReturn))
        ' The refused add leaves the table with its one original row.
        Assert.Equal(1, ds.T_Inventario.Count)
    End Sub

    <Fact>
    Public Sub ChangeEventsHandTheTypedRowAndTheAction()
        Dim ds As New DataSet14()
        Dim seen As New List(Of String)
        ' Each handler records the event order, its Action, and a typed field read straight from
        ' e.Row.
        AddHandler ds.T_Alumnos.T_AlumnosRowChanging, Sub(s, e) seen.Add("Changing " & e.Action.ToString() & " " & e.Row.Nombre_del_Alumno)
        AddHandler ds.T_Alumnos.T_AlumnosRowChanged, Sub(s, e) seen.Add("Changed " & e.Action.ToString() & " " & e.Row.Nombre_del_Alumno)
        AddHandler ds.T_Alumnos.T_AlumnosRowDeleting, Sub(s, e) seen.Add("Deleting " & e.Action.ToString() & " " & e.Row.No_Registro)
        AddHandler ds.T_Alumnos.T_AlumnosRowDeleted, Sub(s, e) seen.Add("Deleted " & e.Action.ToString())
        Dim ana = ds.T_Alumnos.AddT_AlumnosRow("2026", "Ana", "RNE-1", "B", "3", "A", "Luis", "2026-03-01")
        ana.Delete()
        ' Adding raises Changing and then Changed, both with Add. Delete raises Deleting, while
        ' the row's key 0 can still be read, and then Deleted. The Deleted handler records only
        ' the action.
        Assert.Equal({"Changing Add Ana", "Changed Add Ana", "Deleting Delete 0", "Deleted Delete"}, seen)

        Dim actions As New List(Of DataRowAction)
        AddHandler ds.T_Inventario.T_InventarioRowChanged, Sub(s, e) actions.Add(e.Action)
        AddHandler ds.T_Prestamos.T_PrestamosRowDeleting, Sub(s, e) actions.Add(e.Action)
        AddHandler ds.T_Entregas.T_EntregasRowChanging, Sub(s, e) actions.Add(e.Action)
        ' Setting Cantidad on the added row raises a second Changed event, with Change.
        ds.T_Inventario.AddT_InventarioRow("2026", "L", "A", "E", "1", "M", "C", "B", "3", "A", "Luis", "d").Cantidad = "2"
        ds.T_Prestamos.AddT_PrestamosRow("2026", "Ana", "R", "B", "3", "A", "C", "L", "A", "E", "M", "Luis", "d").Delete()
        ds.T_Entregas.AddT_EntregasRow("2026", "Ana", "B", "3", "A", "R", "C", "L", "A", "E", "M", "Marta", "d")
        ' Only the attached handlers record anything. T_Inventario gives Add then Change, the
        ' loan's delete gives Delete (its add is not recorded), and T_Entregas Changing gives Add.
        Assert.Equal({DataRowAction.Add, DataRowAction.Change, DataRowAction.Delete, DataRowAction.Add}, actions)
    End Sub

    <Fact>
    Public Sub XmlFileWithSchemaLoadsBackIntoANewDataSet()
        Dim ds = NewRecords()
        ' GetTempFileName creates an empty file that WriteXml overwrites. Finally deletes it even
        ' when an assertion fails.
        Dim path = IO.Path.GetTempFileName()
        Try
            ds.WriteXml(path, XmlWriteMode.WriteSchema)
            Dim loaded As New DataSet14()
            loaded.ReadXml(path)
            AssertSameRecords(ds, loaded)
            ' After loading, the next student key is 1, so numbering continues after the loaded
            ' key 0 instead of starting again at 0.
            Assert.Equal(1, loaded.T_Alumnos.AddT_AlumnosRow("2027", "Bruno", "R", "B", "1", "A", "Luis", "d").No_Registro)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub XmlSerializerCarriesTheTypedDataSet(mode As SchemaSerializationMode)
        Dim ds = NewRecords()
        ds.SchemaSerializationMode = mode
        Dim serializer As New XmlSerializer(GetType(DataSet14))
        Dim text As New StringWriter()
        serializer.Serialize(text, ds)
        ' The attribute text appears in the serialized XML only in ExcludeSchema mode.
        ' Deserialization must still give a DataSet14 with the same rows in both modes.
        Assert.Equal(mode = SchemaSerializationMode.ExcludeSchema, text.ToString().Contains("SchemaSerializationMode=""ExcludeSchema"""))
        Dim back = Assert.IsType(Of DataSet14)(serializer.Deserialize(New StringReader(text.ToString())))
        AssertSameRecords(ds, back)
    End Sub

    <Fact>
    Public Sub TypedSchemasAreAddedToTheSchemaSetOnce()
        Dim xs As New XmlSchemaSet()
        ' The returned type's sequence starts with an any element bound to the DataSet's
        ' namespace.
        Dim type = DataSet14.GetTypedDataSetSchema(xs)
        Assert.Equal("http://tempuri.org/DataSet14.xsd", CType(CType(type.Particle, XmlSchemaSequence).Items(0), XmlSchemaAny).Namespace)
        DataSet14.GetTypedDataSetSchema(xs)
        Dim tableType = DataSet14.T_AlumnosDataTable.GetTypedTableSchema(xs)
        ' The tableTypeName attribute is fixed to the typed table's class name.
        Assert.Equal("T_AlumnosDataTable", tableType.Attributes.Cast(Of XmlSchemaAttribute).Single(Function(a) a.Name = "tableTypeName").FixedValue)
        DataSet14.T_InventarioDataTable.GetTypedTableSchema(xs)
        DataSet14.T_PrestamosDataTable.GetTypedTableSchema(xs)
        DataSet14.T_EntregasDataTable.GetTypedTableSchema(xs)
        ' Two DataSet schema calls and four table schema calls together leave a single schema in
        ' the set. Each call adds the namespace's schema only if the set lacks it.
        Assert.Equal(1, xs.Count)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub BinaryFormatterCarriesTheTypedDataSet(mode As SchemaSerializationMode)
        Dim ds = NewRecords()
        ds.SchemaSerializationMode = mode
        Dim stream As New MemoryStream()
#Disable Warning SYSLIB0011
        Dim formatter As New BinaryFormatter()
        formatter.Serialize(stream, ds)
        stream.Position = 0
        Dim back = Assert.IsType(Of DataSet14)(formatter.Deserialize(stream))
#Enable Warning SYSLIB0011
        AssertSameRecords(ds, back)
        ' The deserialized T_Entregas continues numbering at 1 after its loaded row 0.
        Assert.Equal(1, back.T_Entregas.AddT_EntregasRow("2026", "Bruno", "B", "3", "A", "R", "C", "L", "A", "E", "M", "Marta", "d").No_Entrega)
    End Sub

    <Fact>
    Public Sub ClonesAndCopiesStayTypedAndARemovedTableLeavesNothing()
        Dim ds = NewRecords()
        ' Clone gives a DataSet14 with the schema but no rows. Its typed properties point at its
        ' own tables, and Find works on rows added to it.
        Dim clone = Assert.IsType(Of DataSet14)(ds.Clone())
        Assert.Equal(0, clone.T_Alumnos.Count)
        Assert.Same(clone.Tables("T_Prestamos"), clone.T_Prestamos)
        Dim loan = clone.T_Prestamos.AddT_PrestamosRow("2026", "Ana", "R", "B", "3", "A", "C", "L", "A", "E", "M", "Luis", "d")
        Assert.Same(loan, clone.T_Prestamos.FindByNo_Prestamo(loan.No_Prestamo))
        ' Copy brings the rows along, so the key-0 lookups and the per-table counts match.
        AssertSameRecords(ds, Assert.IsType(Of DataSet14)(ds.Copy()))

        ' Table-level Clone and Copy also return the typed table classes. The copy keeps its rows,
        ' so key 0 is found in it.
        Dim tableClone = Assert.IsType(Of DataSet14.T_InventarioDataTable)(ds.T_Inventario.Clone())
        Assert.Equal("Cantidad", tableClone.CantidadColumn.ColumnName)
        Dim tableCopy = Assert.IsType(Of DataSet14.T_EntregasDataTable)(ds.T_Entregas.Copy())
        Assert.Equal("Marta", tableCopy.FindByNo_Entrega(0).Recibido_por)
        Assert.IsType(Of DataSet14.T_AlumnosDataTable)(ds.T_Alumnos.Clone())
        Assert.IsType(Of DataSet14.T_PrestamosDataTable)(ds.T_Prestamos.Copy())

        ' Once a table is removed from Tables, its typed property returns Nothing, and the other
        ' typed properties are unaffected.
        ds.Tables.Remove("T_Entregas")
        Assert.Null(ds.T_Entregas)
        Assert.NotNull(ds.T_Alumnos)
    End Sub
End Class
