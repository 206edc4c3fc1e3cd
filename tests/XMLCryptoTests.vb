''' <summary>
''' Tests XMLCrypto by writing a small DataSet to a temporary file and reading it back three ways:
''' with a generated key, with a key shared by two instances, and through calls that fail. A timer
''' closes and counts the forms that open, so the error test runs without a user and can check that
''' four message boxes appeared. Each test instance owns one temporary file, which Dispose deletes.
''' </summary>
Public Class XMLCryptoTests
    Implements IDisposable
    Private ReadOnly dataFile As String = Path.GetTempFileName()
    ' Closes and counts the message boxes that XMLCrypto shows.
    Private WithEvents closer As New Timer With {.Interval = 200, .Enabled = True}
    Private shown As Integer

    Private Sub CloseMessageBox() Handles closer.Tick
        ' Each tick closes at most one open form, so a box stays up for no more than about one
        ' interval.
        If Application.OpenForms.Count > 0 Then
            shown += 1
            Application.OpenForms(0).Close()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closer.Dispose()
        File.Delete(dataFile)
    End Sub

    Private Shared Function People() As DataSet
        Dim ds As New DataSet()
        Dim table As DataTable = ds.Tables.Add("Person")
        table.Columns.Add("Age", GetType(Integer))
        table.Rows.Add(31)
        table.Rows.Add(47)
        Return ds
    End Function

    <Fact>
    Public Sub WritesEncryptedAndReadsBackWithGeneratedKey()
        Dim crypto As New XMLCrypto()
        crypto.SetKey(Nothing, Nothing, True)
        Assert.Equal("Data converted and saved OK", crypto.WriteData(People(), dataFile))
        ' The table name must not appear as plain text in the written file.
        Assert.DoesNotContain("Person", File.ReadAllText(dataFile))
        Dim back As New DataSet()
        Assert.True(crypto.ReadData(back, dataFile))
        Assert.Equal(47, back.Tables("Person").Rows(1)("Age"))
    End Sub

    <Fact>
    Public Sub GivenKeyReadsWhatAnotherInstanceWrote()
        Dim key As Byte() = {1, 2, 3, 4, 5, 6, 7, 8}
        Dim iv As Byte() = {8, 7, 6, 5, 4, 3, 2, 1}
        Dim writer As New XMLCrypto(), reader As New XMLCrypto()
        writer.SetKey(key, iv, False)
        reader.SetKey(key, iv, False)
        writer.WriteData(People(), dataFile)
        Dim back As New DataSet()
        Assert.True(reader.ReadData(back, dataFile))
        Assert.Equal(31, back.Tables("Person").Rows(0)("Age"))
    End Sub

    <Fact>
    Public Sub ErrorsShowAMessageBoxAndFail()
        Dim writer As New XMLCrypto(), other As New XMLCrypto()
        ' SetKey has not yet been called on this instance, so the save fails.
        Assert.Equal("Error in Data Save", other.WriteData(People(), dataFile))
        writer.SetKey(Nothing, Nothing, True)
        other.SetKey(Nothing, Nothing, True)
        writer.WriteData(People(), dataFile)
        ' The key generated for other differs from writer's, so reading writer's file fails.
        Assert.False(other.ReadData(New DataSet(), dataFile))
        Assert.False(writer.ReadData(New DataSet(), dataFile & ".missing"))
        ' dataFile is a file, so no path beneath it can be created.
        Assert.Equal("Error in Data Save", writer.WriteData(People(), Path.Combine(dataFile, "x")))
        ' One box for each of the four failing calls above.
        Assert.Equal(4, shown)
    End Sub
End Class
