''' <summary>
''' SQLDataLayer's calls against the SQL Server stand-in, each effect read back from the
''' database.
''' </summary>
Public Class DataLayerTests

    Shared Sub New()
        ' Reaching SearchTests.RunSql first runs SearchTests' shared constructor, which drops and
        ' remakes schema dbo, so these objects are made after it and survive; dbo.pet starts with
        ' three pets of 6, 2 and 4 legs.
        SearchTests.RunSql("DROP TABLE IF EXISTS dbo.pet CASCADE; CREATE TABLE dbo.pet (pet_id int, pet_name varchar(20), legs int);" &
                           "INSERT INTO dbo.pet VALUES (1, 'ant', 6), (2, 'bird', 2), (3, 'cat', 4);" &
                           "CREATE FUNCTION dbo.all_pets() RETURNS SETOF dbo.pet LANGUAGE sql AS $$ SELECT * FROM dbo.pet ORDER BY pet_id $$;" &
                           "CREATE FUNCTION dbo.pets_with(min_legs int) RETURNS SETOF dbo.pet LANGUAGE sql AS $$ SELECT * FROM dbo.pet WHERE legs >= min_legs ORDER BY pet_id $$;" &
                           "CREATE OR REPLACE PROCEDURE dbo.add_pet(id int, name varchar) LANGUAGE sql AS $$ INSERT INTO dbo.pet VALUES (id, name, 0) $$;" &
                           "CREATE OR REPLACE PROCEDURE dbo.remove_added_pets() LANGUAGE sql AS $$ DELETE FROM dbo.pet WHERE pet_id > 100 $$;")
    End Sub

    Private Shared Function PetName(ByVal id As Integer) As Object
        ' A fresh layer reads the database itself, not another layer's in-memory rows; with no
        ' matching row it gives null, as the empty-result check below shows.
        Dim layer As New SQLDataLayer(SearchTests.ConnString)
        Assert.True(layer.GetRS("SELECT pet_name FROM dbo.pet WHERE pet_id = " & id))
        Return layer.Fields("pet_name")
    End Function

    <Fact>
    Public Sub GetRSWalksTheRowsAndSetsAFieldInMemoryOnly()
        Dim layer As New SQLDataLayer(SearchTests.ConnString)
        Assert.True(layer.GetRS("SELECT pet_id, pet_name FROM dbo.pet WHERE pet_id <= 3 ORDER BY pet_id"))
        Assert.Equal(3, layer.RecordCount)
        Assert.Equal("ant", layer.Fields("pet_name"))
        layer.MoveNext()
        layer.MoveNext()
        Assert.Equal("cat", layer.Fields("pet_name"))
        layer.MoveNext()
        Assert.True(layer.EOF)
        Assert.False(layer.BOF)
        layer.MoveFirst()
        ' Stepping back from the first row sets BOF, just as stepping past the last one set EOF.
        layer.MovePrevious()
        Assert.True(layer.BOF)
        layer.MoveLast()
        Assert.Equal(3, layer.Fields("pet_id"))
        ' The two-argument Fields sets the value in the layer's rows and returns it; PetName(3)
        ' then shows that the database still holds 'cat'.
        Assert.Equal("cow", layer.Fields("pet_name", "cow"))
        Assert.Equal("cow", layer.GetRSClone.Tables("MyTable").Rows(2)("pet_name"))
        Assert.Equal("cat", PetName(3))

        ' A query with no rows still succeeds, with BOF set and fields null; only a failing query
        ' gives False.
        Assert.True(layer.GetRS("SELECT pet_name FROM dbo.pet WHERE pet_id = 0"))
        Assert.True(layer.BOF)
        Assert.Null(layer.Fields("pet_name"))
        Assert.False(layer.GetRS("SELECT no_such_column FROM dbo.pet"))
    End Sub

    <Fact>
    Public Sub OpenSPReturnsAProceduresRowsWithAndWithoutParameters()
        Dim layer As New SQLDataLayer(SearchTests.ConnString)
        Assert.True(layer.OpenSP("dbo.all_pets"))
        Assert.Equal("ant", layer.Fields("pet_name"))

        ' With True the call waits for its parameters and runs on OpenSPexec: min_legs 4 keeps ant
        ' (6) and cat (4), so two rows, the last being cat.
        Assert.True(layer.OpenSP("dbo.pets_with", True))
        layer.Parameters("@min_legs", SqlDbType.Int, 4)
        Assert.True(layer.OpenSPexec())
        Assert.Equal(2, layer.RecordCount)
        layer.MoveLast()
        Assert.Equal("cat", layer.Fields("pet_name"))
        Assert.False(New SQLDataLayer(SearchTests.ConnString).OpenSP("dbo.no_such_procedure"))
    End Sub

    <Fact>
    Public Sub OpenSPNonQueryRunsAProcedureForItsEffect()
        Dim layer As New SQLDataLayer(SearchTests.ConnString)
        Assert.True(layer.OpenSP_NonQuery("dbo.add_pet", True))
        layer.Parameters_NonQuery("@id", SqlDbType.Int, "101")
        ' The size of 3 cuts 'doggy' to three characters, so the stored name is 'dog'.
        layer.Parameters_NonQuery("@name", SqlDbType.NVarChar, "doggy", 3)
        Assert.True(layer.OpenSP_NonQuery_Exec())
        Assert.Equal("dog", PetName(101))

        ' The connection that the call above left open serves the next calls.
        Assert.True(layer.OpenSP_NonQuery("dbo.remove_added_pets"))
        Assert.Null(PetName(101))
        ' Pet 1 already has 6 legs, so this proves the open connection still works without
        ' changing the shared data.
        Assert.True(layer.Execute("UPDATE dbo.pet SET legs = 6 WHERE pet_id = 1"))
        Assert.False(New SQLDataLayer(SearchTests.ConnString).OpenSP_NonQuery("dbo.no_such_procedure"))
    End Sub

    <Fact>
    Public Sub ExecuteRunsAStatementAndCloseEndsTheInstance()
        Dim layer As New SQLDataLayer(SearchTests.ConnString)
        ' This renames pet 2 for good; the other tests here check only the names of pets 1 and 3.
        Assert.True(layer.Execute("UPDATE dbo.pet SET pet_name = 'bee' WHERE pet_id = 2"))
        Assert.Equal("bee", PetName(2))
        Assert.False(New SQLDataLayer(SearchTests.ConnString).Execute("UPDATE dbo.no_such_table SET legs = 1"))

        layer = New SQLDataLayer(SearchTests.ConnString)
        Assert.True(layer.GetRS("SELECT 1 AS one"))
        layer.Close()
        ' After Close the instance refuses further queries.
        Assert.False(layer.GetRS("SELECT 1 AS one"))
    End Sub

End Class
