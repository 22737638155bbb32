''' <summary>
''' Checks Filter and Find on the shop's orders. Filter expressions cover AND, OR, NOT, LIKE with *
''' or %, names and text compared without regard to case, and quoted numbers and dates compared by
''' field type. Find is checked from the current row in four directions. Malformed expressions are
''' rejected by CacheEvaluator with a message, and Filter and Find both raise that message under one
''' error number.
''' </summary>
Public Class FilterFindTests

    <Fact>
    Public Sub FilterShowsOnlyMatchingRowsUntilCleared()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        lOb.Filter = "AMOUNT >= 12.5 AND IDCUSTOMER <> 3"
        Assert.Equal(2, lOb.Count)
        Assert.Equal("apple,banana", Shop.Column(lOb, "ITEM"))
        lOb.LastRec()
        Assert.Equal("banana", CStr(lOb("ITEM")))

        lOb.Filter = ""
        Assert.Equal(4, lOb.Count)

        lOb.Filter = "ITEM = 'kiwi'"
        Assert.Equal(0, lOb.Count)
        ' A filter that matches nothing leaves BOF and EOF both True.
        Assert.True(lOb.BOF AndAlso lOb.EOF)

        lOb.Filter = "ITEM LIKE 'c*'"
        Assert.Equal(1, lOb.Count)
        Assert.Equal("cherry", CStr(lOb("ITEM")))
    End Sub

    <Theory>
    <InlineData("amount > 9 and not (item = 'APPLE' or Item = 'date')", "banana")>
    <InlineData("ITEM = 'apple' OR ITEM = 'banana' AND AMOUNT < 10", "apple")>
    <InlineData("ITEM LIKE '%an%'", "banana")>
    <InlineData("AMOUNT > '9'", "apple,banana,date")>
    <InlineData("ODATE < '2024-02-01'", "banana,date")>
    <InlineData("ITEM <> 'it''s' AND ITEM >= 'c'", "cherry,date")>
    Public Sub FilterExpressionRules(pFilter As String, pItems As String)
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        ' In the second case, AND binds tighter than OR, so banana (amount 30) fails and only
        ' apple matches. Quoted '9' and '2024-02-01' compare as a number and a date.
        lOb.Filter = pFilter

        Assert.Equal(pItems, Shop.Column(lOb, "ITEM"))
    End Sub

    <Fact>
    Public Sub FindMovesInEachDirection()
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)

        Assert.True(lOb.Find("IDCUSTOMER=1"))
        Assert.Equal("apple", CStr(lOb("ITEM")))
        Assert.True(lOb.Find("IDCUSTOMER=1", SAFFindDirectionEnum.sSAFFindNext))
        Assert.Equal("cherry", CStr(lOb("ITEM")))
        Assert.True(lOb.Find("AMOUNT=30", SAFFindDirectionEnum.sSAFFindLast))
        Assert.Equal("date", CStr(lOb("ITEM")))
        Assert.True(lOb.Find("AMOUNT=30", SAFFindDirectionEnum.sSAFFindPrev))
        Assert.Equal("banana", CStr(lOb("ITEM")))
        Assert.True(lOb.Find("CStr(ITEM)='cherry'"))
        Assert.Equal("cherry", CStr(lOb("ITEM")))

        ' From cherry there is no later customer-1 row. Find returns False and leaves the cache on
        ' apple, not at either end.
        Assert.False(lOb.Find("IDCUSTOMER=1", SAFFindDirectionEnum.sSAFFindNext))
        Assert.Equal("apple", CStr(lOb("ITEM")))
        Assert.False(lOb.BOF OrElse lOb.EOF)
    End Sub

    <Theory>
    <InlineData("ITEM = ")>
    <InlineData("(ITEM = 'a'")>
    <InlineData("ITEM 'a'")>
    <InlineData("ITEM = 'a")>
    Public Sub MalformedExpressionRaisesItsParseError(pExpression As String)
        Dim lOb As ISAFObject = New Shop().Cache(Nothing)
        Dim lEval As New CacheEvaluator
        Dim lDescription As String = ""

        Assert.NotEqual(0, lEval.ParseExpression(pExpression, True, True))
        Assert.NotEqual("", lEval.ErrMsg)
        Assert.Equal(-2147220886, Shop.ErrNumber(Sub() lOb.Filter = pExpression, lDescription))
        Assert.Contains(lEval.ErrMsg, lDescription)
        Assert.Equal(-2147220886, Shop.ErrNumber(Sub() lOb.Find(pExpression), lDescription))
        Assert.Contains(lEval.ErrMsg, lDescription)
    End Sub

End Class
