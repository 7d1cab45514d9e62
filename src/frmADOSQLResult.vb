''' <summary>
''' Displays the result of one SQL query in a grid. The constructor stores the ADODB connection, the
''' query text, the caption and the resize choice, and the Load handler runs the query through
''' ADOTools.QueryToDataTable and binds the returned DataTable to the grid. Window size, position
''' and grid column widths are restored on load and saved on closing through Objets.
''' </summary>
Public Class frmADOSQLResult
    Public frmParent As Form

    Private ADOcn As ADODB.Connection

    Private HeaderText As String
    Private SQLRequest As String

    Private AutoResize As Boolean
    Private Sub frmADOSQLResult_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Objets.WinFormSaveSizePos(Me, "", False)
        Objets.DGVSaveColsSize(Me, dgvSQLResult, "", False)
    End Sub

    Private Sub frmADOSQLResult_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Try
            Objets.WinFormLoadSizePos(Me, "", False)

            If Me.HeaderText <> "" Then Me.Text = Me.HeaderText

            ' The query runs at load time, not in the constructor; any error goes to a message box
            ' with its stack trace and leaves the grid unbound.
            Dim DT As DataTable = ADOTools.QueryToDataTable(Me.SQLRequest, Me.ADOcn, "")

            Me.dgvSQLResult.DataSource = DT

            If Me.AutoResize Then
                Me.dgvSQLResult.AutoResizeColumns()
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
        End Try


    End Sub

    Public Sub New(ByVal pADOcn As ADODB.Connection, ByVal pSQLRequest As String, Optional ByVal pHeaderText As String = "Résultat de requête", Optional ByVal pAutoResize As Boolean = False, Optional ByVal pFrmParent As Form = Nothing)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.ADOcn = pADOcn
        Me.frmParent = pFrmParent
        ' With no parent form, this shows as a standalone window rather than an MDI child.
        If Me.frmParent IsNot Nothing Then
            Me.MdiParent = Me.frmParent
        End If

        Me.HeaderText = pHeaderText
        Me.SQLRequest = pSQLRequest

        Me.AutoResize = pAutoResize
    End Sub

    Private Sub bFermer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bFermer.Click
        Me.Close()
    End Sub
End Class
