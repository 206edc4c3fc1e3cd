' Saves a DataSet to an encrypted file with XMLCrypto and reads it back.
Module Example
    Sub Main()
        Dim crypto As New XMLCrypto()
        crypto.SetKey(Nothing, Nothing, True)
        Dim ds As New DataSet()
        ds.Tables.Add("Item").Columns.Add("Name")
        ds.Tables("Item").Rows.Add("Pen")
        ds.Tables("Item").Rows.Add("Book")
        Console.WriteLine(crypto.WriteData(ds, "items.dat"))
        Dim back As New DataSet()
        Console.WriteLine(crypto.ReadData(back, "items.dat"))
        For Each row As DataRow In back.Tables("Item").Rows
            Console.WriteLine(row("Name"))
        Next
    End Sub
End Module
