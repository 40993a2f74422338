' What the tests share: the provider as the host starts it, and data that each test makes for itself
Module Fixture

    Public ReadOnly Provider As DataProvider = DataProvider.Instance()

    ' A portal of a test's own, so that a listing holds only what the test put in
    Public Function NewPortal() As Integer
        Return Random.Shared.Next(1000, Integer.MaxValue)
    End Function

    Public Function NewForm(ByVal portal As Integer) As Integer
        Return Provider.AddForm("Tests", portal, "<form />")
    End Function

    Public Function AddRecord(ByVal portal As Integer, ByVal form As Integer, ByVal name As String, Optional ByVal approved As Boolean = True) As Integer
        Return Provider.AddXMod(portal, form, "<i><Name>" & name & "</Name></i>", 1, Date.Today.AddDays(-1), Date.MaxValue, approved)
    End Function

    ' A column of every row, with the reader closed
    Public Function Column(ByVal reader As IDataReader, ByVal name As String) As List(Of Object)
        Dim values As New List(Of Object)
        Using reader
            While reader.Read()
                values.Add(reader(name))
            End While
        End Using
        Return values
    End Function

    Public Function Column(ByVal data As DataSet, ByVal name As String) As List(Of Object)
        Return data.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row(name)).ToList()
    End Function

    ' The connections that the database holds open
    Public Function Connections() As Integer
        Return CInt(Column(Provider.ExecuteQuery("SHOW STATUS LIKE 'Threads_connected'"), "Value")(0))
    End Function

    Public Function Strings(ByVal ParamArray values() As String) As ArrayList
        Return New ArrayList(values)
    End Function

End Module
