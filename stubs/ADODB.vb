' Stand-in for ADODB (Microsoft ActiveX Data Objects), a COM library that is not on this machine.
' It opens the file named by a Jet connection string's "Data Source=" with Mono's own SQLite provider
' and runs the program's SQL as it is ("[table]" names and "?" parameters are SQLite's too).
' Only the members that the program calls.
Imports Mono.Data.Sqlite

Namespace ADODB
    Public Enum DataTypeEnum
        adVarWChar = 202
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Friend Db As SqliteConnection

        Public ReadOnly Property State As Integer
            Get
                Return If(Db Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Public Sub Open(ByVal ConnectionString As String, Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            Dim source As String = ConnectionString.Substring(ConnectionString.IndexOf("Data Source=", StringComparison.OrdinalIgnoreCase) + "Data Source=".Length).Split(";"c)(0)
            Db = New SqliteConnection("Data Source=" & source.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Db.Open()
        End Sub

        Public Function Execute(ByVal CommandText As String) As Recordset
            Return New Recordset(New SqliteCommand(CommandText, Db))
        End Function

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
            Db = Nothing
        End Sub
    End Class

    Public Class Parameter
        Public Value As Object
    End Class

    Public Class Parameters
        Friend ReadOnly Items As New List(Of Parameter)

        Public Sub Append(ByVal Item As Parameter)
            Items.Add(Item)
        End Sub
    End Class

    Public Class Command
        Public ActiveConnection As Connection
        Public CommandText As String
        Public ReadOnly Parameters As New Parameters

        Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, ByVal Size As Integer, ByVal Value As Object) As Parameter
            Return New Parameter With {.Value = Value}
        End Function

        Public Function Execute() As Recordset
            Dim cmd As New SqliteCommand(CommandText, ActiveConnection.Db)
            ' "?" parameters are positional: they take the values in the order they were appended.
            For Each p As Parameter In Parameters.Items
                cmd.Parameters.Add(New SqliteParameter With {.Value = p.Value})
            Next
            Return New Recordset(cmd)
        End Function
    End Class

    Public Class Field
        Public Value As Object
    End Class

    Public Class Recordset
        ' The rows that the query gave; the program reads only the first, so the record stays there.
        Private ReadOnly Rows As New List(Of Object())

        Public Sub New()
        End Sub

        Friend Sub New(ByVal cmd As SqliteCommand)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    Rows.Add(row)
                End While
            End Using
        End Sub

        Public ReadOnly Property BOF As Boolean
            Get
                Return Rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return Rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property Fields(ByVal Index As Integer) As Field
            Get
                Return New Field With {.Value = Rows(0)(Index)}
            End Get
        End Property

        Public Sub Close()
            Rows.Clear()
        End Sub
    End Class
End Namespace
