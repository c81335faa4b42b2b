' Adds the employee given on the command line (last name, first name, optional title), as a form
' of the larger program does: fill, add a row, save, then print every employee with its id.
Module Program
    Sub Main(args As String())
        Dim dataSet As New NorthwindDataSet()
        Dim adapter As New EmployeesTableAdapter()
        adapter.Fill(dataSet.Employees)
        dataSet.Employees.Rows.Add(Nothing, args(0), args(1), If(args.Length > 2, args(2), Nothing))
        adapter.Update(dataSet.Employees)
        For Each employee As DataRow In dataSet.Employees.Rows
            Console.WriteLine("{0}: {1} {2}, {3}", employee("EmployeeID"), employee("FirstName"), employee("LastName"), employee("Title"))
        Next
    End Sub
End Module
