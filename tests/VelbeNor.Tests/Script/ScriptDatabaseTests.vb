Imports VelbeNor.Tests.Data

' Saving a script to LT_Scripts with the SQL PackedScript builds, and loading the row back.
<Collection("Database")>
Public Class ScriptDatabaseTests

    <Fact>
    Public Sub SaveAndLoadThroughLtScripts()
        ' Tests in the Database collection share TestDatabase.Sql, and xUnit runs them one after
        ' another rather than in parallel.
        Dim sql = TestDatabase.Sql
        ' The Then step's text holds a quote and a backslash, and the notes hold quoted words, so
        ' the load below shows that the built SQL keeps both characters intact.
        Dim ps = NewScript(0, S(IfStep, 1), S(ThenStep, 29, "it's a \ step"))
        ps.ScriptNotes = "note 'q'"
        ps.IsComputerScript = True
        ' The identity returned by the insert becomes the ScriptId that each later update
        ' statement and the SELECT rely on.
        Dim id = sql.ExecuteInsertGetIdentifier(ps.BuildLtScriptsInsertStatement())
        ps.ScriptId = id

        ' A licensed script is stored encrypted under the CdKey.
        ps.LicenseType = PackedScript.LicenseTypes.FullyLicensed
        ps.CdKey = "KEY-12345"
        ps.ScriptName = "renamed"
        ' The four update builders run in turn, each after a different field changed, so the
        ' asserted name, folder, run counter and parameters show that no later statement wrote
        ' back an older value.
        sql.ExecuteStatement(ps.BuildLtScriptsUpdateStatement())
        ps.FolderId = 9
        sql.ExecuteStatement(ps.BuildEncryptedUpdateSql())
        ps.LicenseRunCounter = 5
        sql.ExecuteStatement(ps.BuildLtScriptsUpdateLicenseColumnStatement())
        ps.ScriptParamters = "p=1"
        sql.ExecuteStatement(ps.BuildLtScriptsUpdateStatement(True))

        Dim row = sql.RetrieveDataSet("SELECT * FROM LT_Scripts WHERE ScriptId=" & id).Tables(0).Rows(0)
        Dim back As New PackedScript With {.CdKey = "KEY-12345"}
        Assert.True(back.LoadFromDataRow(row))
        Assert.Equal(id, back.ScriptId)
        Assert.Equal("renamed", back.ScriptName)
        Assert.Equal("note 'q'", back.ScriptNotes)
        Assert.Equal(9, back.FolderId)
        Assert.True(back.IsComputerScript)
        Assert.Equal(CInt(PackedScript.LicenseTypes.FullyLicensed), back.LicenseType)
        Assert.Equal(5L, back.LicenseRunCounter)
        Assert.Equal("p=1", back.ScriptParamters)
        ' The row is licensed, so even when loaded with the right CdKey the script is not
        ' editable.
        Assert.False(back.IsEditable)
        Assert.Equal("it's a \ step", back.GetScriptStepsForFunctionType(PackedScript.FunctionTypes.ThenSection)(0).ParamOne)

        ' Without the key the encrypted row does not load.
        Assert.False(New PackedScript().LoadFromDataRow(row))
    End Sub

End Class
