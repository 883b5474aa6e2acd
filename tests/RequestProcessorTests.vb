Public Class RequestProcessorTests

    <Fact>
    Public Sub ExecuteNonQuery_InsertsTheRow()
        Sql("DROP TABLE IF EXISTS nq; CREATE TABLE nq (id int, name text)")

        Dim results = NonQuery(Describe("INSERT INTO nq VALUES (@id, @name)", Nothing, New NpgsqlParameter("id", 7), New NpgsqlParameter("name", "seven")))

        Assert.False(results.ExceptionThrown)
        Assert.Equal(1, results.RecordsAffected)
        Assert.Equal("seven", CStr(Sql("SELECT name FROM nq WHERE id = 7")))
    End Sub

    <Fact>
    Public Sub TransactionalRequest_WithoutBegin_GivesError()
        Dim results = NonQuery(Describe("SELECT 1", "never begun"))

        Assert.True(results.ExceptionThrown)
        Assert.Contains("has not been started", results.ExceptionObject.Message)
    End Sub

End Class
