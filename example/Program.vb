''' <summary>
''' Fills a typed DataSet3 with three bookings, prints each row's fields, adds up Book_Total over
''' every row, and then writes the whole dataset to the console as XML.
''' </summary>
Module Program
    Sub Main()
        Dim bookings As New DataSet3()
        bookings.DataTable1.AddDataTable1Row("B1", "Ann", "Monday", "Haircut", 12.5, 2, "10:00", 25)
        bookings.DataTable1.AddDataTable1Row("B2", "Bob", "Tuesday", "Shave", 8, 1, "11:30", 8)
        bookings.DataTable1.AddDataTable1Row("B3", "Cid", "Friday", "Colour", 30, 1, "14:00", 30)

        Dim sum As Integer = 0
        For Each row As DataSet3.DataTable1Row In bookings.DataTable1
            Console.WriteLine("{0} {1} {2} {3} {4} x{5} at {6} = {7}", row.Book_ID, row.Customer_Name, row.Book_day,
                              row.Book_Dservice, row.Book_customerprice, row.Book_num, row.Book_time, row.Book_Total)
            ' With these three rows, the sum comes to 25 + 8 + 30 = 63.
            sum += row.Book_Total
        Next
        Console.WriteLine("Sum of Book_Total: {0}", sum)
        ' Without an XmlWriteMode argument, WriteXml writes only the row data and leaves out the
        ' schema.
        bookings.WriteXml(Console.Out)
        Console.WriteLine()
    End Sub
End Module
