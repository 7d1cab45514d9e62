''' <summary>
''' Fonctions d'accès aux connexions ADO, pendant d'ADONETTools.
''' </summary>
Public Class ADOTools

    ''' <summary>
    ''' Les colonnes et les lignes d'une requête lue par un recordset ADO, comme
    ''' ADONETTools.QueryToDataTable le fait pour ADO.NET.
    ''' </summary>
    Public Shared Function QueryToDataTable(pReqSql As String, pCnx As ADODB.Connection, Optional pTableName As String = "") As DataTable
        Dim rs As New ADODB.Recordset
        Dim dt As DataTable
        Dim Ligne As DataRow
        If pTableName <> "" Then dt = New DataTable(pTableName) Else dt = New DataTable()
        rs.Open(pReqSql, pCnx)
        For i As Integer = 0 To rs.Fields.Count - 1
            dt.Columns.Add(rs.Fields(i).Name, GetType(Object))
        Next
        While Not rs.EOF
            Ligne = dt.NewRow
            For i As Integer = 0 To rs.Fields.Count - 1
                Ligne(i) = rs.Fields(i).Value
            Next
            dt.Rows.Add(Ligne)
            rs.MoveNext()
        End While
        rs.Close()
        Return dt
    End Function

End Class
