''' <summary>
''' Exemple : Programme "chaîne de connexion ODBC" "requête". Affiche les lignes de la requête, puis
''' le dialogue de planification, et écrit la planification choisie.
''' </summary>
Module Programme

    Sub Main(args As String())
        Dim Cnx As New ADODB.Connection
        Cnx.Open(args(0))
        Application.Run(New frmADOSQLResult(Cnx, args(1), pAutoResize:=True))
        Dim Dialogue As New frmPlanifParams
        If Dialogue.ShowDialog() = DialogResult.OK Then Console.WriteLine(Dialogue.Prop.ToString)
        Cnx.Close()
    End Sub

End Module
