Option Strict Off
Option Explicit On


Namespace Global.VideoCapture
    
    '''<summary>
    '''Represents a strongly typed in-memory cache of data.
    '''</summary>
    <Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.ComponentModel.ToolboxItem(true),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0"),  _
     Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")>  _
    Partial Public Class NorthwindDataSet
        Inherits Global.System.Data.DataSet
        
        Private tableEmployees As EmployeesDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New()
            MyBase.New
            Me.DataSetName = "NorthwindDataSet"
            Me.tableEmployees = New EmployeesDataTable()
            MyBase.Tables.Add(Me.tableEmployees)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public ReadOnly Property Employees() As EmployeesDataTable
            Get
                Return Me.tableEmployees
            End Get
        End Property
        
        '''<summary>
        '''Represents the strongly named DataTable class.
        '''</summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0")>  _
        Partial Public Class EmployeesDataTable
            Inherits Global.System.Data.DataTable
            
            <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
            Public Sub New()
                MyBase.New
                Me.TableName = "Employees"
                Dim columnEmployeeID As Global.System.Data.DataColumn = MyBase.Columns.Add("EmployeeID", GetType(Integer))
                columnEmployeeID.AutoIncrement = true
                columnEmployeeID.AutoIncrementSeed = -1
                columnEmployeeID.AutoIncrementStep = -1
                MyBase.Columns.Add("LastName", GetType(String)).AllowDBNull = false
                MyBase.Columns.Add("FirstName", GetType(String)).AllowDBNull = false
                MyBase.Columns.Add("Title", GetType(String))
                MyBase.Columns.Add("Photo", GetType(Byte()))
                Me.PrimaryKey = New Global.System.Data.DataColumn() {columnEmployeeID}
            End Sub
        End Class
    End Class
End Namespace
