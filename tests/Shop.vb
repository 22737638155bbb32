''' <summary>
''' A small shop in the stand-in server: customers, and orders that link to them, with helpers to
''' make a cache over the orders as its caller does and to read a column through navigation.
''' </summary>
Public Class Shop

    Public ReadOnly Server As New SAFServer
    Public ReadOnly Customers As SAFTableData = Server.AddTable("CUSTOMERS")
    Public ReadOnly Orders As SAFTableData = Server.AddTable("ORDERS")

    Public Sub New()
        Customers.AddField("NAME", SAFDataType.sADODB_String)
        Link(Customers.AddField("ORDERS", SAFDataType.sADODB_Chapter), "ORDERS", "IDCUSTOMER", "ID")
        Customers.AddRow("Alice")
        Customers.AddRow("Bob")
        Customers.AddRow("Carol")

        Orders.AddField("IDCUSTOMER", SAFDataType.sADODB_Integer)
        Orders.AddField("ITEM", SAFDataType.sADODB_String)
        Orders.AddField("AMOUNT", SAFDataType.sADODB_Double)
        Orders.AddField("ODATE", SAFDataType.sADODB_Date)
        Orders.AddField("SORTNO", SAFDataType.sADODB_Integer)
        Link(Orders.AddField("CUSTOMER", SAFDataType.sADODB_Chapter), "CUSTOMERS", "ID", "IDCUSTOMER")
        Orders.AddRow(1, "apple", 12.5, #3/1/2024#, 3)
        Orders.AddRow(2, "banana", 30, #1/15/2024#, 7)
        Orders.AddRow(1, "cherry", 8, #2/10/2024#, 5)
        Orders.AddRow(3, "date", 30, #12/31/2023#, 1)
    End Sub

    ''' <summary>A chapter field whose rows are those of pTable whose pKey equals this row's pOwnKey.</summary>
    Private Shared Sub Link(pField As ISAFField, pTable As String, pKey As String, pOwnKey As String)
        pField.LinkObject = pTable
        pField.LinkProperty.Name = pKey
        pField.LinkProperty.Value = pOwnKey
        pField.LinkProperty.FType = SAFDataType.sADODB_Chapter
    End Sub

    Public Function Table(pName As String) As ISAFObject
        Table = Server.NewObject(pName)
        Table.Init()
    End Function

    ''' <summary>A cache over pParent (Nothing: the orders) with options given as attribute, value pairs.</summary>
    Public Function Cache(pParent As ISAFObject, ParamArray pOptions() As Object) As ISAFObject
        Dim lOb As ISAFObject = New SAFObjCache
        For i As Integer = 0 To UBound(pOptions) Step 2
            lOb.let_Attributes(pOptions(i), pOptions(i + 1))
        Next
        lOb.Parent = If(pParent, Table("ORDERS"))
        Return lOb
    End Function

    ''' <summary>The values of a field from the first row to EOF, joined by commas.</summary>
    Public Shared Function Column(pOb As ISAFObject, pName As String) As String
        Dim lValues As New List(Of String)
        pOb.FirstRec()
        Do While Not pOb.EOF
            lValues.Add(CStr(pOb(pName)))
            pOb.NextRec()
        Loop
        Return String.Join(",", lValues)
    End Function

    ''' <summary>The error number that pAction raises, or 0, and its description.</summary>
    Public Shared Function ErrNumber(pAction As Action, Optional ByRef pDescription As String = "") As Integer
        Try
            pAction()
        Catch
            pDescription = Err.Description
            Return Err.Number
        End Try
        Return 0
    End Function

End Class
