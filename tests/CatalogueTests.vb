Imports ObsaTix.ADONETTools

Public Class CatalogueTests

    Private Shared Sub CreerObjetsPostgreSQL(pCnx As OdbcConnection)
        Executer(pCnx, "DROP TABLE IF EXISTS cat_t", "DROP VIEW IF EXISTS cat_v", "CREATE TABLE cat_t (i int4)", "CREATE VIEW cat_v AS SELECT 1 AS i",
                 "CREATE OR REPLACE PROCEDURE cat_p() LANGUAGE sql AS 'SELECT 1'", "CREATE OR REPLACE FUNCTION cat_f() RETURNS int4 LANGUAGE sql AS 'SELECT 1'")
    End Sub

    <Fact>
    Public Sub TableExisteSansCatalogue()
        Using Cnx = OuvrirPostgreSQL()
            CreerObjetsPostgreSQL(Cnx)
            Assert.True(TableExists(Cnx, """cat_t"""))
            Assert.False(TableExists(Cnx, """cat_absente"""))
        End Using
    End Sub

    <Fact>
    Public Sub ObjetsSQLServerParDefaut()
        Using Cnx = OuvrirPostgreSQL()
            CreerObjetsPostgreSQL(Cnx)
            Assert.True(TableExists(Cnx, "obsatix", "cat_t"))
            Assert.True(ProcedureExists(Cnx, "obsatix", "cat_p"))
            Assert.True(FunctionExists(Cnx, "obsatix", "cat_f"))
            Assert.True(ViewExists(Cnx, "obsatix", "cat_v"))
            Assert.False(TableExists(Cnx, "obsatix", "cat_v"))
            Assert.False(ProcedureExists(Cnx, "obsatix", "cat_f"))
            Assert.False(FunctionExists(Cnx, "obsatix", "cat_p"))
            Assert.False(ViewExists(Cnx, "obsatix", "cat_t"))
        End Using
    End Sub

    <Fact>
    Public Sub ObjetsHANA()
        Using Cnx = OuvrirPostgreSQL()
            CreerObjetsPostgreSQL(Cnx)
            Assert.True(TableExists(Cnx, "public", "cat_t", en_DataServerTypes.HANADB))
            Assert.True(ProcedureExists(Cnx, "public", "cat_p", en_DataServerTypes.HANADB))
            Assert.True(FunctionExists(Cnx, "public", "cat_f", en_DataServerTypes.HANADB))
            Assert.True(ViewExists(Cnx, "public", "cat_v", en_DataServerTypes.HANADB))
            Assert.False(TableExists(Cnx, "autre", "cat_t", en_DataServerTypes.HANADB))
            Assert.False(ProcedureExists(Cnx, "public", "cat_f", en_DataServerTypes.HANADB))
            Assert.False(FunctionExists(Cnx, "public", "cat_p", en_DataServerTypes.HANADB))
            Assert.False(ViewExists(Cnx, "public", "cat_t", en_DataServerTypes.HANADB))
        End Using
    End Sub

    <Fact>
    Public Sub ObjetsMySQL()
        Using Cnx = OuvrirMariaDB()
            Executer(Cnx, "DROP TABLE IF EXISTS cat_t", "DROP VIEW IF EXISTS cat_v", "DROP PROCEDURE IF EXISTS cat_p", "DROP FUNCTION IF EXISTS cat_f",
                     "CREATE TABLE cat_t (i INT)", "CREATE VIEW cat_v AS SELECT 1 AS i", "CREATE PROCEDURE cat_p() SELECT 1", "CREATE FUNCTION cat_f() RETURNS INT RETURN 1")
            Assert.True(TableExists(Cnx, "obsatix", "cat_t", en_DataServerTypes.MySQL))
            Assert.True(ProcedureExists(Cnx, "obsatix", "cat_p", en_DataServerTypes.MySQL))
            Assert.True(FunctionExists(Cnx, "obsatix", "cat_f", en_DataServerTypes.MySQL))
            Assert.True(ViewExists(Cnx, "obsatix", "cat_v", en_DataServerTypes.MySQL))
            Assert.False(TableExists(Cnx, "obsatix", "cat_absente", en_DataServerTypes.MySQL))
            Assert.False(ProcedureExists(Cnx, "obsatix", "cat_f", en_DataServerTypes.MySQL))
            Assert.False(FunctionExists(Cnx, "obsatix", "cat_p", en_DataServerTypes.MySQL))
            Assert.False(ViewExists(Cnx, "autre", "cat_v", en_DataServerTypes.MySQL))
        End Using
    End Sub

    <Fact>
    Public Sub RestaureLaCasseHANA()
        Using Cnx = OuvrirPostgreSQL()
            Executer(Cnx, "DROP TABLE IF EXISTS ""CasseTable""", "CREATE TABLE ""CasseTable"" (""CasseColonne"" int4)")
            Assert.Equal("CasseTable", HANARestoreCase(Cnx, "CASSETABLE"))
            Assert.Equal("CasseColonne", HANARestoreCase(Cnx, "CasseTable", "cassecolonne"))
        End Using
    End Sub

End Class
