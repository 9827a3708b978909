' Stand-in for ADO, the Windows COM library SynPrice makes with CreateObject: only the members it calls,
' handing on to System.Data.SqlClient. A recordset is client-side and batch-optimistic: rows are kept
' at Open, added rows are sent at UpdateBatch.
Module Connections
    ' The OLE DB connection string becomes a SqlClient one by dropping its Provider= part.
    Function Connect(ConnectionString As String) As SqlConnection
        Connect = New SqlConnection(Regex.Replace(ConnectionString, "Provider\s*=[^;]*;?", "", RegexOptions.IgnoreCase))
        Connect.Open()
    End Function
End Module

Public Class Field
    Private ReadOnly Row As Object(), Index As Integer

    Sub New(Row As Object(), Index As Integer)
        Me.Row = Row
        Me.Index = Index
    End Sub

    Property Value As Object
        Get
            Return Row(Index)
        End Get
        Set(NewValue As Object)
            Row(Index) = NewValue
        End Set
    End Property
End Class

<ProgId("ADODB.Recordset")> Public Class Recordset
    Public ActiveConnection As String, Source As String, LockType, CursorLocation, CursorType, CacheSize As Integer
    Private ReadOnly Names As New List(Of String), Added As New List(Of Object())
    Private Current As Object()

    Sub Open()
        Names.Clear()
        Added.Clear()
        Using Connection = Connect(ActiveConnection), Reader = New SqlCommand(Source, Connection).ExecuteReader
            For i = 0 To Reader.FieldCount - 1
                Names.Add(Reader.GetName(i))
            Next
            ReDim Current(Reader.FieldCount - 1)
            Reader.Read()
            If Reader.HasRows Then Reader.GetValues(Current)
        End Using
    End Sub

    Function Fields(Index As Integer) As Field
        Return New Field(Current, Index)
    End Function

    Sub AddNew()
        ReDim Current(Names.Count - 1)
        Added.Add(Current)
    End Sub

    ' Inserts every added row into the table that Source reads.
    Sub UpdateBatch(Optional AffectRecords As Integer = 3)
        Dim Table = Regex.Match(Source, "\bfrom\s+(\S+)", RegexOptions.IgnoreCase).Groups(1).Value
        Dim Text = "insert into " & Table & " ([" & String.Join("],[", Names) & "]) values (" &
                   String.Join(",", Names.Select(Function(Name, i) "@p" & i)) & ")"
        Using Connection = Connect(ActiveConnection)
            For Each Row In Added
                Dim Insert As New SqlCommand(Text, Connection)
                For i = 0 To Row.Length - 1
                    Insert.Parameters.AddWithValue("@p" & i, If(Row(i), DBNull.Value))
                Next
                Insert.ExecuteNonQuery()
            Next
        End Using
        Added.Clear()
    End Sub

    Sub Close()
        Added.Clear()
        Current = Nothing
    End Sub
End Class

<ProgId("ADODB.Command")> Public Class Command
    Public ActiveConnection As String, CommandText As String
    Public ReadOnly Properties As New Dictionary(Of String, Field) From {{"Command Time Out", New Field(New Object() {30}, 0)}}

    Sub Execute()
        Using Connection = Connect(ActiveConnection)
            Dim Batch As New SqlCommand(CommandText, Connection) With {.CommandTimeout = Properties("Command Time Out").Value}
            Batch.ExecuteNonQuery()
        End Using
    End Sub
End Class
