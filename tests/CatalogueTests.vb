Imports ObsaTix.ADONETTools

''' <summary>
''' Each test creates its own objects before checking them, so no test depends on another having run
''' first.
''' </summary>
Public Class CatalogueTests

    ''' <summary>
    ''' Dropping before creating lets repeated runs start from the same state; the procedure and
    ''' function use CREATE OR REPLACE because they are never dropped here.
    ''' </summary>
    Private Shared Sub CreerObjetsPostgreSQL(pCnx As OdbcConnection)
        Executer(pCnx, "DROP TABLE IF EXISTS cat_t", "DROP VIEW IF EXISTS cat_v", "CREATE TABLE cat_t (i int4)", "CREATE VIEW cat_v AS SELECT 1 AS i",
                 "CREATE OR REPLACE PROCEDURE cat_p() LANGUAGE sql AS 'SELECT 1'", "CREATE OR REPLACE FUNCTION cat_f() RETURNS int4 LANGUAGE sql AS 'SELECT 1'")
    End Sub

    <Fact>
    Public Sub TableExisteSansCatalogue()
        Using Cnx = OuvrirPostgreSQL()
            CreerObjetsPostgreSQL(Cnx)
            ' The two-argument overload is given the name already wrapped in double quotes, and a
            ' missing table must give False rather than an error.
            Assert.True(TableExists(Cnx, """cat_t"""))
            Assert.False(TableExists(Cnx, """cat_absente"""))
        End Using
    End Sub

    ''' <summary>
    ''' cat_t, cat_p, cat_f et cat_v existent chacun dans pBase, et seulement sous leur sorte.
    ''' </summary>
    Private Shared Sub VerifierObjets(pCnx As OdbcConnection, pBase As String, pType As en_DataServerTypes)
        Assert.True(TableExists(pCnx, pBase, "cat_t", pType))
        Assert.True(ProcedureExists(pCnx, pBase, "cat_p", pType))
        Assert.True(FunctionExists(pCnx, pBase, "cat_f", pType))
        Assert.True(ViewExists(pCnx, pBase, "cat_v", pType))
        Assert.False(TableExists(pCnx, pBase, "cat_absente", pType))
        ' These negative checks make sure each lookup matches only its own kind of object: a
        ' function is not reported as a procedure, a procedure is not reported as a function, and
        ' a table is not reported as a view.
        Assert.False(ProcedureExists(pCnx, pBase, "cat_f", pType))
        Assert.False(FunctionExists(pCnx, pBase, "cat_p", pType))
        Assert.False(ViewExists(pCnx, pBase, "cat_t", pType))
    End Sub

    <Fact>
    Public Sub ObjetsSQLServerParDefaut()
        Using Cnx = OuvrirPostgreSQL()
            CreerObjetsPostgreSQL(Cnx)
            ' With the MSSQL type, the base argument is the database name, "obsatix".
            VerifierObjets(Cnx, "obsatix", en_DataServerTypes.MSSQL)
            ' The overload without a server type must not count a view as a table.
            Assert.False(TableExists(Cnx, "obsatix", "cat_v"))
        End Using
    End Sub

    <Fact>
    Public Sub ObjetsHANA()
        Using Cnx = OuvrirPostgreSQL()
            CreerObjetsPostgreSQL(Cnx)
            ' With HANADB, the base argument is the schema, "public"; the next line shows that
            ' another schema gives False.
            VerifierObjets(Cnx, "public", en_DataServerTypes.HANADB)
            Assert.False(TableExists(Cnx, "autre", "cat_t", en_DataServerTypes.HANADB))
        End Using
    End Sub

    <Fact>
    Public Sub ObjetsMySQL()
        Using Cnx = OuvrirMariaDB()
            ' MariaDB gets no CREATE OR REPLACE for the procedure and the function, so every
            ' object is dropped first.
            Executer(Cnx, "DROP TABLE IF EXISTS cat_t", "DROP VIEW IF EXISTS cat_v", "DROP PROCEDURE IF EXISTS cat_p", "DROP FUNCTION IF EXISTS cat_f",
                     "CREATE TABLE cat_t (i INT)", "CREATE VIEW cat_v AS SELECT 1 AS i", "CREATE PROCEDURE cat_p() SELECT 1", "CREATE FUNCTION cat_f() RETURNS INT RETURN 1")
            VerifierObjets(Cnx, "obsatix", en_DataServerTypes.MySQL)
            Assert.False(ViewExists(Cnx, "autre", "cat_v", en_DataServerTypes.MySQL))
        End Using
    End Sub

    <Fact>
    Public Sub RestaureLaCasseHANA()
        Using Cnx = OuvrirPostgreSQL()
            Executer(Cnx, "DROP TABLE IF EXISTS ""CasseTable""", "CREATE TABLE ""CasseTable"" (""CasseColonne"" int4)")
            ' An upper-cased name is mapped back to the case stored in the catalogue; the
            ' three-argument form does the same for a column of the given table, starting here
            ' from lower case.
            Assert.Equal("CasseTable", HANARestoreCase(Cnx, "CASSETABLE"))
            Assert.Equal("CasseColonne", HANARestoreCase(Cnx, "CasseTable", "cassecolonne"))
        End Using
    End Sub

End Class
