''' <summary>
''' Runs Start.Run in-process with argument arrays and a StringWriter for its output, judging by
''' exit codes: 0 when createdb, listdb and deletedb handle a uniquely named database, and 2 with
''' the usage text for an unknown command or a command missing arguments.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub CreatesAndListsADatabaseThroughTheSqlServerStandIn()
        Dim name As String = "StartTest" & DateTime.Now.ToString("HHmmssfff")
        Dim out As New StringWriter()
        ' listdb connects through RecipeDatabase, so a new server needs that database first.
        If Start.Run({"listdb"}, out) <> 0 Then Start.Run({"createdb", "RecipeDatabase"}, out)

        Assert.Equal(0, Start.Run({"createdb", name}, out))
        Dim listed As New StringWriter()
        Assert.Equal(0, Start.Run({"listdb"}, listed))
        Assert.Contains(name, listed.ToString())

        Assert.Equal(0, Start.Run({"deletedb", name}, out))
    End Sub

    <Fact>
    Public Sub PrintsTheUsageForAnUnknownCommandOrMissingArguments()
        Dim out As New StringWriter()

        Assert.Equal(2, Start.Run({"frobnicate"}, out))
        ' backup given only a database name counts as missing arguments, so it also returns 2.
        Assert.Equal(2, Start.Run({"backup", "RecipeDatabase"}, out))
        Assert.Contains("usage: Start COMMAND", out.ToString())
    End Sub

End Class
