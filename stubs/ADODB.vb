' Stand-in for ADO (ADODB), the COM data library that reached SQL Server: only the members
' GaldaLio calls, over MySqlConnector and MariaDB in its SQL Server dialect (sql_mode MSSQL).
Imports MySqlConnector

Namespace ADODB

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Private cnn As MySqlConnection
        Private trn As MySqlTransaction

        Public Property CommandTimeout As Integer = 30

        Public ReadOnly Property State As ObjectStateEnum
            Get
                If cnn IsNot Nothing AndAlso cnn.State = ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
                Return ObjectStateEnum.adStateClosed
            End Get
        End Property

        ' Takes the SQLOLEDB string: Data Source, Initial Catalog, UID and PWD
        Public Sub Open(ByVal ConnectionString As String)
            Dim given As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim target As New MySqlConnectionStringBuilder With {.Server = given("Data Source"),
                .Database = given("Initial Catalog"), .UserID = given("UID"), .Password = given("PWD")}
            cnn = New MySqlConnection(target.ConnectionString)
            cnn.Open()
            Execute("SET SESSION sql_mode = 'MSSQL,NO_BACKSLASH_ESCAPES'")
        End Sub

        ''' <summary>
        ''' Options is ignored here, while in ADO it tells how to read CommandText; this stub always
        ''' runs CommandText as SQL text.
        ''' </summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Integer = 0,
                                Optional ByVal Options As Integer = -1) As Recordset
            Return Run(CommandText, Nothing, RecordsAffected)
        End Function

        ' Reads a result's rows at once, so that several recordsets stay open on one connection
        Friend Function Run(ByVal CommandText As String, ByVal Parameters As Object(), ByRef RecordsAffected As Integer) As Recordset
            Dim rst As New Recordset
            Using cmd As New MySqlCommand(CommandText, cnn, trn)
                cmd.CommandTimeout = CommandTimeout
                If Parameters IsNot Nothing Then
                    For Each value In Parameters
                        cmd.Parameters.Add(New MySqlParameter With {.Value = value})
                    Next
                End If
                Using rdr = cmd.ExecuteReader()
                    If rdr.FieldCount > 0 Then rst.Load(rdr)
                    rdr.Close()
                    RecordsAffected = rdr.RecordsAffected
                End Using
            End Using
            Return rst
        End Function

        Public Sub BeginTrans()
            trn = cnn.BeginTransaction()
        End Sub

        Public Sub CommitTrans()
            trn.Commit()
            trn = Nothing
        End Sub

        Public Sub RollbackTrans()
            trn.Rollback()
            trn = Nothing
        End Sub

        Public Sub Close()
            trn = Nothing
            cnn.Close()
        End Sub
    End Class

    ' A parameterised statement: "?" in CommandText takes the Parameters in order
    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String

        ''' <summary>
        ''' Options is ignored here as in Connection.Execute, whereas ADO would use it.
        ''' </summary>
        Public Function Execute(Optional ByRef RecordsAffected As Integer = 0, Optional ByVal Parameters As Object() = Nothing,
                                Optional ByVal Options As Integer = -1) As Recordset
            Return ActiveConnection.Run(CommandText, Parameters, RecordsAffected)
        End Function
    End Class

    Public Class Recordset
        Friend ReadOnly Names As New List(Of String)
        Private ReadOnly rows As New List(Of Object())
        Private row As Integer

        Public ReadOnly Property State As ObjectStateEnum
        Public ReadOnly Property Fields As New Fields(Me)

        Public ReadOnly Property EOF As Boolean
            Get
                Return row >= rows.Count
            End Get
        End Property

        Friend Sub Load(ByVal rdr As MySqlDataReader)
            For col = 0 To rdr.FieldCount - 1
                Names.Add(rdr.GetName(col))
            Next
            Do While rdr.Read()
                Dim values(rdr.FieldCount - 1) As Object
                rdr.GetValues(values)
                rows.Add(values)
            Loop
            _State = ObjectStateEnum.adStateOpen
        End Sub

        Friend ReadOnly Property Value(ByVal col As Integer) As Object
            Get
                Return rows(row)(col)
            End Get
        End Property

        ''' <summary>
        ''' This moves past the last row without complaint, unlike ADO, which raises an error when
        ''' MoveNext is called at EOF.
        ''' </summary>
        Public Sub MoveNext()
            row += 1
        End Sub

        ''' <summary>
        ''' This only marks the recordset closed and its rows stay readable, whereas ADO raises an
        ''' error on field access after Close.
        ''' </summary>
        Public Sub Close()
            _State = ObjectStateEnum.adStateClosed
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly rst As Recordset

        Friend Sub New(ByVal owner As Recordset)
            rst = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return rst.Names.Count
            End Get
        End Property

        ' By position or by name, the name in any case
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    Dim strName As String = Index
                    Index = rst.Names.FindIndex(Function(n) String.Equals(n, strName, StringComparison.OrdinalIgnoreCase))
                    If Index < 0 Then Throw New IndexOutOfRangeException("No field named " & strName)
                End If
                Return New Field(rst, CInt(Index))
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly rst As Recordset
        Private ReadOnly col As Integer

        Friend Sub New(ByVal owner As Recordset, ByVal index As Integer)
            rst = owner
            col = index
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return rst.Names(col)
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return rst.Value(col)
            End Get
        End Property
    End Class
End Namespace
