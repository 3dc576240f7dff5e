Public Class T
    <Fact>
    Public Sub Works()
        Assert.Equal(2, 1 + 1)
    End Sub
End Class
