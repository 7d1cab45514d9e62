' STAND-IN: remplace la bibliothèque COM ADO (ADODB), absente de ces machines. Seuls les membres
' qu'appellent src/ et example/ sont là ; le travail est confié à System.Data.Odbc, et
' Connection.Open prend une chaîne de connexion ODBC.

Public Class Connection
    Friend OdbcCn As OdbcConnection

    Public Sub Open(ConnectionString As String)
        OdbcCn = New OdbcConnection(ConnectionString)
        OdbcCn.Open()
    End Sub

    Public Sub Close()
        OdbcCn.Close()
    End Sub
End Class

''' <summary>
''' Recordset en avant seulement : Open se place sur la première ligne, MoveNext avance, EOF suit
''' la dernière.
''' </summary>
Public Class Recordset
    Private Reader As OdbcDataReader
    Private _EOF As Boolean = True
    Public ReadOnly Fields As New List(Of Field)

    Public ReadOnly Property EOF As Boolean
        Get
            Return _EOF
        End Get
    End Property

    Public Sub Open(Source As String, ActiveConnection As Connection)
        Reader = New OdbcCommand(Source, ActiveConnection.OdbcCn).ExecuteReader()
        For i As Integer = 0 To Reader.FieldCount - 1
            Fields.Add(New Field(Reader, i))
        Next
        MoveNext()
    End Sub

    Public Sub MoveNext()
        _EOF = Not Reader.Read()
    End Sub

    Public Sub Close()
        Reader.Close()
    End Sub
End Class

Public Class Field
    Private Reader As OdbcDataReader
    Private Index As Integer

    Friend Sub New(pReader As OdbcDataReader, pIndex As Integer)
        Reader = pReader
        Index = pIndex
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Reader.GetName(Index)
        End Get
    End Property

    Public ReadOnly Property Value As Object
        Get
            Return Reader.GetValue(Index)
        End Get
    End Property
End Class
