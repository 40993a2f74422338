' The host's part: it starts the module's data provider from web.config, adds a form and two records,
' and reads them back a page at a time.
Module Program

    Sub Main()
        Dim provider As DataProvider = DataProvider.Instance()
        Console.WriteLine("Provider: " & provider.GetType().Name & " on " & provider.ConnectionString & ", owner " & provider.DatabaseOwner)

        Dim formId As Integer = provider.AddForm("Contacts", 0, "<form />")
        provider.AddXMod(0, formId, "<instance><Name>Ada</Name><City>London</City></instance>", 1, Date.Today, Date.MaxValue)
        provider.AddXMod(0, formId, "<instance><Name>Grace</Name><City>New York</City></instance>", 2, Date.Today, Date.MaxValue)

        Dim total As Integer
        For Each record As InstanceData In provider.GetInstanceDataByPage3(1, 10, total, formId, SortFieldName:="Name")
            Console.WriteLine("Record " & record.XModId & " added " & record.DateAdded & " by user " & record.AddUser & ": " & record.XML)
        Next
        Console.WriteLine("Form " & formId & " holds " & total & " records")
    End Sub

End Module
