<Collection("Database")>
Public Class EmployeesTableAdapterTests
    Private ReadOnly adapter As New EmployeesTableAdapter()

    Private Function Find(table As DataTable, lastName As String) As DataRow
        ' Single throws when no row or more than one row has the name, so a last name reused by
        ' two inserts anywhere in the run breaks every later lookup of it.
        Return table.Select("LastName = '" & lastName & "'").Single()
    End Function

    <Fact>
    Public Sub InsertWithoutLastNameThrowsBeforeConnecting()
        Assert.Throws(Of ArgumentNullException)(Function() adapter.Insert(Nothing, "Jane", Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub InsertSavesNothingAsNull()
        Assert.Equal(1, adapter.Insert("Inserted", "Ivy", Nothing, Nothing))
        Dim row = Find(adapter.GetData(), "Inserted")
        Assert.Equal("Ivy", CStr(row("FirstName")))
        Assert.True(row.IsNull("Title"))
    End Sub

    <Fact>
    Public Sub FillClearsFirstByDefaultAndOtherwiseMergesByKey()
        adapter.Insert("Filled", "Ann", Nothing, Nothing)
        Dim table As New NorthwindDataSet.EmployeesDataTable()
        Dim count = adapter.Fill(table)
        Assert.Equal("Ann", CStr(Find(table, "Filled")("FirstName")))
        ' This row has no match in the database. With ClearBeforeFill at its default of True, the
        ' next Fill empties the table first, so the row count goes back to count.
        table.Rows.Add(Nothing, "Local", "Only")
        adapter.Fill(table)
        Assert.Equal(count, table.Rows.Count)
        table.Rows.Add(Nothing, "Local", "Only")
        ' With clearing off, Fill merges fetched rows into existing ones by key, and the local row
        ' has no database row to merge with, so it stays and the count becomes count + 1.
        adapter.ClearBeforeFill = False
        adapter.Fill(table)
        Assert.Equal(count + 1, table.Rows.Count)
    End Sub

    <Fact>
    Public Sub GetDataReturnsTitleAndPhotoAsSaved()
        Dim photo = Enumerable.Range(0, 10000).Select(Function(i) CByte(i Mod 251)).ToArray()
        adapter.Insert("Pictured", "Paul", "Sales Manager", photo)
        Dim row = Find(adapter.GetData(), "Pictured")
        Assert.Equal("Sales Manager", CStr(row("Title")))
        Assert.Equal(photo, CType(row("Photo"), Byte()))
    End Sub

    <Fact>
    Public Sub UpdateTableSavesAddedModifiedAndDeletedRows()
        adapter.Insert("Modified", "Mia", Nothing, Nothing)
        adapter.Insert("Deleted", "Dan", Nothing, Nothing)
        Dim table = adapter.GetData()
        Dim added = table.Rows.Add(Nothing, "Added", "Ada")
        Find(table, "Modified")("Title") = "Editor"
        Find(table, "Deleted").Delete()
        ' 3 is one added, one modified and one deleted row.
        Assert.Equal(3, adapter.Update(table))
        ' A positive id shows that the key created by the database insert was read back into the
        ' row.
        Assert.True(CInt(added("EmployeeID")) > 0)
        Dim saved = adapter.GetData()
        Assert.Equal(CInt(added("EmployeeID")), CInt(Find(saved, "Added")("EmployeeID")))
        Assert.Equal("Editor", CStr(Find(saved, "Modified")("Title")))
        Assert.Empty(saved.Select("LastName = 'Deleted'"))
    End Sub

    <Fact>
    Public Sub UpdateDataSetRowAndRowsSaveTheirChanges()
        Dim dataSet As New NorthwindDataSet()
        adapter.Fill(dataSet.Employees)
        dataSet.Employees.Rows.Add(Nothing, "FromDataSet", "Dora")
        Assert.Equal(1, adapter.Update(dataSet))
        Dim row = Find(dataSet.Employees, "FromDataSet")
        row("Title") = "Row"
        Assert.Equal(1, adapter.Update(row))
        Assert.Equal("Row", CStr(Find(adapter.GetData(), "FromDataSet")("Title")))
        row.Delete()
        Assert.Equal(1, adapter.Update(New DataRow() {row}))
        Assert.Empty(adapter.GetData().Select("LastName = 'FromDataSet'"))
    End Sub

    <Fact>
    Public Sub UpdateOfARowChangedBehindTheTableThrowsConcurrencyException()
        adapter.Insert("Stale", "Sam", Nothing, Nothing)
        Dim table = adapter.GetData()
        Dim id = CInt(Find(table, "Stale")("EmployeeID"))
        ' This changes Title in the database behind the table, which still holds the original null
        ' Title.
        adapter.Update("Stale", "Sam", "Changed", Nothing, id, "Stale", "Sam", Nothing, id)
        Find(table, "Stale")("FirstName") = "Sue"
        ' The table's Update matches on the original values, so it changes no row, and the data
        ' adapter treats zero affected rows as a concurrency violation.
        Assert.Throws(Of DBConcurrencyException)(Function() adapter.Update(table))
    End Sub

    <Fact>
    Public Sub UpdateByValuesMatchesTheOriginalValues()
        adapter.Insert("Valued", "Val", Nothing, Nothing)
        Dim id = CInt(Find(adapter.GetData(), "Valued")("EmployeeID"))
        Assert.Equal(1, adapter.Update("Valued", "Val", "Clerk", Nothing, id, "Valued", "Val", Nothing, id))
        ' The row's Title is now Clerk, so an original Title of Nothing matches nothing, and 0
        ' rows change.
        Assert.Equal(0, adapter.Update("Valued", "Val", "Boss", Nothing, id, "Valued", "Val", Nothing, id))
        Assert.Equal(1, adapter.Update("Valued", "Val", "Boss", Nothing, id, "Valued", "Val", "Clerk", id))
    End Sub

    <Fact>
    Public Sub DeleteByValuesMatchesTheOriginalValues()
        adapter.Insert("Removed", "Rob", "Clerk", Nothing)
        Dim id = CInt(Find(adapter.GetData(), "Removed")("EmployeeID"))
        ' The saved Title is Clerk, so Nothing as the original Title deletes nothing.
        Assert.Equal(0, adapter.Delete(id, "Removed", "Rob", Nothing))
        Assert.Equal(1, adapter.Delete(id, "Removed", "Rob", "Clerk"))
        Assert.Empty(adapter.GetData().Select("LastName = 'Removed'"))
    End Sub
End Class
