Imports System.Data.Odbc

''' <summary>
''' Recordset à la manière d'ADO au-dessus d'ODBC (ADO.NET). Les lignes sont lues à l'ouverture ;
''' le recordset se place sur la première, MoveNext avance, et EOF devient vrai après la dernière.
''' </summary>
Public Class ADONET_ODBCRecordset

    Private _Table As DataTable
    Private _Position As Integer
    Private _Fields As List(Of Field)

    ''' <summary>
    ''' Les champs de la ligne courante, dans l'ordre de la requête.
    ''' </summary>
    Public ReadOnly Property Fields As List(Of Field)
        Get
            Return _Fields
        End Get
    End Property

    Default Public ReadOnly Property Item(pIndex As Integer) As Field
        Get
            Return _Fields(pIndex)
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return _Position >= _Table.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Un lecteur de toutes les lignes, depuis la première, quelle que soit la ligne courante.
    ''' </summary>
    Public ReadOnly Property DataReader As IDataReader
        Get
            Return _Table.CreateDataReader()
        End Get
    End Property

    Public Sub Open(pReqSql As String, pADONETcn As OdbcConnection, pTransaction As OdbcTransaction)
        Open(New OdbcCommand(pReqSql, pADONETcn, pTransaction))
    End Sub

    Public Sub Open(pCommand As OdbcCommand)
        Dim TypeChamp As String
        _Fields = New List(Of Field)
        _Table = New DataTable
        Using reader As OdbcDataReader = pCommand.ExecuteReader()
            Dim Schema As DataTable = reader.GetSchemaTable()
            For i As Integer = 0 To reader.FieldCount - 1
                ' Le type sert tel quel dans CREATE TABLE : les types caractère portent leur longueur.
                TypeChamp = reader.GetDataTypeName(i).ToUpper
                If TypeChamp.Contains("CHAR") Then TypeChamp &= "(" & Schema.Rows(i)("ColumnSize").ToString & ")"
                _Fields.Add(New Field(Me, i, reader.GetName(i), TypeChamp))
            Next
            _Table.Load(reader)
        End Using
        _Position = 0
    End Sub

    Public Sub MoveNext()
        _Position += 1
    End Sub

    Public Sub Close()
        _Table = Nothing
    End Sub

    Public Class Field
        Private _Recordset As ADONET_ODBCRecordset
        Private _Index As Integer
        Public ReadOnly Name As String
        Public ReadOnly Type As String

        Friend Sub New(pRecordset As ADONET_ODBCRecordset, pIndex As Integer, pName As String, pType As String)
            _Recordset = pRecordset
            _Index = pIndex
            Name = pName
            Type = pType
        End Sub

        Public ReadOnly Property Value As Object
            Get
                Return _Recordset._Table.Rows(_Recordset._Position)(_Index)
            End Get
        End Property
    End Class

End Class
