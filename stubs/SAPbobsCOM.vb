' Stand-in for the SAP Business One DI API (SAPbobsCOM): the company database is a SQLite file,
' reached through Mono.Data.Sqlite. Recordset runs SQL as it is written; the metadata objects create
' their table, column or user-defined object record in that file.
Imports Mono.Data.Sqlite

Namespace Global.SAPbobsCOM
    Public Enum BoObjectTypes
        oUserFields = 152
        oUserTables = 153
        oUserObjectsMD = 206
        BoRecordset = 300
    End Enum
    Public Enum BoFieldTypes
        db_Alpha = 0
        db_Float = 4
    End Enum
    Public Enum BoFldSubTypes
        st_None = 0
        st_Rate = 82
        st_Sum = 83
    End Enum
    Public Enum BoUTBTableType
        bott_MasterData = 1
    End Enum
    Public Enum BoUDOObjType
        boud_MasterData = 1
    End Enum

    Public Class Company
        Public CompanyDB As String
        Private Connection As SqliteConnection

        Public ReadOnly Property Connected As Boolean
            Get
                Return Connection IsNot Nothing
            End Get
        End Property

        Public Function Connect() As Integer
            Connection = New SqliteConnection("Data Source=" & CompanyDB)
            Connection.Open()
            Return 0
        End Function

        Public Sub Disconnect()
            Connection.Close()
            Connection = Nothing
        End Sub

        Public Function GetBusinessObject(ObjectType As BoObjectTypes) As Object
            Select Case ObjectType
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD With {.Company = Me}
                Case BoObjectTypes.oUserTables : Return New UserTablesMD With {.Company = Me}
                Case BoObjectTypes.oUserObjectsMD : Return New UserObjectsMD With {.Company = Me}
                Case Else : Return New Recordset With {.Company = Me}
            End Select
        End Function

        ' Runs SQL with Values as its parameters @p0, @p1 ..., and gives back the rows of its first
        ' result.
        Friend Function Run(Sql As String, ParamArray Values() As Object) As System.Data.DataTable
            Using command As New SqliteCommand(Sql, Connection), adapter As New SqliteDataAdapter(command)
                For i As Integer = 0 To Values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Dim result As New System.Data.DataSet
                adapter.Fill(result)
                Return If(result.Tables.Count > 0, result.Tables(0), New System.Data.DataTable)
            End Using
        End Function

        ' Like Run, for the metadata objects' Add: 0 when it worked, -1 when not.
        Friend Function Execute(Sql As String, ParamArray Values() As Object) As Integer
            Try
                Run(Sql, Values)
                Return 0
            Catch ex As SqliteException
                Return -1
            End Try
        End Function
    End Class

    Public Class Recordset
        Friend Company As Company
        Private Table As New System.Data.DataTable
        Private Position As Integer
        Public ReadOnly Fields As New Fields With {.Recordset = Me}

        Public Sub DoQuery(QueryStr As String)
            Table = Company.Run(QueryStr)
            Position = 0
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Table.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            Position += 1
        End Sub

        ' The current record's value; Nothing past the last record or for a null.
        Friend Function Value(Index As Object) As Object
            If Position >= RecordCount Then Return Nothing
            Dim v As Object = Table.Rows(Position)(Index)
            Return If(IsDBNull(v), Nothing, v)
        End Function
    End Class

    Public Class Fields
        Friend Recordset As Recordset
        Public Function Item(Index As Object) As Field
            Return New Field With {.Value = Recordset.Value(Index)}
        End Function
    End Class

    Public Class Field
        Public Value As Object
    End Class

    ' A user table "@TableName", with the Code and Name columns that every user table has.
    Public Class UserTablesMD
        Friend Company As Company
        Public TableName, TableDescription As String
        Public TableType As BoUTBTableType

        Public Function GetByKey(TableName As String) As Boolean
            Return Company.Run("select name from sqlite_master where name = @p0", "@" & TableName).Rows.Count > 0
        End Function

        Public Function Add() As Integer
            Return Company.Execute("create table ""@" & TableName & """ (""Code"" TEXT PRIMARY KEY, ""Name"" TEXT)")
        End Function
    End Class

    ' A user field U_Name on a table; a float column holds doubles, any other text.
    Public Class UserFieldsMD
        Friend Company As Company
        Public TableName, Name, Description As String
        Public Type As BoFieldTypes
        Public SubType As BoFldSubTypes
        Public EditSize As Integer

        Public Function Add() As Integer
            Return Company.Execute("alter table """ & TableName & """ add column ""U_" & Name & """ " & If(Type = BoFieldTypes.db_Float, "FLOAT", "TEXT"))
        End Function
    End Class

    ' A user-defined object, recorded in the table OUDO.
    Public Class UserObjectsMD
        Friend Company As Company
        Private Const Table As String = "create table if not exists OUDO (Code TEXT PRIMARY KEY, Name TEXT, TableName TEXT);"
        Public Code, Name, TableName As String
        Public ObjectType As BoUDOObjType

        Public Function GetByKey(Code As String) As Boolean
            Return Company.Run(Table & "select Code from OUDO where Code = @p0", Code).Rows.Count > 0
        End Function

        Public Function Add() As Integer
            Return Company.Execute(Table & "insert into OUDO values (@p0, @p1, @p2)", Code, Name, TableName)
        End Function
    End Class
End Namespace
