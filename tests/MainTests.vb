Public Class MainTests
    <Fact>
    Sub CommadataSplitsOnEveryComma()
        Commadata("a,b,")
        Assert.Equal(3, DCNT)
        Assert.Equal("", DATA(3))
    End Sub
End Class
