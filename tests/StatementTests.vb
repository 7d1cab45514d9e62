Imports ObsaTix.ADONETTools

''' <summary>
''' Tests the registry of named Statement objects: adding, looking up, binding parameters, preparing
''' and removing.
''' </summary>
Public Class StatementTests

    <Fact>
    Public Sub CommandesPrepareesParNom()
        Using Cnx = OuvrirPostgreSQL()
            Executer(Cnx, "DROP TABLE IF EXISTS stmt_t", "CREATE TABLE stmt_t (nom varchar(20), n int4)")
            ' Add registers the statement under its name and returns it; Assert.Same shows the
            ' lookup returns the very same instance.
            Dim Insertion = Statement.Add("stmt_insert", "INSERT INTO stmt_t VALUES (?, ?)", Cnx)
            Assert.True(Statement.Exists("stmt_insert"))
            Assert.Same(Insertion, Statement.PreparedStatement("stmt_insert"))
            ' PrepareImediate prepares on the calling thread and reports success as True.
            Assert.True(Insertion.PrepareImediate())
            For Each Valeur In {"un", "deux"}
                ' The names do not appear in the SQL; the test relies on them filling the "?"
                ' marks in the order they are first set.
                Insertion.SetParams("nom", Valeur)
                ' Length gives n = 2 for "un" and n = 4 for "deux".
                Insertion.SetParams("n", Valeur.Length)
                Insertion.ExecuteNonQuery()
            Next
            Dim Lecture = Statement.Add("stmt_lecture", "SELECT nom FROM stmt_t WHERE n > ? ORDER BY n", Cnx)
            Lecture.SetParams("n", 2)
            ' n > 2 matches only "deux" (n = 4), read from the first field of the first result.
            Assert.Equal("deux", Lecture.ExecuteQuery()(0).Value)
            Lecture.SetParams("n", 1)
            ' With n > 1, both rows match.
            Assert.Equal(2, Lecture.QueryToDataTable("T").Rows.Count)
            ' Removal is by name; afterwards Exists is false and the lookup returns Nothing.
            Statement.remove("stmt_insert")
            Statement.remove("stmt_lecture")
            Assert.False(Statement.Exists("stmt_insert"))
            Assert.Null(Statement.PreparedStatement("stmt_insert"))
        End Using
    End Sub

    <Fact>
    Public Sub NomEnDoubleRefuse()
        Using Cnx = OuvrirPostgreSQL()
            Statement.Add("stmt_double", "SELECT 1", Cnx)
            ' A Function lambda is used because Add returns a value; a second Add under a name
            ' already in use throws.
            Assert.Throws(Of Exception)(Function() Statement.Add("stmt_double", "SELECT 2", Cnx))
            Statement.remove("stmt_double")
        End Using
    End Sub

    <Fact>
    Public Sub LeTypeDuParametreEstCeluiDeSaPremiereValeur()
        Using Cnx = OuvrirPostgreSQL()
            ' Nothing is executed here; only the parameter objects created by SetParams are
            ' inspected.
            Dim Stmt = Statement.Add("stmt_types", "SELECT ?, ?, ?", Cnx)
            Stmt.SetParams("texte", "abc")
            ' Setting "texte" again with an integer stores 5 but keeps the NVarChar type taken
            ' from "abc".
            Stmt.SetParams("texte", 5)
            Stmt.SetParams("date", #3/5/2021#)
            Stmt.SetParams("nombre", 1.5)
            Assert.Equal(OdbcType.NVarChar, Stmt.Command.Parameters("texte").OdbcType)
            Assert.Equal(5, Stmt.Command.Parameters("texte").Value)
            Assert.Equal(OdbcType.DateTime, Stmt.Command.Parameters("date").OdbcType)
            Assert.Equal(OdbcType.Double, Stmt.Command.Parameters("nombre").OdbcType)
            ' 0 et "" sont envoyés tels quels ; seul Nothing devient NULL.
            Stmt.SetParams("nombre", 0)
            Assert.Equal(0, Stmt.Command.Parameters("nombre").Value)
            Stmt.SetParams("texte", "")
            Assert.Equal("", Stmt.Command.Parameters("texte").Value)
            Stmt.SetParams("texte", Nothing)
            Assert.Equal(DBNull.Value, Stmt.Command.Parameters("texte").Value)
            Statement.remove("stmt_types")
        End Using
    End Sub

    <Fact>
    Public Sub PrepareEnArrierePlan()
        Using Cnx = OuvrirPostgreSQL()
            ' Names in this collection must all be set before preparation can succeed.
            Dim Params As New Collection From {"n"}
            Dim Stmt = Statement.Add("stmt_prep", "SELECT ? + 1", Cnx, Params)
            Stmt.SetParams("n", 1)
            ' Prepare returns at once; PrepareComplete is then polled every 50 ms for up to 10
            ' seconds.
            Stmt.Prepare()
            Dim Limite = Now.AddSeconds(10)
            While Not Stmt.PrepareComplete AndAlso Now < Limite
                Threading.Thread.Sleep(50)
            End While
            Assert.True(Stmt.PrepareComplete)
            ' Un paramètre de pParams absent de la commande fait échouer la préparation.
            Params.Add("absent")
            Dim Incomplet = Statement.Add("stmt_incomplet", "SELECT ?", Cnx, Params)
            Incomplet.SetParams("n", 1)
            ' Only "n" is set out of {"n", "absent"}, so PrepareImediate returns False and leaves
            ' a message in lastErrorString instead of throwing.
            Assert.False(Incomplet.PrepareImediate())
            Assert.NotEmpty(Incomplet.lastErrorString)
            Statement.remove("stmt_prep")
            Statement.remove("stmt_incomplet")
        End Using
    End Sub

End Class
