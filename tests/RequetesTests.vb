Imports ObsaTix
Imports ObsaTix.ADONETTools

''' <summary>
''' Runs the ADONETTools query helpers over live ODBC connections to PostgreSQL and MariaDB; each
''' Using disposes its connection at the end.
''' </summary>
Public Class RequetesTests

    <Fact>
    Public Sub ExecuteUneInstructionEtUnScriptDecoupeSurGO()
        Using Cnx = OuvrirPostgreSQL()
            ' Dropping the table first lets the test run again on the same database.
            SqlExecute(Cnx, "DROP TABLE IF EXISTS script_t")
            Dim Fichier As String = IO.Path.GetTempFileName()
            ' Makes three batches split on "GO" lines; the last separator is padded with spaces,
            ' and the middle batch holds two statements split by ";". A sum of 1+2+3 = 6 shows
            ' every batch ran.
            IO.File.WriteAllText(Fichier, "CREATE TABLE script_t (i int4)" & vbLf & "GO" & vbLf & "INSERT INTO script_t VALUES (1);" & vbLf & "INSERT INTO script_t VALUES (2)" & vbLf & "  GO  " & vbLf & "INSERT INTO script_t VALUES (3)")
            SqlExecuteScript(Cnx, Fichier)
            Assert.Equal("6", GetOne(Cnx, "SELECT sum(i) FROM script_t"))
        End Using
    End Sub

    <Fact>
    Public Sub ScriptQuiEchoue()
        Using Cnx = OuvrirPostgreSQL()
            SqlExecute(Cnx, "DROP TABLE IF EXISTS script_e")
            Dim Fichier As String = IO.Path.GetTempFileName()
            ' The middle batch inserts into a table that does not exist, so it fails between a
            ' good first batch and a good third batch.
            IO.File.WriteAllText(Fichier, "CREATE TABLE script_e (i int4)" & vbLf & "GO" & vbLf & "INSERT INTO absente VALUES (1)" & vbLf & "GO" & vbLf & "INSERT INTO script_e VALUES (3)")
            ' Sans pIgnoreErreurs, le lot fautif arrête le script ; avec, le suivant est envoyé.
            Assert.Throws(Of OdbcException)(Sub() SqlExecuteScript(Cnx, Fichier))
            ' The count runs without error, so the first batch created the table, and 0 rows shows
            ' the third batch was never sent.
            Assert.Equal("0", GetOne(Cnx, "SELECT count(*) FROM script_e"))
            ' The table is dropped so that the CREATE in the first batch succeeds on the second
            ' run.
            SqlExecute(Cnx, "DROP TABLE script_e")
            ' With True, the failing batch is skipped and the third one inserts the single row 3.
            SqlExecuteScript(Cnx, Fichier, True)
            Assert.Equal("3", GetSelect(Cnx, "SELECT i FROM script_e"))
            ' Un fichier absent ne fait rien quand les erreurs sont ignorées.
            Assert.True(Threading.Tasks.Task.Run(Sub() SqlExecuteScript(Cnx, Fichier & ".absent", True)).Wait(10000))
            ' pIgnoreFail avale l'erreur d'une instruction.
            SqlExecute(Cnx, "INSERT INTO absente VALUES (1)", pIgnoreFail:=True)
        End Using
    End Sub

    <Fact>
    Public Sub LitUneValeur()
        ' MariaDB is used here because the queries rely on its DUAL table.
        Using Cnx = OuvrirMariaDB()
            Assert.Equal("42", GetOne(Cnx, "SELECT 42"))
            ' Given a column name, GetSelect returns that column, so "y" yields "b" rather than
            ' the first column's "a".
            Assert.Equal("b", GetSelect(Cnx, "SELECT 'a' AS x, 'b' AS y", "y"))
            ' Aucune ligne et NULL donnent tous deux "".
            Assert.Equal("", GetOne(Cnx, "SELECT 1 FROM DUAL WHERE 1=2"))
            Assert.Equal("", GetOne(Cnx, "SELECT NULL"))
        End Using
    End Sub

    <Fact>
    Public Sub LitUneRequeteDansUneDataTable()
        Using Cnx = OuvrirPostgreSQL()
            ' The two QueryToDataTable overloads take their arguments in a different order: (Cnx,
            ' sql, table name) here and (sql, Cnx) below.
            Dim dt As DataTable = ADONETTools.QueryToDataTable(Cnx, "SELECT * FROM (VALUES (1, 'un'), (2, 'deux')) AS v(n, nom)", "Nombres")
            Assert.Equal("Nombres", dt.TableName)
            Assert.Equal(2, dt.Rows.Count)
            ' Rows are numbered from zero, so Rows(1) is the (2, 'deux') row.
            Assert.Equal("deux", dt.Rows(1)("nom"))
            dt = ADONETTools.QueryToDataTable("SELECT 1 AS n", Cnx)
            Assert.Equal(1, dt.Rows.Count)
            ' RecordSetToDataTable lit toutes les lignes, même après un MoveNext.
            Dim rs As New ADONET_ODBCRecordset
            ' The recordset is opened by hand so that its cursor can be moved before the
            ' conversion.
            rs.Open("SELECT * FROM (VALUES (1), (2), (3)) AS v(n)", Cnx, Nothing)
            rs.MoveNext()
            dt = RecordSetToDataTable(rs, "T")
            Assert.Equal(3, dt.Rows.Count)
            Assert.Equal("T", dt.TableName)
        End Using
    End Sub

    <Fact>
    Public Sub TesteSiUneRequeteRendDesLignes()
        Using Cnx = OuvrirMariaDB()
            ' Exists is true when a row comes back even if its only value is NULL, where GetOne
            ' would give "".
            Assert.True(ADONETTools.Exists(Cnx, "SELECT NULL"))
            Assert.False(ADONETTools.Exists(Cnx, "SELECT 1 FROM DUAL WHERE 1=2"))
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteEnArrierePlanEtDonneSonEtat()
        Using Cnx = OuvrirPostgreSQL()
            SqlExecute(Cnx, "DROP TABLE IF EXISTS fond_t")
            SqlExecute(Cnx, "CREATE TABLE fond_t (i int4)")
            ' BeginInvoke runs the insert on another thread, and EndInvoke waits for it, so the
            ' status, error text and row read afterwards are settled.
            Dim Appel = Background_Execute.BeginInvoke(Cnx, "INSERT INTO fond_t VALUES (7)", Nothing, Nothing)
            Background_Execute.EndInvoke(Cnx, Appel)
            Assert.Equal(enBackground_Execute_Return.Ok, Background_Execute_Return)
            Assert.Equal("", LastErrorString)
            Assert.Equal("7", GetOne(Cnx, "SELECT i FROM fond_t"))
            ' Invoke runs on the calling thread; the failure is reported through
            ' Background_Execute_Return and LastErrorString, not by an exception reaching the
            ' test.
            Background_Execute.Invoke(Cnx, "INSERT INTO absente VALUES (1)")
            Assert.Equal(enBackground_Execute_Return.Failed, Background_Execute_Return)
            Assert.Contains("absente", LastErrorString)
        End Using
    End Sub

End Class
