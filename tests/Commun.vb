''' <summary>
''' Connexions aux bases de test (stubs/setup.sh) et petits outils des tests.
''' </summary>
Public Module Commun

    Public Const CnxPostgreSQL As String = "DRIVER={PostgreSQL Unicode};SERVER=localhost;DATABASE=obsatix;UID=obsatix;PWD=obsatix"
    Public Const CnxMariaDB As String = "DRIVER={MariaDB Unicode};SERVER=localhost;DATABASE=obsatix;UID=obsatix;PWD=obsatix"

    Public Function OuvrirPostgreSQL() As OdbcConnection
        Return ObsaTix.ADONETTools.CreateADONETCnx(GetType(OdbcConnection), CnxPostgreSQL)
    End Function

    Public Function OuvrirMariaDB() As OdbcConnection
        Return ObsaTix.ADONETTools.CreateADONETCnx(GetType(OdbcConnection), CnxMariaDB)
    End Function

    ''' <summary>
    ''' Exécute des instructions SQL, chacune sur sa ligne.
    ''' </summary>
    Public Sub Executer(pCnx As OdbcConnection, ParamArray pReqs As String())
        For Each Req In pReqs
            Using Cmd As New OdbcCommand(Req, pCnx)
                Cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Public Function Lire(pCnx As OdbcConnection, pReqSql As String) As DataTable
        Dim dt As New DataTable
        Call New OdbcDataAdapter(pReqSql, pCnx).Fill(dt)
        Return dt
    End Function

    Public Function Controle(Of T As Control)(pForm As Form, pNom As String) As T
        Return CType(pForm.Controls.Find(pNom, True)(0), T)
    End Function

    ''' <summary>
    ''' Lance pAction ; une boîte de message ouverte pendant ce temps est fermée, et son titre rendu
    ''' ("" si aucune ne s'est ouverte).
    ''' </summary>
    Public Function FermerMessages(pAction As Action) As String
        Dim Titre As String = ""
        Dim Minuterie As New Timer With {.Interval = 200}
        AddHandler Minuterie.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                           If f.GetType.Name.Contains("MessageBox") Then
                                               Titre = f.Text
                                               f.Close()
                                           End If
                                       Next
                                   End Sub
        Minuterie.Start()
        pAction()
        Minuterie.Dispose()
        Return Titre
    End Function

End Module
