<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts on the project's MariaDB with every table emptied.
Public MustInherit Class DbTest
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so each test opens its own connection here and
    ''' closes it in Dispose.
    ''' </summary>
    Protected ReadOnly Cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("CLSPROMOTIONS_DB"),
        "Server=127.0.0.1;Port=3307;Database=clspromotions;Uid=pos;Pwd=pos;SslMode=Disabled"))
    Protected ReadOnly DB As New CDBUtil

    Protected Sub New()
        Cnn.Open()
        ' Every table is truncated before each test, which also restarts auto-increment ids at 1;
        ' the assembly attribute runs tests one at a time, so one test's truncation cannot wipe
        ' another's rows.
        For Each table As DataRow In DB.List("SHOW TABLES", Cnn).Rows
            DB.sqlExecute("TRUNCATE TABLE " & table(0), Cnn)
        Next
    End Sub

    ' Seeds or reads rows with parameters @p0, @p1, ...
    Protected Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As DataTable
        Dim tb As New DataTable
        Using cmd As New MySqlCommand(text, Cnn), adapter As New MySqlDataAdapter(cmd)
            ' Values bind by position: values(0) becomes @p0 and values(1) becomes @p1, so an id
            ' is passed as a parameter rather than pasted into the text.
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            adapter.Fill(tb)
        End Using
        Return tb
    End Function

    Protected Shared Function Col(ByVal tb As DataTable, ByVal name As String) As String
        ' Joins one column of every row with commas, e.g. "111,999"; a DBNull value becomes an
        ' empty item.
        Return String.Join(",", tb.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString()))
    End Function

    Protected Shared Function Day(ByVal offset As Integer) As String
        Return Today.AddDays(offset).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Protected Function NewPromotion(ByVal name As String, ByVal toDate As String, ByVal activated As Integer) As Integer
        Assert.True(ClsPromotion.InsertPromotion(Cnn, DB, name, "", toDate, "", "", "", "", activated, 0, 0, 7, 0))
        Return ClsPromotion.GetMaxPriceGroupID(Cnn, DB)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Cnn.Dispose()
    End Sub
End Class
