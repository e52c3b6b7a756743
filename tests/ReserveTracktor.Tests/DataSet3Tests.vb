''' <summary>
''' xUnit tests for the typed DataSet3 and its DataTable1 table. They cover adding, nulling and
''' removing rows, the typed row events, cloning and copying, and round trips through XmlSerializer,
''' WriteXml/ReadXml and BinaryFormatter. They also check schema collection and what happens after
''' the table is removed. Booked builds a fresh two-row fixture each time, and AssertBookings checks
''' the known values, so the copy and round-trip tests only need to show that those values survive.
''' </summary>
Public Class DataSet3Tests

    ''' <summary>
    ''' A new dataset on each call keeps tests from sharing rows. The arguments follow column order:
    ''' ID, name, day, service, price, count, time, total, so Ann is 12.5 x 2 = 25.
    ''' </summary>
    Private Shared Function Booked() As DataSet3
        Dim ds As New DataSet3()
        ds.DataTable1.AddDataTable1Row("B1", "Ann", "Monday", "Haircut", 12.5, 2, "10:00", 25)
        ds.DataTable1.AddDataTable1Row("B2", "Bob", "Tuesday", "Shave", 8, 1, "11:30", 8)
        Return ds
    End Function

    ''' <summary>
    ''' Checks the row count plus one text, one fractional and one whole value, which is enough to
    ''' catch lost rows or lost values.
    ''' </summary>
    Private Shared Sub AssertBookings(ds As DataSet3)
        Assert.Equal(2, ds.DataTable1.Count)
        Assert.Equal("Ann", ds.DataTable1(0).Customer_Name)
        Assert.Equal(12.5, ds.DataTable1(0).Book_customerprice)
        Assert.Equal(8, ds.DataTable1(1).Book_Total)
    End Sub

    <Fact>
    Public Sub RecordsBookings()
        Dim ds = Booked()
        AssertBookings(ds)
        ' NewDataTable1Row gives a row with the table's columns that joins the table only at
        ' AddDataTable1Row. The columns not set here (day, service, price, time) stay null.
        Dim row = ds.DataTable1.NewDataTable1Row()
        row.Book_ID = "B3"
        row.Customer_Name = "Cid"
        row.Book_num = 3
        row.Book_Total = 30
        ds.DataTable1.AddDataTable1Row(row)

        ' The added row goes last at index 2, and the fixture rows keep indexes 0 and 1.
        Assert.Equal(3, ds.DataTable1.Count)
        Assert.Equal("Monday", ds.DataTable1(0).Book_day)
        Assert.Equal("Haircut", ds.DataTable1(0).Book_Dservice)
        Assert.Equal(2, ds.DataTable1(0).Book_num)
        Assert.Equal("10:00", ds.DataTable1(0).Book_time)
        Assert.Equal("Cid", ds.DataTable1(2).Customer_Name)
        Assert.Equal(30, ds.DataTable1(2).Book_Total)
    End Sub

    <Fact>
    Public Sub EmptyFieldsAreNullAndBookIdIsRequired()
        Dim ds = Booked()
        Dim row = ds.DataTable1(0)
        Assert.False(row.IsBook_TotalNull())
        ' The typed setters can't store null, so the Set...Null methods are how a column is
        ' emptied, and the Is...Null methods are how it is tested.
        row.SetBook_TotalNull()
        row.SetCustomer_NameNull()
        Assert.True(row.IsBook_TotalNull())
        Assert.True(row.IsCustomer_NameNull())
        ' Reading a null column through its typed property throws StrongTypingException, and the
        ' message names the column.
        Dim ex = Assert.Throws(Of StrongTypingException)(Function() row.Book_Total)
        Assert.Contains("Book_Total", ex.Message)
        Assert.Contains("Customer_Name", Assert.Throws(Of StrongTypingException)(Function() row.Customer_Name).Message)

        Dim noId = ds.DataTable1.NewDataTable1Row()
        noId.Customer_Name = "Dee"
        ' Book_ID refuses null, so adding a row without it throws and the count stays at two.
        Assert.Throws(Of NoNullAllowedException)(Sub() ds.DataTable1.AddDataTable1Row(noId))
        Assert.Equal(2, ds.DataTable1.Count)
    End Sub

    <Fact>
    Public Sub RemovesBooking()
        Dim ds = Booked()
        ds.DataTable1.RemoveDataTable1Row(ds.DataTable1(0))
        Assert.Equal(1, ds.DataTable1.Count)
        Assert.Equal("B2", ds.DataTable1(0).Book_ID)
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim ds = Booked()
        ' Commits the fixture rows, so the change and removal below act on unchanged rows rather
        ' than newly added ones.
        ds.AcceptChanges()
        Dim table = ds.DataTable1
        ' Each handler records the event, its action and the typed row, so the asserts check that
        ' the typed events carry the same row objects.
        Dim seen As New List(Of Tuple(Of String, DataRowAction, DataSet3.DataTable1Row))
        AddHandler table.DataTable1RowChanging, Sub(s, e) seen.Add(Tuple.Create("Changing", e.Action, e.Row))
        AddHandler table.DataTable1RowChanged, Sub(s, e) seen.Add(Tuple.Create("Changed", e.Action, e.Row))
        AddHandler table.DataTable1RowDeleting, Sub(s, e) seen.Add(Tuple.Create("Deleting", e.Action, e.Row))
        AddHandler table.DataTable1RowDeleted, Sub(s, e) seen.Add(Tuple.Create("Deleted", e.Action, e.Row))

        Dim added = table.NewDataTable1Row()
        added.Book_ID = "B3"
        table.AddDataTable1Row(added)
        Dim changed = table(0), removed = table(1)
        changed.Book_Total = 50
        table.RemoveDataTable1Row(removed)

        ' Only the presence of each event is checked, not the order in which they fire.
        Assert.Contains(Tuple.Create("Changing", DataRowAction.Add, added), seen)
        Assert.Contains(Tuple.Create("Changed", DataRowAction.Add, added), seen)
        Assert.Contains(Tuple.Create("Changing", DataRowAction.Change, changed), seen)
        Assert.Contains(Tuple.Create("Changed", DataRowAction.Change, changed), seen)
        Assert.Contains(Tuple.Create("Deleting", DataRowAction.Delete, removed), seen)
        Assert.Contains(Tuple.Create("Deleted", DataRowAction.Delete, removed), seen)
    End Sub

    <Fact>
    Public Sub ClonesAreTypedAndCopiesKeepRows()
        Dim ds = Booked()
        ' Clone copies the structure but no rows, and the result still casts to DataSet3, so its
        ' typed members work.
        Dim dsClone = CType(ds.Clone(), DataSet3)
        Assert.Equal(0, dsClone.DataTable1.Count)
        dsClone.DataTable1.AddDataTable1Row("C1", "Eve", "Sunday", "Wash", 4, 1, "08:00", 4)
        Assert.Equal("Eve", dsClone.DataTable1(0).Customer_Name)

        Dim tableClone = CType(ds.DataTable1.Clone(), DataSet3.DataTable1DataTable)
        Assert.Equal(0, tableClone.Count)
        tableClone.AddDataTable1Row("C2", "Fay", "Monday", "Dye", 20, 1, "12:00", 20)
        Assert.Equal(20, tableClone(0).Book_Total)

        ' Copy keeps the rows, so the fixture checks pass on it.
        AssertBookings(CType(ds.Copy(), DataSet3))
    End Sub

    ''' <summary>
    ''' Runs each round trip twice: once in the default mode, and once with ExcludeSchema, where the
    ''' dataset is serialized without its schema.
    ''' </summary>
    Private Shared Sub AssertRoundTripsInBothSchemaModes(roundTrip As Func(Of DataSet3, DataSet3))
        AssertBookings(roundTrip(Booked()))
        Dim exclude = Booked()
        exclude.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        AssertBookings(roundTrip(exclude))
    End Sub

    Private Shared Function Serialized(ds As DataSet3) As DataSet3
        Dim serializer As New XmlSerializer(GetType(DataSet3))
        Dim text As New StringWriter()
        serializer.Serialize(text, ds)
        Return CType(serializer.Deserialize(New StringReader(text.ToString())), DataSet3)
    End Function

    <Fact>
    Public Sub RoundTripsThroughXml()
        AssertRoundTripsInBothSchemaModes(AddressOf Serialized)

        Dim file As New StringWriter()
        Booked().WriteXml(file, XmlWriteMode.WriteSchema)
        Dim read As New DataSet3()
        ' WriteSchema puts the schema ahead of the data, so a fresh dataset can read it back.
        read.ReadXml(New StringReader(file.ToString()))
        AssertBookings(read)

        ' Three calls into one set still leave a count of 1, so repeated calls add no duplicate
        ' schema.
        Dim xs As New XmlSchemaSet()
        DataSet3.GetTypedDataSetSchema(xs)
        DataSet3.DataTable1DataTable.GetTypedTableSchema(xs)
        DataSet3.GetTypedDataSetSchema(xs)
        Assert.Equal(1, xs.Count)
    End Sub

    ''' <summary>
    ''' Generic so that both the dataset and the bare table can go through it. The stream is rewound
    ''' because writing leaves it at the end.
    ''' </summary>
    Private Shared Function Formatted(Of T)(value As T) As T
        Dim stream As New MemoryStream()
        Dim formatter As New BinaryFormatter()
        formatter.Serialize(stream, value)
        stream.Position = 0
        Return CType(formatter.Deserialize(stream), T)
    End Function

    <Fact>
    Public Sub RoundTripsThroughBinaryFormatter()
        AssertRoundTripsInBothSchemaModes(AddressOf Formatted(Of DataSet3))

        Dim table = Formatted(Booked().DataTable1)
        Assert.Equal(2, table.Count)
        Assert.Equal("Bob", table(1).Customer_Name)
    End Sub

    <Fact>
    Public Sub RemovedTableLeavesNoTypedTable()
        Dim ds = Booked()
        ' Once the table is removed by name, the typed DataTable1 property returns Nothing.
        ds.Tables.Remove("DataTable1")
        Assert.Null(ds.DataTable1)
    End Sub

End Class
