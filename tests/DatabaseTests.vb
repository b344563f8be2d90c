Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

''' <summary>
''' DataUtil and Formatting against the SQL Server stand-in (stubs/sqlserver/start), which
''' hands the statements on to MariaDB: each test makes its own tables and procedures.
''' </summary>
Public Class DatabaseTests
    Private ReadOnly du As New DataUtil

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from the same three rows:
    ''' with AUTO_INCREMENT after the drop, Cy gets id 1, Ann 2 and Bo 3, and no row added by
    ''' another test remains.
    ''' </summary>
    Public Sub New()
        NewContext()
        Run("DROP TABLE IF EXISTS people")
        Run("CREATE TABLE people (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(50) NOT NULL, age INT)")
        Run("INSERT INTO people (name, age) VALUES ('Cy', 40), ('Ann', 35), ('Bo', 12)")
        Run("CREATE OR REPLACE PROCEDURE usp_addPerson(IN pname VARCHAR(50), IN page INT) INSERT INTO people (name, age) VALUES (pname, page)")
        Run("CREATE OR REPLACE PROCEDURE usp_people(IN minAge INT) SELECT name, age FROM people WHERE age >= minAge ORDER BY name")
        Run("CREATE OR REPLACE PROCEDURE usp_countPeople(IN minAge INT, OUT total INT) SELECT COUNT(*) INTO total FROM people WHERE age >= minAge")
    End Sub

    Private Sub Run(ByVal sql As String)
        ' The statement is the failure message, so a broken setup names the SQL that failed.
        Assert.True(du.ExecuteQuery(sql), sql)
    End Sub

    ''' <summary>
    ''' Names come back in row order, so comparing the joined string also checks the query's or
    ''' procedure's ORDER BY.
    ''' </summary>
    Private Shared Function Names(ByVal dr As SqlDataReader) As String
        Dim found As New List(Of String)
        While dr.Read()
            found.Add(CStr(dr("name")))
        End While
        dr.Close()
        Return String.Join(",", found)
    End Function

    Private Shared Function Names(ByVal table As DataTable) As String
        Return String.Join(",", table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name"))))
    End Function

    <Fact>
    Public Sub WriteLogKeepsIssueAndLocation()
        ' The GUID makes the issue unique, so the lookup finds this call's row among entries left
        ' by earlier runs.
        Dim issue As String = "disk full " & Guid.NewGuid().ToString("N")
        DataUtil.writeLog(issue, "upload.aspx")
        Dim ds As DataSet = du.GetDataSetQry("SELECT location FROM Logs WHERE issue = '" & issue & "'", "logs")
        Assert.Equal("upload.aspx", ds.Tables("logs").Rows(0)("location"))
    End Sub

    <Fact>
    Public Sub PopulateGenericFillsAListOrderedByText()
        Dim drp As New DropDownList
        Formatting.populate_generic(drp, "people", "id", "name")
        ' The placeholder with an empty value comes first, then the names sorted by text; Ann's
        ' value is "2" because she was inserted second.
        Assert.Equal({"-- Please Select --", "Ann", "Bo", "Cy"}, drp.Items.Cast(Of ListItem)().Select(Function(i) i.Text))
        Assert.Equal("", drp.Items(0).Value)
        Assert.Equal("2", drp.Items(1).Value)
        ' Passing no list is expected to return without an exception; the call finishing is the
        ' whole check.
        Formatting.populate_generic(Nothing, "people", "id", "name")
    End Sub

    <Fact>
    Public Sub NamedParameters()
        Dim err As String = ""
        du.paramsAdd("pname", SqlDbType.VarChar, "Dee")
        du.paramsAdd("page", SqlDbType.Int, 51)
        Assert.True(du.ExecSP("usp_addPerson", err), err)

        du.paramsClear()
        du.paramsAdd("minAge", SqlDbType.Int, 30)
        ' With minAge 30, Ann (35), Cy (40) and the newly added Dee (51) match while Bo (12) does
        ' not, sorted by name.
        Assert.Equal("Ann,Cy,Dee", Names(du.ExecDataReader("usp_people", err)))
        du.paramsClear()
        du.paramsAdd("minAge", SqlDbType.Int, 36)
        Assert.Equal("Cy,Dee", Names(du.ExecSPDataset("usp_people", err).Tables(0)))

        du.paramsClear()
        du.paramsAdd("minAge", SqlDbType.Int, 30)
        ' As the trace test shows, True makes this an in/out parameter; the procedure sets it to
        ' the count of ages 30 and over, and Ann, Cy and Dee give 3.
        du.paramsAdd("total", SqlDbType.Int, 0, True, 4)
        Assert.Equal("3", du.ExecOutput("usp_countPeople", "", err))
    End Sub

    <Fact>
    Public Sub DerivedParameters()
        Dim err As String = ""
        ' Values go by position once the parameters are derived from the procedure through the
        ' sp_procedure_params_100_managed query the server answers; "Dee" and 51 fill pname and
        ' page.
        Assert.True(du.ExecuteSP("usp_addPerson", New ArrayList From {"Dee", 51}, err), err)
        Assert.Equal("Ann,Cy,Dee", Names(du.GetDataReaderSP("usp_people", New ArrayList From {30}, err)))
        ' In {30, 0} the 0 only fills the output slot; "@total" picks which parameter's value is
        ' returned, 3 for Ann, Cy and Dee.
        Assert.Equal("3", du.GetDataOutput("usp_countPeople", "@total", New ArrayList From {30, 0}, err))
        Assert.Equal("", err)
    End Sub

    <Fact>
    Public Sub DataSetFromAProcedureWithValues()
        Dim err As String = ""
        ' Dee is not added in this test, so minAge 36 leaves only Cy (40) of Cy, Ann and Bo.
        Dim ds As DataSet = du.GetDataSetSP("usp_people", New ArrayList From {36}, err)
        Assert.Equal("", err)
        Assert.Equal("Cy", Names(ds.Tables("data")))
    End Sub

    <Fact>
    Public Sub PlainSql()
        Dim err As String = ""
        Assert.True(du.ExecuteQuery("UPDATE people SET age = 13 WHERE name = 'Bo'"))
        ' After the update the ages are Bo 13, Ann 35, Cy 40, which fixes this order.
        Assert.Equal("Bo,Ann,Cy", Names(du.GetDataReader("SELECT name FROM people ORDER BY age", err)))
        Assert.Equal(13, du.GetDataSetQry("SELECT age FROM people WHERE name = 'Bo'", "ages").Tables("ages").Rows(0)("age"))
        Assert.Equal("Ann", Names(du.GetValueDataSet("SELECT name FROM people WHERE age = 35", "t").Tables("t")))
    End Sub

    <Fact>
    Public Sub ConnectionsGoBackToThePool()
        Dim err As String = ""
        ' With one pooled connection and a 3-second connect timeout, a call that kept its
        ' connection would make the next call wait and fail, so running both calls twice checks
        ' that each gives its connection back.
        Dim onePooled As New DataUtil With {.Provider = du.sProvider & ";Max Pool Size=1;Connect Timeout=3"}
        For i As Integer = 1 To 2
            Assert.NotNull(onePooled.GetDataSetQry("SELECT name FROM people", "t", , err))
            Assert.True(onePooled.ExecSP("UPDATE people SET age = age + 1", err), err)
        Next
    End Sub

    <Fact>
    Public Sub FailuresReachTheCaller()
        Dim err As String = ""
        Assert.Null(du.GetDataReader("SELECT * FROM no_such_table", err))
        Assert.Contains("no_such_table", err)

        err = ""
        ' Nothing for pname hits the NOT NULL name column, and the database's message is expected
        ' to reach err.
        Assert.False(du.ExecuteSP("usp_addPerson", New ArrayList From {Nothing, 3}, err))
        Assert.Contains("cannot be null", err)

        ' Without an err argument a failure is expected to show only in the return value, not as
        ' an exception.
        Assert.False(du.ExecSP("usp_missing"))
        Assert.Null(du.GetDataReaderSP("usp_missing"))
        Assert.False(du.ExecuteSP("usp_missing"))
    End Sub
End Class
