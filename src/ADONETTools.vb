' Shared helpers over the SqlClient, OleDb and ODBC providers. They build connection strings from
' server and login parameters and open connections, run statements and "GO"-separated scripts, and
' read a single value, a DataTable or a row-exists flag. They also check catalog objects per
' server type and keep named, reusable ODBC commands. Most query helpers have one overload per
' connection class and fill a DataTable through that provider's data adapter. CopyTable copies a
' table between two ODBC connections one INSERT per row, running each INSERT through the
' Background_Execute delegate and reading the outcome from shared fields before the next row is
' sent.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Text
Imports System.Threading

''' <summary>
''' Fonctions d'accès aux composants ADONET pour parer à la disparition progressive du composant ADO
''' </summary>
Public Class ADONETTools


    ''' <summary>
    ''' LastErrorNum, LastErrorString and LastErrorSource are shared by every caller and thread.
    ''' CopyTable's error handler writes them, and so does Proc_Background_Execute, which puts the
    ''' stack trace in LastErrorSource. They only ever hold the latest error.
    ''' </summary>
    Public Shared LastErrorNum As Integer
    Public Shared LastErrorString As String
    Public Shared LastErrorSource As String
    Public Shared OptimizationMode As enumModes = enumModes.ModeCompatible

    Public Enum enumModes
        ModeCompatible
        ModeAccess
        ModeSQLServer
    End Enum

    ''' <summary>
    ''' One failed statement from CopyTable, added to pColErreurs. Requete holds the INSERT text
    ''' that was being run when the error was raised.
    ''' </summary>
    Public Structure sErreurCopie
        Dim ErrNumber As Integer
        Dim ErrDescription As String
        Dim ErrSource As String
        Dim Requete As String
    End Structure

    ''' <summary>
    ''' Each value equals the member of the same name in en_DataServerTypes, so MSSQL is 1 in both
    ''' enums.
    ''' </summary>
    Public Enum en_DataServerTypesSimple
        MSSQL = 1
        HANADB = 9
        MySQL = 3306
    End Enum

    ''' <summary>
    ''' All MSSQL versions collapse to MSSQL in SimplifiedServerType. ACCESS has no simplified
    ''' counterpart and no case in GetConnectionStringFromParameters, so both of those throw for it.
    ''' </summary>
    Public Enum en_DataServerTypes
        MSSQL = 1
        MSSQL2005 = 4
        MSSQL2008 = 6
        MSSQL2012 = 7
        MSSQL2014 = 8
        MSSQL2016 = 10
        MSSQL2017 = 11
        MSSQL2019 = 15
        HANADB = 9
        MySQL = 3306
        ACCESS = 99001
    End Enum


    ''' <summary>
    ''' Maps a detailed server type to its family, for example MSSQL2016 (10) to MSSQL (1). ACCESS,
    ''' or any undeclared value, reaches Case Else and throws.
    ''' </summary>
    Public Shared Function SimplifiedServerType(pServerType As en_DataServerTypes) As en_DataServerTypesSimple
        Select Case pServerType
            Case en_DataServerTypes.MSSQL, en_DataServerTypes.MSSQL2005, en_DataServerTypes.MSSQL2008, en_DataServerTypes.MSSQL2012, en_DataServerTypes.MSSQL2014, en_DataServerTypes.MSSQL2016, en_DataServerTypes.MSSQL2017, en_DataServerTypes.MSSQL2019
                Return en_DataServerTypesSimple.MSSQL
            Case en_DataServerTypes.HANADB
                Return en_DataServerTypesSimple.HANADB
            Case en_DataServerTypes.MySQL
                Return en_DataServerTypesSimple.MySQL
            Case Else
                Throw New Exception("ADOTools.SimplifiedServerType : Le type de serveur '" & pServerType.ToString & "' n'est pas géré.")
        End Select
    End Function

    ''' <summary>
    ''' Builds a connection string for the connection class in pCnxType. SqlConnection gets a direct
    ''' string in which pServerType plays no part. OdbcConnection gets a template with $[...]
    ''' placeholders whose provider prefix depends on pServerType, and the values are substituted
    ''' afterwards. Any other class throws.
    ''' </summary>
    Public Shared Function GetConnectionStringFromParameters(pCnxType As Type, pServer As String, pLogin As String, pPassword As String, pAuthWin As Boolean, Optional pDB As String = Nothing,
                                                             Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL2012) As String

        Dim cnxStr As String = ""
        Dim InitialCatalog As String = ""
        Dim DbName As String
        Dim bUsePwd As Boolean
        Dim Server As String

        ' Types are matched by FullName, so only exactly SqlConnection or OdbcConnection match,
        ' not subclasses.
        Select Case pCnxType.FullName
            Case GetType(SqlConnection).FullName
                If pAuthWin Then
                    cnxStr = "Integrated Security=SSPI;Data Source=" & pServer
                    InitialCatalog = "Initial Catalog=" & pDB
                Else
                    cnxStr = "Data Source=" & pServer & ";User ID=" & pLogin & ";Password=" & pPassword
                    InitialCatalog = "Initial Catalog=" & pDB
                End If
                ' The catalog is added whenever pDB is not Nothing, so an empty pDB still appends
                ' "Initial Catalog=". For example, pAuthWin True, pServer "SRV" and pDB "Base"
                ' give "Integrated Security=SSPI;Data Source=SRV;Initial Catalog=Base".
                If Not pDB Is Nothing Then cnxStr &= ";" & InitialCatalog
                Return cnxStr
            Case GetType(OdbcConnection).FullName
                Server = pServer
                DbName = pDB

                '-------------------------------------------------
                ' CAs particuliers : ces bases ont la syntaxe SERVEUR@DB
                '-------------------------------------------------
                bUsePwd = False
                ' A server text holding both ":30013" and "@" is split at the first "@": the part
                ' after it becomes the server node and the part before it the DATABASENAME. The
                ' server type is then forced to HANADB whatever the caller passed. For example,
                ' "DB1@host:30013" gives Server "host:30013;DATABASENAME=DB1".
                If Server.Contains(":30013") AndAlso Server.Contains("@") Then
                    Server = Server.Substring(Server.IndexOf("@") + 1) & ";DATABASENAME=" & Server.Substring(0, Server.IndexOf("@"))
                    bUsePwd = True
                    pServerType = en_DataServerTypes.HANADB
                End If

                '-------------------------------------------------
                If pAuthWin Then
                    ' The placeholders $[SERVER], $[Login], $[Password] and $[DB] are replaced
                    ' only after the provider has been chosen below.
                    cnxStr = "Integrated Security=SSPI;Data Source=$[SERVER]"
                Else
                    cnxStr = "Data Source=$[SERVER];User ID=$[Login];Password=$[Password]"
                End If

                ' SQL Server versions add a native-client provider prefix to the template. HANADB
                ' replaces the template built above with a driver string, so the pAuthWin choice
                ' does not shape it. MySQL and ACCESS throw.
                Select Case pServerType
                    Case en_DataServerTypes.MSSQL2008
                        cnxStr = "Provider=SQLNCLI10;" & cnxStr
                        InitialCatalog = "Initial Catalog=$[DB]"
                    Case en_DataServerTypes.MSSQL2012, en_DataServerTypes.MSSQL2014, en_DataServerTypes.MSSQL2016, en_DataServerTypes.MSSQL2017, en_DataServerTypes.MSSQL2019
                        cnxStr = "Provider=SQLNCLI11;" & cnxStr
                        InitialCatalog = "Initial Catalog=$[DB]"
                    Case en_DataServerTypes.MSSQL, en_DataServerTypes.MSSQL2005
                        cnxStr = "Provider=SQLNCLI;" & cnxStr
                        InitialCatalog = "Initial Catalog=$[DB]"
                    Case en_DataServerTypes.HANADB
                        ' The driver name depends on the bitness that Objets.Is64BitProcess
                        ' reports.
                        If Objets.Is64BitProcess Then
                            cnxStr = "DRIVER={HDBODBC};UID=$[Login];PWD=$[Password];SERVERNODE=$[SERVER]"
                        Else
                            cnxStr = "DRIVER={HDBODBC32};UID=$[Login];PWD=$[Password];SERVERNODE=$[SERVER]"
                        End If
                        InitialCatalog = "DATABASE=$[DB]"
                    Case Else
                        Throw New Exception("ADOTools.GetConnectionStringFromParameters : Le type de serveur '" & pServerType.ToString & "'n'est pas géré.")
                End Select

                ' The server is substituted first. The catalog fragment is appended and filled
                ' only when DbName is not Nothing or empty. Login and password are substituted
                ' only without Windows authentication. For example, MSSQL2012 with server "S",
                ' login "u", password "p" and database "D" gives "Provider=SQLNCLI11;Data
                ' Source=S;User ID=u;Password=p;Initial Catalog=D".
                cnxStr = cnxStr.Replace("$[SERVER]", Server)
                If Not String.IsNullOrEmpty(DbName) Then
                    cnxStr = (cnxStr & ";" & InitialCatalog).Replace("$[DB]", DbName)
                End If
                If pAuthWin = False Then
                    cnxStr = cnxStr.Replace("$[Login]", pLogin).Replace("$[Password]", pPassword)
                End If

                Return cnxStr
            Case Else
                Throw New Exception("ADONETTools.GetConnectionStringFromParameters : Le type de connexion '" & pCnxType.ToString & "'n'est pas géré !")
        End Select
    End Function

    ''' <summary>
    ''' pServerType is not passed, so an ODBC connection made here always uses the MSSQL2012
    ''' default.
    ''' </summary>
    Public Shared Function CreateADONETCnx(pCnxType As Type, pServer As String, pLogin As String, pPassword As String, pAuthWin As Boolean, Optional pDB As String = Nothing) As IDbConnection
        Dim CnxStr As String

        CnxStr = GetConnectionStringFromParameters(pCnxType, pServer, pLogin, pPassword, pAuthWin, pDB)

        Return CreateADONETCnx(pCnxType, CnxStr)
    End Function

    Public Shared Function CreateADONETCnx(pCnxType As Type, pCnxString As String) As IDbConnection
        Dim ADONETCn As IDbConnection
        ' Activator calls the constructor that takes one String, so pCnxType must have one. The
        ' connection comes back already open, and closing it is left to the caller.
        ADONETCn = Activator.CreateInstance(pCnxType, New Object() {pCnxString})
        ADONETCn.Open()
        Return ADONETCn
    End Function


    ''' <summary>
    ''' A timeout of -1 keeps the provider's default. With pIgnoreFail True, every exception is
    ''' swallowed, including one from building the command; otherwise Throw rethrows it with its
    ''' stack intact.
    ''' </summary>
    Public Shared Sub SqlExecute(pCnx As SqlConnection, pReqSql As String, Optional pCommandTimeout As Integer = -1, Optional pIgnoreFail As Boolean = False)
        Dim LocCommand As SqlCommand
        Try
            LocCommand = New SqlCommand(pReqSql, pCnx)
            If pCommandTimeout <> -1 Then LocCommand.CommandTimeout = pCommandTimeout
            LocCommand.ExecuteNonQuery()
        Catch ex As Exception
            If Not pIgnoreFail Then Throw
        End Try
    End Sub

    Public Shared Sub SqlExecute(pCnx As OleDb.OleDbConnection, pReqSql As String, Optional pCommandTimeout As Integer = -1, Optional pIgnoreFail As Boolean = False)
        Dim LocCommand As OleDb.OleDbCommand
        Try
            LocCommand = New OleDb.OleDbCommand(pReqSql, pCnx)
            If pCommandTimeout <> -1 Then LocCommand.CommandTimeout = pCommandTimeout
            LocCommand.ExecuteNonQuery()
        Catch ex As Exception
            If Not pIgnoreFail Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other two overloads, pIgnoreFail is the fifth argument here, after the optional
    ''' transaction that the command is bound to.
    ''' </summary>
    Public Shared Sub SqlExecute(pCnx As OdbcConnection, pReqSql As String, Optional pCommandTimeout As Integer = -1, Optional pCurrentTransaction As OdbcTransaction = Nothing, Optional pIgnoreFail As Boolean = False)
        Dim LocCommand As OdbcCommand
        Try
            LocCommand = New OdbcCommand(pReqSql, pCnx, pCurrentTransaction)
            If pCommandTimeout <> -1 Then LocCommand.CommandTimeout = pCommandTimeout
            LocCommand.ExecuteNonQuery()
        Catch ex As Exception
            If Not pIgnoreFail Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' Splits the file into batches at lines whose trimmed text is exactly "GO" (a case-sensitive
    ''' match) and runs each batch in file order. pCnx is an Object, so the SqlExecute overload is
    ''' picked at run time from the connection's actual class. With pIgnoreErreurs, On Error Resume
    ''' Next carries on past any failing batch or read.
    ''' </summary>
    Public Shared Sub SqlExecuteScript(pCnx As Object, pFichierScript As String, Optional pIgnoreErreurs As Boolean = False)
        Dim reader As System.IO.StreamReader
        Dim db As System.Text.StringBuilder
        Dim Ligne As String
        If pIgnoreErreurs Then
            On Error Resume Next
        End If
        reader = Nothing
        db = Nothing
        ' Nothing, so a file that cannot be opened or read leaves the loop below at once.
        Ligne = Nothing
        reader = New IO.StreamReader(pFichierScript)
        Ligne = reader.ReadLine
        ' For the lines "A", "GO", "B" the batches are vbNewLine & "A" and vbNewLine & "B". Two
        ' "GO" lines in a row produce an empty batch, which is still sent. A final "GO" followed
        ' by end of file ends the loop without an extra batch.
        While Not Ligne Is Nothing
            db = New System.Text.StringBuilder
            While (Not Ligne Is Nothing) AndAlso (Not Ligne.Trim = "GO")
                db.Append(vbNewLine & Ligne)
                Ligne = reader.ReadLine
            End While
            ADONETTools.SqlExecute(pCnx, db.ToString)
            If Not Ligne Is Nothing Then Ligne = reader.ReadLine
        End While
        If Not reader Is Nothing Then reader.Close()
    End Sub

    ''' <summary>
    ''' Fills a DataTable and returns row 0, either at column 0 or at the column named pField,
    ''' converted to String. No rows or DBNull gives "". A pField that is not a column of the result
    ''' makes the DataRow lookup throw. Fill opens a closed connection for the call and closes it
    ''' again.
    ''' </summary>
    Public Shared Function GetOne(pCnx As SqlConnection, pReqSql As String, Optional pField As String = "") As String
        Dim TempDt As DataTable
        Dim sda As SqlDataAdapter

        TempDt = New DataTable
        sda = New SqlDataAdapter(pReqSql, pCnx)
        sda.Fill(TempDt)
        If TempDt.Rows.Count < 1 Then Return ""
        If pField = "" Then
            If IsDBNull(TempDt.Rows(0)(0)) Then Return ""
            Return TempDt.Rows(0)(0)
        Else
            If IsDBNull(TempDt.Rows(0)(pField)) Then Return ""
            Return TempDt.Rows(0)(pField)
        End If
    End Function

    Public Shared Function GetOne(pCnx As OleDb.OleDbConnection, pReqSql As String, Optional pField As String = "") As String
        Dim TempDt As DataTable
        Dim sda As OleDb.OleDbDataAdapter

        TempDt = New DataTable
        sda = New OleDb.OleDbDataAdapter(pReqSql, pCnx)
        sda.Fill(TempDt)
        If TempDt.Rows.Count < 1 Then Return ""
        If pField = "" Then
            If IsDBNull(TempDt.Rows(0)(0)) Then Return ""
            Return TempDt.Rows(0)(0)
        Else
            If IsDBNull(TempDt.Rows(0)(pField)) Then Return ""
            Return TempDt.Rows(0)(pField)
        End If
    End Function

    Public Shared Function GetOne(pCnx As OdbcConnection, pReqSql As String, Optional pField As String = "") As String
        Dim TempDt As DataTable
        Dim sda As OdbcDataAdapter

        TempDt = New DataTable
        sda = New OdbcDataAdapter(pReqSql, pCnx)
        sda.Fill(TempDt)
        If TempDt.Rows.Count < 1 Then Return ""
        If pField = "" Then
            If IsDBNull(TempDt.Rows(0)(0)) Then Return ""
            Return TempDt.Rows(0)(0)
        Else
            If IsDBNull(TempDt.Rows(0)(pField)) Then Return ""
            Return TempDt.Rows(0)(pField)
        End If
    End Function

    ''' <summary>
    ''' Alias of GetOne with the same arguments and result.
    ''' </summary>
    Public Shared Function GetSelect(pCnx As SqlConnection, pReqSql As String, Optional pField As String = "") As String
        Return GetOne(pCnx, pReqSql, pField)
    End Function

    Public Shared Function GetSelect(pCnx As OleDb.OleDbConnection, pReqSql As String, Optional pField As String = "") As String
        Return GetOne(pCnx, pReqSql, pField)
    End Function

    Public Shared Function GetSelect(pCnx As OdbcConnection, pReqSql As String, Optional pField As String = "") As String
        Return GetOne(pCnx, pReqSql, pField)
    End Function

    ''' <summary>
    ''' Loads every row into memory. The table is named only when pTableName is not empty.
    ''' </summary>
    Public Shared Function QueryToDataTable(pCnx As SqlConnection, pReqSql As String, Optional pTableName As String = "") As DataTable
        Dim sda As SqlDataAdapter
        Dim dt As DataTable
        If pTableName <> "" Then dt = New DataTable(pTableName) Else dt = New DataTable()
        sda = New SqlDataAdapter(pReqSql, pCnx)
        sda.Fill(dt)
        Return dt
    End Function

    Public Shared Function QueryToDataTable(pCnx As OleDb.OleDbConnection, pReqSql As String, Optional pTableName As String = "") As DataTable
        Dim sda As OleDb.OleDbDataAdapter
        Dim dt As DataTable
        If pTableName <> "" Then dt = New DataTable(pTableName) Else dt = New DataTable()
        sda = New OleDb.OleDbDataAdapter(pReqSql, pCnx)
        sda.Fill(dt)
        Return dt
    End Function

    Public Shared Function QueryToDataTable(pCnx As OdbcConnection, pReqSql As String, Optional pTableName As String = "") As DataTable
        Dim sda As OdbcDataAdapter
        Dim dt As DataTable
        If pTableName <> "" Then dt = New DataTable(pTableName) Else dt = New DataTable()
        sda = New OdbcDataAdapter(pReqSql, pCnx)
        sda.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' These overloads take the query first and forward to the connection-first form.
    ''' </summary>
    Public Shared Function QueryToDataTable(pReqSql As String, pCnx As OleDb.OleDbConnection, Optional pTableName As String = "") As DataTable
        Return QueryToDataTable(pCnx, pReqSql, pTableName)
    End Function

    Public Shared Function QueryToDataTable(pReqSql As String, pCnx As SqlConnection, Optional pTableName As String = "") As DataTable
        Return QueryToDataTable(pCnx, pReqSql, pTableName)
    End Function

    Public Shared Function QueryToDataTable(pReqSql As String, pCnx As OdbcConnection, Optional pTableName As String = "") As DataTable
        Return QueryToDataTable(pCnx, pReqSql, pTableName)
    End Function

    ''' <summary>
    ''' Reads the whole result into a DataTable only to count it, and returns True when at least one
    ''' row came back.
    ''' </summary>
    Public Shared Function Exists(pCnx As SqlConnection, pReqSql As String) As Boolean
        Dim TempDt As DataTable
        Dim sda As SqlDataAdapter

        TempDt = New DataTable
        sda = New SqlDataAdapter(pReqSql, pCnx)
        sda.Fill(TempDt)
        Return TempDt.Rows.Count > 0
    End Function

    Public Shared Function Exists(pCnx As OleDb.OleDbConnection, pReqSql As String) As Boolean
        Dim TempDt As DataTable
        Dim sda As OleDb.OleDbDataAdapter

        TempDt = New DataTable
        sda = New OleDb.OleDbDataAdapter(pReqSql, pCnx)
        sda.Fill(TempDt)
        Return TempDt.Rows.Count > 0
    End Function

    Public Shared Function Exists(pCnx As OdbcConnection, pReqSql As String) As Boolean
        Dim TempDt As DataTable
        Dim sda As OdbcDataAdapter

        TempDt = New DataTable
        sda = New OdbcDataAdapter(pReqSql, pCnx)
        sda.Fill(TempDt)
        Return TempDt.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Returns a table or column name as the catalog stores it, found by a case-insensitive match
    ''' through UCASE. In the column lookup, the table name must match exactly. Single quotes in the
    ''' names are doubled before they go into the literal. The value is read from field 0 of the
    ''' recordset through Objets.GetStr.
    ''' </summary>
    Public Shared Function HANARestoreCase(pADONETcn As OdbcConnection, pTableName As String, Optional pColumnName As String = "") As String
        Dim tbLoc As ADONET_ODBCRecordset

        tbLoc = New ADONET_ODBCRecordset

        If pColumnName = "" Then
            tbLoc.Open("SELECT TABLE_NAME FROM PUBLIC.TABLES WHERE UCASE(TABLE_NAME)=UCASE('" & pTableName.Replace("'", "''") & "')", pADONETcn, Nothing)
        Else 'Colonne
            tbLoc.Open("SELECT COLUMN_NAME FROM PUBLIC.TABLE_COLUMNS WHERE TABLE_NAME='" & pTableName.Replace("'", "''") & "' AND UCASE(COLUMN_NAME)=UCASE('" & pColumnName.Replace("'", "''") & "')", pADONETcn, Nothing)
        End If

        HANARestoreCase = Objets.GetStr(tbLoc(0).Value, False)
        tbLoc.Close()
    End Function

    ''' <summary>
    ''' Probes the table with a WHERE 1=2 query that returns no rows. Any exception gives False, so
    ''' a lost connection or a bad name also reads as "absent". A name not starting with "[" or a
    ''' double quote is bracketed, for example "Clients" becomes "[Clients]".
    ''' </summary>
    Public Shared Function TableExists(ByRef pADONETcn As OdbcConnection, pTable As String) As Boolean
        Dim rs As ADONET_ODBCRecordset
        Try
            'ajout crochets 3/03/2020
            rs = New ADONET_ODBCRecordset
            If Not pTable.StartsWith("[") AndAlso Not pTable.StartsWith(Chr(34)) Then pTable = "[" & pTable & "]"
            rs.Open("SELECT * FROM " & pTable & " WHERE 1=2", pADONETcn, Nothing)
            rs.Close()
            rs = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queries the catalog that matches pServerType: SYS.TABLES for HANADB, information_schema for
    ''' MySQL, and otherwise "&lt;db&gt;"."sys"."tables", which also covers ACCESS. Names go through
    ''' Objets.StrClean first. The result is True when the recordset is not at EOF.
    ''' </summary>
    Public Shared Function TableExists(ByRef pADONETcn As OdbcConnection, pDataBaseName As String, pTableName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        Dim tbLoc As ADONET_ODBCRecordset
        Dim CmdSql As String

        tbLoc = New ADONET_ODBCRecordset
        CmdSql = ""

        Select Case pServerType
            Case en_DataServerTypes.HANADB
                CmdSql = "SELECT 1 FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""TABLE_NAME"" = '" & Objets.StrClean(pTableName, False) & "'"
                tbLoc.Open(CmdSql, pADONETcn, Nothing)
            Case en_DataServerTypes.MySQL
                CmdSql = "SELECT 1 FROM `information_schema`.`TABLES` WHERE TABLE_SCHEMA = '" & Objets.StrClean(pDataBaseName, False) & "' AND TABLE_NAME='" & Objets.StrClean(pTableName, False) & "'"
                tbLoc.Open(CmdSql, pADONETcn, Nothing)
            Case Else
                tbLoc.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""tables"" WHERE ""name"" = '" & Objets.StrClean(pTableName, False) & "'", pADONETcn, Nothing)
        End Select

        TableExists = Not tbLoc.EOF
        tbLoc.Close()
    End Function

    ''' <summary>
    ''' Same pattern as the catalog form of TableExists, using SYS.PROCEDURES,
    ''' information_schema.ROUTINES filtered to PROCEDURE, or "&lt;db&gt;"."sys"."procedures".
    ''' </summary>
    Public Shared Function ProcedureExists(ByRef pADOCn As OdbcConnection, pDataBaseName As String, pProcedureName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        Dim tbLoc As ADONET_ODBCRecordset

        tbLoc = New ADONET_ODBCRecordset

        Select Case pServerType
            Case en_DataServerTypes.HANADB
                tbLoc.Open("SELECT 1 FROM ""SYS"".""PROCEDURES"" WHERE ""SCHEMA_NAME"" = '" & _
                                                         Objets.StrClean(pDataBaseName, False) & _
                                                        "' AND ""PROCEDURE_NAME"" = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn, Nothing)
            Case en_DataServerTypes.MySQL
                tbLoc.Open("SELECT 1 FROM `information_schema`.`ROUTINES` WHERE `ROUTINE_TYPE` = 'PROCEDURE' AND `ROUTINE_SCHEMA` = '" & _
                                                         Objets.StrClean(pDataBaseName, False) & _
                                                        "' AND `SPECIFIC_NAME` = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn, Nothing)
            Case Else
                tbLoc.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & _
                             """.""sys"".""procedures"" WHERE ""name"" = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn, Nothing)
        End Select

        ProcedureExists = Not tbLoc.EOF
        tbLoc.Close()
    End Function


    ''' <summary>
    ''' On SQL Server, sys.objects rows of type FN, IF, TF, FS or FT count as functions: scalar,
    ''' inline and table-valued, in both the T-SQL and CLR forms.
    ''' </summary>
    Public Shared Function FunctionExists(ByRef pADOCn As OdbcConnection, pDataBaseName As String, pFunctionName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        Dim tbLoc As ADONET_ODBCRecordset

        tbLoc = New ADONET_ODBCRecordset

        Select Case pServerType
            Case en_DataServerTypes.HANADB
                tbLoc.Open("SELECT 1 FROM ""SYS"".""FUNCTIONS"" WHERE ""SCHEMA_NAME"" = '" & _
                                                         Objets.StrClean(pDataBaseName, False) & _
                                                        "' AND ""FUNCTION_NAME"" = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn, Nothing)
            Case en_DataServerTypes.MySQL
                tbLoc.Open("SELECT 1 FROM `information_schema`.`ROUTINES` WHERE `ROUTINE_TYPE` = 'FUNCTION' AND `ROUTINE_SCHEMA` = '" & _
                                                         Objets.StrClean(pDataBaseName, False) & _
                                                        "' AND `SPECIFIC_NAME` = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn, Nothing)
            Case Else
                tbLoc.Open("SELECT 1 FROM """ & _
                               Objets.StrClean(pDataBaseName, False) & _
                               """.""sys"".""objects"" WHERE ""type"" IN (N'FN', N'IF', N'TF', N'FS', N'FT') AND ""NAME"" = '" & _
                               Objets.StrClean(pFunctionName, False) & "'", pADOCn, Nothing)
        End Select

        FunctionExists = Not tbLoc.EOF
        tbLoc.Close()
    End Function

    ''' <summary>
    ''' Same pattern for views: SYS.VIEWS, information_schema.VIEWS, or "&lt;db&gt;"."sys"."views".
    ''' </summary>
    Public Shared Function ViewExists(ByRef pADOcn As OdbcConnection, pDataBaseName As String, pViewName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        Dim tbLoc As ADONET_ODBCRecordset

        tbLoc = New ADONET_ODBCRecordset

        Select Case pServerType
            Case en_DataServerTypes.HANADB
                tbLoc.Open("SELECT 1 FROM ""SYS"".""VIEWS"" WHERE ""SCHEMA_NAME"" = '" & _
                                                         Objets.StrClean(pDataBaseName, False) & _
                                                        "' AND ""VIEW_NAME"" = '" & Objets.StrClean(pViewName, False) & "'", pADOcn, Nothing)
            Case en_DataServerTypes.MySQL
                tbLoc.Open("SELECT 1 FROM `information_schema`.`VIEWS` WHERE `TABLE_SCHEMA` = '" & _
                                                         Objets.StrClean(pDataBaseName, False) & _
                                                        "' AND `TABLE_NAME` = '" & Objets.StrClean(pViewName, False) & "'", pADOcn, Nothing)
            Case Else
                tbLoc.Open("SELECT 1 FROM """ & _
                    Objets.StrClean(pDataBaseName, False) & _
                                                    """.""sys"".""views"" WHERE ""name"" = '" & Objets.StrClean(pViewName, False) & "'", pADOcn, Nothing)
        End Select

        ViewExists = Not tbLoc.EOF
        tbLoc.Close()
    End Function

    ''' <summary>
    ''' Copies rows from pNomTable on ADOsource to a destination table on ADOdestination. Unless
    ''' pAppend is set, the destination is first truncated or dropped and then created from the
    ''' source field types. Each source row becomes one literal INSERT. Returns True when every row
    ''' has been sent and awaited, and False when an error is not collected into pColErreurs.
    ''' </summary>
    Public Shared Function CopyTable(ADOsource As OdbcConnection, ADOdestination As OdbcConnection, pNomTable As String,
      Optional NomTableDestination As String = "*",
      Optional ModeCompatibilite As String = "Access",
      Optional ByRef pProgressBar As System.Windows.Forms.ProgressBar = Nothing,
      Optional pFiltre As String = "",
      Optional pAppend As Boolean = False,
      Optional ByRef pColErreurs As Collection = Nothing,
      Optional pDoNotRebuildTable As Boolean = False,
      Optional pDoNotUseBrackets As Boolean = False,
      Optional pForceMonoThread As Boolean = False,
      Optional pSourceBracketOpen As String = "[",
      Optional pSourceBracketClose As String = "]",
      Optional pDestinationBracketOpen As String = "[",
      Optional pDestinationBracketClose As String = "]",
      Optional ByVal pDestinationIsHanaPleaseRestoreCases As Boolean = False) As Boolean

        Dim i As Integer
        Dim NbColonnes As Integer
        Dim CptRetry As Integer
        Dim Ferme As Boolean
        Dim NomChamp, CmdSql, ReqInsert, DefColonnes, TypeChamp As String
        Dim Valeur As Object
        Dim IsAdChar As Boolean

        Dim Where As String

        Dim rs As New ADONET_ODBCRecordset
        Dim sErr As sErreurCopie
        Dim Cmd As StringBuilder
        Dim Nb As Long = 0
        Dim sourceTableActual As String
        Dim Appel As IAsyncResult = Nothing

        CptRetry = 0

        ' Brackets are added unless the name already starts with the opening bracket. A
        ' destination of "*" takes the trimmed source name, so a source of " Clients " gives
        ' "[Clients]" on both sides.
        sourceTableActual = pNomTable.Trim
        If Not pDoNotUseBrackets AndAlso Not sourceTableActual.StartsWith(pSourceBracketOpen) Then sourceTableActual = pSourceBracketOpen & sourceTableActual & pSourceBracketClose

        NomChamp = ""
        Where = ""
        If pFiltre <> "" Then Where = " WHERE " & pFiltre

        If NomTableDestination = "*" Then NomTableDestination = pNomTable.Trim
        If Not pDoNotUseBrackets AndAlso Not NomTableDestination.StartsWith(pDestinationBracketOpen) Then NomTableDestination = pDestinationBracketOpen & NomTableDestination & pDestinationBracketClose

        ' From here on, any error, including one raised by AttendreInsertion for a background
        ' INSERT, jumps to Emergency_Exit.
        On Error GoTo Emergency_Exit

        If Not pProgressBar Is Nothing Then
            ' The count query runs only when a progress bar is given, and its result becomes the
            ' bar's Maximum.
            rs.Open("SELECT count(*) FROM " & sourceTableActual & Where, ADOsource, Nothing)
            Debug.Print(rs(0).Value.ToString & " enregistrements à copier.")
            pProgressBar.Maximum = rs.Fields(0).Value
            rs.Close()
        End If

        rs = New ADONET_ODBCRecordset
        CmdSql = "SELECT * FROM " & sourceTableActual & Where
        rs.Open(CmdSql, ADOsource, Nothing)
        ' NbColonnes is the index of the last field, not the number of fields.
        NbColonnes = rs.Fields.Count - 1

        ' Only the exact text "Access" switches dates to the #MM/dd/yyyy# literal.
        IsAdChar = (ModeCompatibilite = "Access")

        ' With pAppend, the destination is used as it is. Otherwise an existing table is truncated
        ' (pDoNotRebuildTable) or dropped, so the CREATE below runs only when the table was
        ' dropped or never existed.
        If Not pAppend Then
            If pDoNotRebuildTable Then
                If TableExists(ADOdestination, NomTableDestination) Then
                    CmdSql = "TRUNCATE TABLE " & NomTableDestination
                    ADONETTools.SqlExecute(ADOdestination, CmdSql)
                End If
            Else
                If TableExists(ADOdestination, NomTableDestination) Then
                    CmdSql = "DROP TABLE " & NomTableDestination
                    ADONETTools.SqlExecute(ADOdestination, CmdSql)
                End If
            End If

            ' Each column gets the text of rs.Fields(i).Type, taken verbatim, and fields whose
            ' cleaned name is empty are left out. Mid(...,2) removes the leading comma. For
            ' example, Id INTEGER and Nom VARCHAR give "CREATE TABLE [T] ( [Id] INTEGER, [Nom]
            ' VARCHAR)".
            If Not TableExists(ADOdestination, NomTableDestination) Then
                CmdSql = "CREATE TABLE " & NomTableDestination & " ("
                DefColonnes = ""
                For i = 0 To NbColonnes
                    NomChamp = Objets.CleanNomChamp(rs.Fields(i).Name)
                    If NomChamp.Length > 0 Then
                        If Not pDoNotUseBrackets Then
                            DefColonnes = DefColonnes & ", " & pDestinationBracketOpen & NomChamp.Trim & pDestinationBracketClose
                        Else
                            DefColonnes = DefColonnes & ", " & NomChamp.Trim & " "
                        End If

                        DefColonnes = DefColonnes & " " & rs.Fields(i).Type
                    End If
                Next i
                CmdSql = CmdSql & Mid(DefColonnes, 2) & ")"
                ADONETTools.SqlExecute(ADOdestination, CmdSql)
            End If
        End If

        ' Ferme turns True after the first row. The column list in CmdSql is built once and then
        ' reused for every later INSERT.
        Ferme = False

        If Not pProgressBar Is Nothing Then pProgressBar.Value = 0

        Cmd = New StringBuilder

        While Not rs.EOF
            If Not Ferme Then CmdSql = "INSERT INTO " & NomTableDestination & " ("
            Cmd.Remove(0, Cmd.Length)
            Cmd.Append(") VALUES (")
            For i = 0 To NbColonnes
                ' BINARY and VARBINARY columns are left out of the INSERT, though CREATE TABLE
                ' above still defines them.
                If rs.Fields(i).Type <> "BINARY" And rs.Fields(i).Type <> "VARBINARY" Then
                    NomChamp = Objets.CleanNomChamp(rs.Fields(i).Name)
                    Valeur = rs.Fields(i).Value
                    If NomChamp.Length > 0 Then
                        If Not Ferme Then
                            ' Done once per column, on the first row only, because it sits inside
                            ' If Not Ferme. Each call is a catalog query against the destination.
                            If pDestinationIsHanaPleaseRestoreCases Then NomChamp = HANARestoreCase(ADOdestination, NomTableDestination.Replace(Chr(34), ""), NomChamp)
                            If Not pDoNotUseBrackets Then
                                CmdSql = CmdSql & " " & pDestinationBracketOpen & NomChamp.Trim & pDestinationBracketClose & ", "
                            Else
                                CmdSql = CmdSql & NomChamp.Trim & ", "
                            End If
                        End If
                        TypeChamp = rs.Fields(i).Type
                        ' CHAR types become quoted text with doubled quotes, and DBNull becomes ''
                        ' rather than NULL. DATE types become NULL or a date literal. Every other
                        ' type goes through Str, which always uses "." and puts a leading space
                        ' before positive numbers, so 3.5 becomes " 3.5"; DBNull becomes 0.
                        If TypeChamp.Contains("CHAR") Then
                            If IsDBNull(Valeur) Then
                                Cmd.Append("'',")
                            Else
                                Cmd.Append("'")
                                Cmd.Append(Objets.GetStr(Valeur, False).Replace("'", "''"))
                                Cmd.Append("',")
                            End If
                        ElseIf TypeChamp.Contains("DATE") Then
                            If IsDBNull(Valeur) Then
                                Cmd.Append("NULL,")
                            Else
                                ' The time part is dropped in both formats. 5 March 2021 becomes
                                ' #03/05/2021# in Access mode and '05/03/2021' otherwise.
                                If IsAdChar Then
                                    Cmd.Append("#")
                                    Cmd.Append(Format(Valeur, "MM/dd/yyyy"))
                                    Cmd.Append("#,")
                                Else
                                    Cmd.Append("'")
                                    Cmd.Append(Format(Valeur, "dd/MM/yyyy"))
                                    Cmd.Append("',")
                                End If
                            End If
                        Else
                            If IsDBNull(Valeur) Then
                                Cmd.Append("0,")
                            Else
                                Cmd.Append(Str(Valeur))
                                Cmd.Append(",")
                            End If
                        End If
                    End If
                End If
            Next i
            ' Removes the trailing ", " of the column list, so "INSERT INTO [T] ( [Id], [Nom], "
            ' becomes "INSERT INTO [T] ( [Id], [Nom]".
            If Not Ferme Then CmdSql = Left(CmdSql, Len(CmdSql) - 2)
            Ferme = True

            ' The background INSERT of the previous row is awaited here, while ReqInsert still holds
            ' it, so its failure goes through the handler below like a synchronous one.
            AttendreInsertion(ADOdestination, Appel)

            ' Drops the last comma of the values. For example, ") VALUES ( 1,'A'," gives "INSERT
            ' INTO [T] ( [Id], [Nom]) VALUES ( 1,'A')".
            ReqInsert = CmdSql & Cmd.ToString(0, Cmd.Length - 1) & ")"

            If pForceMonoThread Then
                ADONETTools.SqlExecute(ADOdestination, ReqInsert)
            Else
                ' The statement runs on the thread pool while the next row is built, and is awaited
                ' before the next INSERT or the end of the copy, so rows arrive in read order.
                Appel = Background_Execute.BeginInvoke(ADOdestination, ReqInsert, Nothing, Nothing)
            End If

            ' Nb counts INSERTs issued, including the one still running in the background.
            Nb = Nb + 1

            If Not pProgressBar Is Nothing Then pProgressBar.Value = pProgressBar.Value + 1
            ' Lets the window repaint the progress bar and handle messages between rows.
            System.Windows.Forms.Application.DoEvents()

            rs.MoveNext()
        End While
        ' Awaits the last background INSERT, so its failure still reaches Emergency_Exit before
        ' CopyTable returns True.
        AttendreInsertion(ADOdestination, Appel)

        rs.Close()

        Debug.Print(Nb.ToString & " enregistrements copiés.")
        CopyTable = True
        Exit Function

Emergency_Exit:
        ' If the error comes before the first INSERT is built, ReqInsert holds no statement yet.
        Debug.Print("CopyTable Error : Err#" & Err.Number.ToString & " (" & Err.Description & ")")
        Debug.Print(ReqInsert)

        ' For this error number, Resume runs the failing statement again. CptRetry is never reset,
        ' so the whole copy allows two retries: the third occurrence gives a count of 3 and falls
        ' through.
        If Err.Number = -2147467259 Then
            CptRetry += 1
            If CptRetry < 3 Then
                Resume
            End If
            Debug.Print("3 Retry failed. Abort.")
        End If

        LastErrorNum = Err.Number
        LastErrorString = Err.Description
        LastErrorSource = Err.Source

        ' With a collection supplied, and for any error number except -2147217865, the error is
        ' stored and Resume Next carries on with the next statement. Otherwise the copy stops and
        ' returns False.
        If Not pColErreurs Is Nothing AndAlso LastErrorNum <> -2147217865 Then
            sErr = New sErreurCopie
            sErr.ErrNumber = Err.Number
            sErr.ErrDescription = Err.Description
            sErr.ErrSource = Err.Source
            sErr.Requete = ReqInsert
            pColErreurs.Add(sErr)
            Resume Next
        End If
        CopyTable = False
    End Function

    ''' <summary>
    ''' Waits for the INSERT that CopyTable queued to Background_Execute, if any, and throws when
    ''' it failed.
    ''' </summary>
    Private Shared Sub AttendreInsertion(ByRef pADONETdestination As OdbcConnection, ByRef pAppel As IAsyncResult)
        If pAppel Is Nothing Then Exit Sub
        ' EndInvoke blocks until the queued Proc_Background_Execute has finished. That procedure
        ' catches its own exceptions, so the failure has to be read from the shared flag below.
        Background_Execute.EndInvoke(pADONETdestination, pAppel)
        pAppel = Nothing
        ' Background_Execute_Return is shared by all callers, so it reflects the background
        ' statement that ran last.
        If Background_Execute_Return = enBackground_Execute_Return.Failed Then Throw New Exception(LastErrorString)
    End Sub
    ''' <summary>
    ''' Set to Running, Ok or Failed by Proc_Background_Execute.
    ''' </summary>
    Public Shared Background_Execute_Return As enBackground_Execute_Return
    Public Enum enBackground_Execute_Return
        Running = 0
        Ok = 1
        Failed = 2
    End Enum
    ''' <summary>
    ''' Makes background statements run one at a time across all callers of the delegate.
    ''' </summary>
    Public Shared Background_Execute_Lock As New Object
    Public Delegate Sub Delegate_Background_Execute(ByRef ADONETdestination As OdbcConnection, ReqSql As String)
    ''' <summary>
    ''' CopyTable calls BeginInvoke on this delegate, which queues Proc_Background_Execute to the
    ''' thread pool and returns an IAsyncResult that AttendreInsertion later passes to EndInvoke.
    ''' </summary>
    Public Shared Background_Execute As New Delegate_Background_Execute(AddressOf Proc_Background_Execute)
    ''' <summary>
    ''' Clears LastErrorString, marks Running, runs the statement, and then records Ok or Failed,
    ''' storing the message and stack trace on failure. No exception leaves the procedure.
    ''' </summary>
    Private Shared Sub Proc_Background_Execute(ByRef ADONETdestination As OdbcConnection, ReqSql As String)
        SyncLock Background_Execute_Lock
            LastErrorString = ""
            Background_Execute_Return = enBackground_Execute_Return.Running
            Try
                SqlExecute(ADONETdestination, ReqSql)
                Background_Execute_Return = enBackground_Execute_Return.Ok
            Catch ex As Exception
                Background_Execute_Return = enBackground_Execute_Return.Failed
                LastErrorString = ex.Message
                LastErrorSource = ex.StackTrace
                Debug.Print("FATAL ERROR : Exception : " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' DataTable.Load reads pTb.DataReader forward, so the recordset cannot be read again
    ''' afterwards.
    ''' </summary>
    Public Shared Function RecordSetToDataTable(pTb As ADONET_ODBCRecordset, Optional pTableName As String = "") As DataTable
        RecordSetToDataTable = New DataTable
        If pTableName <> "" Then RecordSetToDataTable.TableName = pTableName
        RecordSetToDataTable.Load(pTb.DataReader)
    End Function

    ''' <summary>
    ''' Classe iImplémentant un ensemble de commandes préparées, facilitant leur réutilisation
    ''' </summary>
    Public Class Statement

        ''' <summary>
        ''' Named commands shared by the whole process. Keys use the default comparer, so names are
        ''' case-sensitive.
        ''' </summary>
        Private Shared _PreparedStatement As New Dictionary(Of String, Statement)
        ''' <summary>
        ''' Returns Nothing for an unknown name instead of throwing.
        ''' </summary>
        Public Shared ReadOnly Property PreparedStatement(pStatementName As String) As Statement
            Get
                If _PreparedStatement.ContainsKey(pStatementName) Then Return _PreparedStatement.Item(pStatementName) Else Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Removing a name that is not registered does nothing.
        ''' </summary>
        Public Shared Sub remove(pStatementName As String)
            If Exists(pStatementName) = True Then _PreparedStatement.Remove(pStatementName)
        End Sub

        Public Shared Function Exists(pStatementName As String) As Boolean
            Return _PreparedStatement.ContainsKey(pStatementName)
        End Function

        Private _Command As OdbcCommand
        Public ReadOnly Property Command As OdbcCommand
            Get
                Return Me._Command
            End Get
        End Property

        ''' <summary>
        ''' Parameter names copied from pParams at Add. PrepareImediate uses them as keys into
        ''' _Command.Parameters.
        ''' </summary>
        Private params As New Collection
        Private _PrepareComplete As Boolean = False
        Public ReadOnly Property PrepareComplete As Boolean
            Get
                Return _PrepareComplete
            End Get
        End Property
        Public lastErrorString As String

        ''' <summary>
        ''' Private, so instances come only from Add, which always registers them.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Registers a command under a new name, and a name already present throws. Text,
        ''' connection and timeout (60 seconds by default) are set here. The parameters themselves
        ''' are created by SetParams.
        ''' </summary>
        Public Shared Function Add(pStatementName As String, pReqSQL As String, ByRef pADONETCN As OdbcConnection, Optional pParams As Collection = Nothing, Optional ptimeOut As Integer = 60) As Statement
            Dim newStmt As Statement
            If _PreparedStatement.ContainsKey(pStatementName) Then Throw (New Exception("Statement already exists : " & pStatementName))

            newStmt = New Statement()
            newStmt._Command = New OdbcCommand
            newStmt._Command.CommandText = pReqSQL
            newStmt._Command.Connection = pADONETCN
            newStmt._Command.CommandTimeout = ptimeOut
            If Not pParams Is Nothing Then
                Objets.CopyCol(pParams, newStmt.params)
            End If

            _PreparedStatement.Add(pStatementName, newStmt)
            Return newStmt
        End Function

        Public Sub Prepare()
            Dim prepareThread As Thread

            ' Starts PrepareImediate on a background thread and returns at once. Its Boolean is
            ' discarded, so callers must check PrepareComplete or lastErrorString.
            prepareThread = New Thread(New ThreadStart(Sub() PrepareImediate()))
            prepareThread.IsBackground = True
            prepareThread.Start()
        End Sub

        Public Function PrepareImediate() As Boolean
            Try
                ' Every name in params must already exist as a parameter, created through
                ' SetParams; otherwise Item throws, PrepareImediate returns False and the message
                ' and stack trace are kept. Values are reset to DBNull before Prepare.
                For Each P In params
                    _Command.Parameters.Item(P).Value = DBNull.Value
                Next
                _Command.Prepare()
                _PrepareComplete = True
                Return True
            Catch ex As Exception
                lastErrorString = ex.Message & vbCrLf & ex.StackTrace
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The parameter is created on the first call for a name and keeps the type chosen then;
        ''' every call sets the value. Without a forced type, String gives NVarChar of
        ''' pForceParamSize, Date gives DateTime, and anything else gives Double. For example, 12
        ''' becomes Double and "abc" becomes NVarChar(255). ODBC binds parameters to "?"
        ''' placeholders by position, so the order of the first calls must follow the SQL.
        ''' </summary>
        Public Sub SetParams(pParamName As String, pParamValue As Object, Optional pForceParamType As OdbcType = Nothing, Optional pForceParamSize As Integer = 255)
            If Not _Command.Parameters.Contains(pParamName) Then
                If pForceParamType = Nothing Then
                    If TypeOf pParamValue Is Date Then
                        _Command.Parameters.Add(pParamName, OdbcType.DateTime)
                    ElseIf TypeOf pParamValue Is String Then
                        _Command.Parameters.Add(pParamName, OdbcType.NVarChar, pForceParamSize)
                    Else
                        _Command.Parameters.Add(pParamName, OdbcType.Double)
                    End If
                Else
                    _Command.Parameters.Add(pParamName, pForceParamType, pForceParamSize)
                End If
            End If
            ' Nothing, and the unset Date (Date.MinValue), are sent as DBNull; 0 and an empty string
            ' are sent as they are.
            If pParamValue Is Nothing OrElse (TypeOf pParamValue Is Date AndAlso pParamValue = Nothing) Then
                _Command.Parameters.Item(pParamName).Value = DBNull.Value
            Else
                _Command.Parameters.Item(pParamName).Value = pParamValue
            End If
        End Sub

        ''' <summary>
        ''' Opens a new ADONET_ODBCRecordset on the command with its current parameter values.
        ''' Closing it is left to the caller.
        ''' </summary>
        Public Function ExecuteQuery() As ADONET_ODBCRecordset
            Dim adofake As New ADONET_ODBCRecordset

            adofake.Open(_Command)
            Return adofake
        End Function

        ''' <summary>
        ''' Runs the command through a data adapter with its current parameter values and loads all
        ''' rows. The table is named only when a name is given.
        ''' </summary>
        Public Function QueryToDataTable(Optional pDataTableName As String = "") As DataTable
            Dim rtrnDt As New DataTable
            If pDataTableName <> "" Then rtrnDt.TableName = pDataTableName
            Dim sda As New OdbcDataAdapter(_Command)
            sda.Fill(rtrnDt)
            Return rtrnDt
        End Function

        ''' <summary>
        ''' Exceptions propagate to the caller, and the affected-row count is discarded.
        ''' </summary>
        Public Sub ExecuteNonQuery()
            _Command.ExecuteNonQuery()
        End Sub

    End Class

End Class
