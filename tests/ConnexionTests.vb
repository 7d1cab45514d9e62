Imports System.Data.SqlClient
Imports ObsaTix.ADONETTools

''' <summary>
''' Covers building connection strings for each server family, refusing unsupported combinations,
''' and opening connections.
''' </summary>
Public Class ConnexionTests

    <Fact>
    Public Sub ChaineDeConnexionParFamilleDeServeur()
        ' SQL Server, authentification Windows ou non ; Nothing omet le catalogue, "" le laisse vide.
        Assert.Equal("Integrated Security=SSPI;Data Source=srv;Initial Catalog=base", GetConnectionStringFromParameters(GetType(SqlConnection), "srv", "u", "p", True, "base"))
        ' The expected strings fix the key order: credentials first, catalogue last. With
        ' SqlConnection, only Nothing drops the Initial Catalog key.
        Assert.Equal("Data Source=srv;User ID=u;Password=p;Initial Catalog=base", GetConnectionStringFromParameters(GetType(SqlConnection), "srv", "u", "p", False, "base"))
        Assert.Equal("Data Source=srv;User ID=u;Password=p", GetConnectionStringFromParameters(GetType(SqlConnection), "srv", "u", "p", False, Nothing))
        Assert.Equal("Data Source=srv;User ID=u;Password=p;Initial Catalog=", GetConnectionStringFromParameters(GetType(SqlConnection), "srv", "u", "p", False, ""))
        ' ODBC : le fournisseur suit la version de SQL Server ; "" et Nothing omettent le catalogue.
        Assert.Equal("Provider=SQLNCLI11;Data Source=srv;User ID=u;Password=p;Initial Catalog=base", GetConnectionStringFromParameters(GetType(OdbcConnection), "srv", "u", "p", False, "base"))
        ' The MSSQL2008 type selects SQLNCLI10, and integrated security replaces both User ID and
        ' Password.
        Assert.Equal("Provider=SQLNCLI10;Integrated Security=SSPI;Data Source=srv", GetConnectionStringFromParameters(GetType(OdbcConnection), "srv", "u", "p", True, "", en_DataServerTypes.MSSQL2008))
        ' MSSQL2005 selects the provider name with no version suffix.
        Assert.Equal("Provider=SQLNCLI;Data Source=srv;User ID=u;Password=p", GetConnectionStringFromParameters(GetType(OdbcConnection), "srv", "u", "p", False, Nothing, en_DataServerTypes.MSSQL2005))
        ' HANA : TENANT@hôte:30013, quel que soit le type de serveur donné.
        Assert.Equal("DRIVER={HDBODBC};UID=u;PWD=p;SERVERNODE=hana:30013;DATABASENAME=TENANT;DATABASE=base", GetConnectionStringFromParameters(GetType(OdbcConnection), "TENANT@hana:30013", "u", "p", False, "base", en_DataServerTypes.MSSQL2008))
    End Sub

    <Fact>
    Public Sub TypesNonGeresRefuses()
        ' xUnit's Assert.Throws requires the exact type, so the code must raise a plain Exception,
        ' not a derived one.
        Assert.Throws(Of Exception)(Function() GetConnectionStringFromParameters(GetType(OleDb.OleDbConnection), "srv", "u", "p", False))
        ' ODBC with the MySQL type is refused when building from parameters, even though MariaDB
        ' opens fine from a full ODBC string.
        Assert.Throws(Of Exception)(Function() GetConnectionStringFromParameters(GetType(OdbcConnection), "srv", "u", "p", False, "base", en_DataServerTypes.MySQL))
        ' ACCESS has no simplified family; MSSQL2019 collapses to MSSQL and MySQL maps to itself.
        Assert.Throws(Of Exception)(Function() SimplifiedServerType(en_DataServerTypes.ACCESS))
        Assert.Equal(en_DataServerTypesSimple.MSSQL, SimplifiedServerType(en_DataServerTypes.MSSQL2019))
        Assert.Equal(en_DataServerTypesSimple.MySQL, SimplifiedServerType(en_DataServerTypes.MySQL))
    End Sub

    <Fact>
    Public Sub OuvreUneConnexionDepuisUneChaineOuDesParametres()
        ' A connection built from a full string comes back already open, and typing it as
        ' IDbConnection needs no cast.
        Using Cnx As IDbConnection = CreateADONETCnx(GetType(OdbcConnection), CnxMariaDB)
            Assert.Equal(ConnectionState.Open, Cnx.State)
        End Using
        ' Le pilote HDBODBC de stubs/ mène à la base PostgreSQL de test.
        Using Cnx As OdbcConnection = CreateADONETCnx(GetType(OdbcConnection), "obsatix@localhost:30013", "obsatix", "obsatix", False, "obsatix")
            ' current_database() reports which database the connection actually reached.
            Assert.Equal("obsatix", GetOne(Cnx, "SELECT current_database()"))
        End Using
    End Sub

End Class
