Imports ObsaTix.ADONETTools

''' <summary>
''' Each test rebuilds copie_src through Source, copies it within the same PostgreSQL connection,
''' and compares copie_dst as flattened text.
''' </summary>
Public Class CopyTableTests

    ''' <summary>
    ''' This is passed as all four quote arguments because PostgreSQL quotes identifiers with double
    ''' quotes; the MariaDB test passes a backtick instead.
    ''' </summary>
    Private Const Guillemet As String = """"

    ''' <summary>
    ''' Source PostgreSQL de trois lignes : texte avec apostrophe, entier, décimal, date et NULL.
    ''' </summary>
    Private Shared Function Source() As OdbcConnection
        ' The caller's Using closes this connection. The three rows cover an apostrophe that must
        ' be escaped, NULL prix and jour values, and a NULL nom.
        Dim Cnx = OuvrirPostgreSQL()
        Executer(Cnx, "DROP TABLE IF EXISTS copie_src", "CREATE TABLE copie_src (nom varchar(20), n int4, prix numeric, jour date)",
                 "INSERT INTO copie_src VALUES ('l''eau', 1, 1.5, '2021-03-05'), ('b', 2, NULL, NULL), (NULL, 3, 2.25, '2020-12-31')")
        Return Cnx
    End Function

    ''' <summary>
    ''' Source and destination are the same connection and the same tables every time.
    ''' pForceMonoThread defaults to True, so inserts run one after another unless a test asks
    ''' otherwise.
    ''' </summary>
    Private Shared Function Copier(pCnx As OdbcConnection, Optional pFiltre As String = "", Optional pAppend As Boolean = False, Optional pDoNotRebuildTable As Boolean = False,
                                   Optional pColErreurs As Collection = Nothing, Optional pForceMonoThread As Boolean = True, Optional pProgressBar As ProgressBar = Nothing) As Boolean
        Return CopyTable(pCnx, pCnx, "copie_src", "copie_dst", "", pProgressBar, pFiltre, pAppend, pColErreurs, pDoNotRebuildTable, False, pForceMonoThread,
                         Guillemet, Guillemet, Guillemet, Guillemet)
    End Function

    Private Shared Function Destination(pCnx As OdbcConnection) As String
        ' Rows are ordered by n, fields are joined by ";" and rows by "|". Dates use dd/MM/yyyy
        ' and other values the invariant culture, so 1.5 keeps its point whatever the machine
        ' culture; NULL becomes "".
        Return String.Join("|", Lire(pCnx, "SELECT * FROM copie_dst ORDER BY n").Rows.Cast(Of DataRow).Select(Function(r) String.Join(";", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, Format(v, "dd/MM/yyyy"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))))
    End Function

    ''' <summary>
    ''' Ajoute la source à copie_dst, qui refuse n = 2 : la ligne refusée est seule dans la liste
    ''' des erreurs, avec son instruction, et les autres sont copiées.
    ''' </summary>
    Private Shared Sub VerifierErreurListee(pCnx As OdbcConnection, pForceMonoThread As Boolean, pLignesAttendues As Integer)
        ' Erreurs is a VB Collection, which is 1-based, so Erreurs(1) is the first and only entry.
        Dim Erreurs As New Collection
        Assert.True(Copier(pCnx, pAppend:=True, pColErreurs:=Erreurs, pForceMonoThread:=pForceMonoThread))
        Assert.Equal(1, Erreurs.Count)
        ' The recorded statement carries the rejected row's values, for example "'b', 2".
        Assert.Contains("'b', 2", CType(Erreurs(1), sErreurCopie).Requete)
        Assert.Equal(pLignesAttendues, Lire(pCnx, "SELECT * FROM copie_dst").Rows.Count)
    End Sub

    <Fact>
    Public Sub RecreeLaTableDestination()
        Using Cnx = Source()
            ' copie_dst starts with an unrelated column. The expected text holds exactly the
            ' source columns, so the table was rebuilt, not appended to.
            Executer(Cnx, "DROP TABLE IF EXISTS copie_dst", "CREATE TABLE copie_dst (autre int4)")
            Assert.True(Copier(Cnx))
            ' Row b expects prix 0 but an empty jour: the copy turns the NULL numeric into 0 and
            ' keeps the NULL date.
            Assert.Equal("l'eau;1;1.5;05/03/2021|b;2;0;|;3;2.25;31/12/2020", Destination(Cnx))
            ' The rebuilt nom column keeps a character varying type rather than falling back to
            ' text.
            Assert.Equal("character varying", Lire(Cnx, "SELECT data_type FROM information_schema.columns WHERE table_name = 'copie_dst' AND column_name = 'nom'").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub ViderAjouterFiltrer()
        Using Cnx = Source()
            ' pDoNotRebuildTable vide la table et garde sa structure.
            Executer(Cnx, "DROP TABLE IF EXISTS copie_dst", "CREATE TABLE copie_dst (nom text, n int4, prix numeric, jour date, ajout int4 DEFAULT 9)", "INSERT INTO copie_dst (n) VALUES (7)")
            ' The pre-existing row with n = 7 is gone, and ajout takes its default of 9 in each
            ' copied row.
            Assert.True(Copier(Cnx, pDoNotRebuildTable:=True))
            Assert.Equal("l'eau;1;1.5;05/03/2021;9|b;2;0;;9|;3;2.25;31/12/2020;9", Destination(Cnx))
            ' pAppend ajoute à ce qui est là ; le filtre choisit les lignes.
            Assert.True(Copier(Cnx, "n > 2", pAppend:=True))
            ' Three rows from the first copy plus the one row with n > 2 gives 4, two of them with
            ' n = 3.
            Assert.Equal(4, Lire(Cnx, "SELECT * FROM copie_dst").Rows.Count)
            Assert.Equal(2, Lire(Cnx, "SELECT * FROM copie_dst WHERE n = 3").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub BarreDeProgression()
        Using Cnx = Source()
            Dim Barre As New ProgressBar
            ' The filter n < 3 selects 2 rows, so the bar's Maximum equals the row count and Value
            ' reaches it.
            Assert.True(Copier(Cnx, "n < 3", pProgressBar:=Barre))
            Assert.Equal(2, Barre.Maximum)
            Assert.Equal(2, Barre.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ListeDesErreurs()
        Using Cnx = Source()
            ' The CHECK constraint rejects the row with n = 2, so appending to the fresh empty
            ' table leaves 2 rows.
            Executer(Cnx, "DROP TABLE IF EXISTS copie_dst", "CREATE TABLE copie_dst (nom text, n int4 CHECK (n <> 2), prix numeric, jour date)")
            VerifierErreurListee(Cnx, True, 2)
            ' Sans liste, la première erreur arrête la copie.
            Assert.False(Copier(Cnx, pAppend:=True))
        End Using
    End Sub

    <Fact>
    Public Sub InsertionsEnArrierePlan()
        Using Cnx = Source()
            ' No destination table exists, so the copy must create it.
            Executer(Cnx, "DROP TABLE IF EXISTS copie_dst")
            Assert.True(Copier(Cnx, pForceMonoThread:=False))
            ' Toutes les lignes sont là quand CopyTable rend la main.
            Assert.Equal("l'eau;1;1.5;05/03/2021|b;2;0;|;3;2.25;31/12/2020", Destination(Cnx))
            ' Une insertion refusée est dans la liste des erreurs, avec son instruction.
            Executer(Cnx, "ALTER TABLE copie_dst ADD CHECK (n <> 2) NOT VALID")
            ' NOT VALID leaves the existing n = 2 row unchecked, and appending the two accepted
            ' rows brings the total from 3 to 5.
            VerifierErreurListee(Cnx, False, 5)
        End Using
    End Sub

    <Fact>
    Public Sub ColonnesBinairesHorsInsertion()
        Using Cnx = OuvrirMariaDB()
            Executer(Cnx, "DROP TABLE IF EXISTS copie_bin", "DROP TABLE IF EXISTS copie_bin2", "CREATE TABLE copie_bin (nom VARCHAR(10), b VARBINARY(4), bb BINARY(2))",
                     "INSERT INTO copie_bin VALUES ('x', 'ab', 'cd')", "CREATE TABLE copie_bin2 (nom VARCHAR(10), b VARBINARY(4), bb BINARY(2))")
            ' Backticks quote for MariaDB. The positional flags mean append True, no error list,
            ' rebuild allowed and single-threaded.
            Assert.True(CopyTable(Cnx, Cnx, "copie_bin", "copie_bin2", "", Nothing, "", True, Nothing, False, False, True, "`", "`", "`", "`"))
            ' The binary columns stay out of the INSERT, so the copied row holds NULL in both.
            Assert.Equal("x", GetOne(Cnx, "SELECT nom FROM copie_bin2 WHERE b IS NULL AND bb IS NULL"))
        End Using
    End Sub

End Class
