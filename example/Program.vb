''' <summary>
''' The caller's part: two linked tables in the stand-in server, a cache over the orders, and what
''' a filter, a sort, a find, a dotted lookup, an edit and the save give.
''' </summary>
Module Program

    Sub Main()
        Dim lServer As New SAFServer
        Dim lCustomers As SAFTableData = lServer.AddTable("CUSTOMERS")
        Dim lOrders As SAFTableData = lServer.AddTable("ORDERS")

        lCustomers.AddField("NAME", SAFDataType.sADODB_String)
        lCustomers.AddRow("Alice")
        lCustomers.AddRow("Bob")

        lOrders.AddField("IDCUSTOMER", SAFDataType.sADODB_Integer)
        lOrders.AddField("ITEM", SAFDataType.sADODB_String)
        lOrders.AddField("AMOUNT", SAFDataType.sADODB_Double)
        ' The chapter field links each order to the CUSTOMERS row whose ID equals this row's
        ' IDCUSTOMER; here LinkProperty.Value names the local key field, not a key value.
        With lOrders.AddField("CUSTOMER", SAFDataType.sADODB_Chapter)
            .LinkObject = "CUSTOMERS"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDCUSTOMER"
            .LinkProperty.FType = SAFDataType.sADODB_Chapter
        End With
        ' AddRow skips ID and the chapter field, so the values fill IDCUSTOMER, ITEM and AMOUNT.
        ' The rows get IDs 1, 2 and 3, so orders 1 and 3 belong to Alice (ID 1).
        lOrders.AddRow(1, "apple", 12.5)
        lOrders.AddRow(2, "banana", 30)
        lOrders.AddRow(1, "cherry", 8)

        ' Init with no link name set loads every ORDERS row into the parent.
        Dim lParent As ISAFObject = lServer.NewObject("ORDERS")
        lParent.Init()
        Dim lOb As ISAFObject = New SAFObjCache
        lOb.Parent = lParent

        lOb.Filter = "AMOUNT >= 10"
        Console.WriteLine("Filter AMOUNT >= 10: " & Items(lOb))
        lOb.Filter = ""
        lOb.Order = "AMOUNT DESC"
        Console.WriteLine("Order AMOUNT DESC:   " & Items(lOb))
        lOb.Find("ITEM = 'cherry'")
        Console.WriteLine("Find ITEM = 'cherry': " & CStr(lOb("ITEM")) & " for " & CStr(lOb("CUSTOMER.NAME")))
        lOb("ITEM") = "cranberry"
        lOb("IDCUSTOMER") = 2
        lOb.Requery()   ' drops looked-up values, so CUSTOMER.NAME follows the new key
        Console.WriteLine("Edited:              " & CStr(lOb("ITEM")) & " for " & CStr(lOb("CUSTOMER.NAME")))
        Console.WriteLine("Saved:               " & CStr(lOb.Execute("UpdateBatch")))
        ' Reads the table itself rather than lOb, so it lists the rows as they are stored after
        ' the save.
        For Each lRow In lOrders.Rows
            Console.WriteLine("  ORDERS row " & CStr(lRow("ID")) & ": " & CStr(lRow("ITEM")) & ", customer " & CStr(lRow("IDCUSTOMER")))
        Next
    End Sub

    ''' <summary>
    ''' Walks from the first row to EOF and leaves the object at EOF, so a caller must move or find
    ''' before reading a field again; with no rows it returns an empty string.
    ''' </summary>
    Private Function Items(pOb As ISAFObject) As String
        Dim lItems As New List(Of String)
        pOb.FirstRec()
        Do While Not pOb.EOF
            lItems.Add(CStr(pOb("ITEM")))
            pOb.NextRec()
        Loop
        Return String.Join(", ", lItems)
    End Function

End Module
