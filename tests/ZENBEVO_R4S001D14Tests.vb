Imports PrintEngine.ZENBEVO
Imports Xunit

Public Class ZENBEVO_R4S001D14Tests
    <Fact>
    Public Sub InterpreterErreurAppendsUnlistedCodes()
        ' An error code of zero is expected to give an empty string.
        Assert.Equal("", ZENBEVO_R4S001D14.InterpreterErreur(0))
        ' Code 42 is expected back as its decimal text alone.
        Assert.Equal("42", ZENBEVO_R4S001D14.InterpreterErreur(42))
    End Sub
End Class
