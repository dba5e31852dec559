''' <summary>
''' Exercises DBCast's three public calls against a fresh database file for each test. NewDb creates
''' the file and runs the setup SQL through the OleDb classes. Each test then calls DBCast with that
''' connection string, and Column reads one field back as doubles, in ID order, to check the
''' converted values. The failure paths use Missing, whose folder does not exist, so opening its
''' connection fails. The tests share nothing beyond the db field, and xUnit builds a new class
''' instance for every test.
''' </summary>
Public Class DBCastTests

    Private Const Sales As String = "CREATE TABLE Sales (ID INTEGER, Qty TEXT(255), Price TEXT(255), Amt DOUBLE)"
    ''' <summary>
    ''' Row 1 holds padded numeric text, row 2 holds non-numeric text in both text fields, and row 3
    ''' has a NULL Qty; every Amt value is numeric, so checking Amt alone reports nothing.
    ''' </summary>
    Private Const Rows As String = "INSERT INTO Sales VALUES (1, ' 12 ', '3.14159', 1.5), (2, 'abc', '12.5元', 2), (3, NULL, '7', 3)"

    ' A Data Source in a folder that does not exist, so opening the connection fails.
    Private Shared ReadOnly Missing As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString(), "sales.db")

    Private ReadOnly db As New DBCast()

    ' Builds the tables in a new temp file, the way a caller would, and gives its connection string.
    Private Shared Function NewDb(ParamArray sqls As String()) As String
        Dim connStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        Using conn As New OleDbConnection(connStr)
            conn.Open()
            For Each sql In sqls
                Using cmd As New OleDbCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return connStr
    End Function

    Private Shared Function Column(connStr As String, fieldName As String) As Double()
        Dim values As New List(Of Double)
        Using conn As New OleDbConnection(connStr)
            conn.Open()
            Using cmd As New OleDbCommand("SELECT [" & fieldName & "] FROM Sales ORDER BY ID", conn)
                Using reader = cmd.ExecuteReader()
                    Do While reader.Read()
                        ' CDbl throws on DBNull, so Column suits only fields that hold no NULL by
                        ' the time they are read.
                        values.Add(CDbl(reader(0)))
                    Loop
                End Using
            End Using
        End Using
        Return values.ToArray()
    End Function

    <Fact>
    Public Sub GetFieldType2_NamesTheTypeOfAField()
        Dim connStr = NewDb(Sales)
        Assert.Equal("TEXT", db.GetFieldType2(connStr, "Sales", "Qty"))
        Assert.Equal("DOUBLE", db.GetFieldType2(connStr, "Sales", "Amt"))
        Assert.Equal("未知类型", db.GetFieldType2(connStr, "Sales", "Nope"))
    End Sub

    <Fact>
    Public Sub CheckNoNum_ReportsTheRowsOfANonNumericField()
        Dim connStr = NewDb(Sales, Rows)
        Assert.Equal("", db.CheckNoNum(connStr, "Sales", "Amt"))

        Dim report = db.CheckNoNum(connStr, "Sales", "Amt,Nope,Price,Qty")
        Assert.Contains("警告：字段不存在，跳过", report)
        Assert.Contains("Price : 12.5元", report)
        Assert.Contains("Qty : abc ", report)
        ' Expects row 3's NULL Qty to appear as an empty value, followed directly by a Price entry
        ' of 7.
        Assert.Contains("Qty :  Price : 7 ", report)
    End Sub

    <Fact>
    Public Sub CheckNoNum_ReportsAnEmptyListAndAFailure()
        Assert.Equal("错误：字段列表为空！", db.CheckNoNum(NewDb(Sales), "Sales", ""))
        Assert.StartsWith("查找 非数字 失败：", db.CheckNoNum(Missing, "Sales", "Qty"))
    End Sub

    <Fact>
    Public Sub toNumSub_ConvertsTextFieldsToNumbers()
        ' Qty_Old is created beforehand, so Qty is converted while a column with that backup name
        ' already exists; the later CheckNoNum call still finds the original abc in it.
        Dim connStr = NewDb(Sales, Rows, "ALTER TABLE Sales ADD COLUMN Qty_Old TEXT(255)")
        Dim report = db.toNumSub(connStr, "Sales", "Qty,Amt,Nope")
        Assert.Contains("Qty 转换√", report)
        Assert.Contains("Amt √", report)
        Assert.Contains("警告：字段不存在，跳过", report)
        Assert.EndsWith("数字化√ ", report)
        Assert.Equal("DOUBLE", db.GetFieldType2(connStr, "Sales", "Qty"))
        ' Worked values: ' 12 ' becomes 12, while abc and the NULL both become 0.
        Assert.Equal({12.0, 0, 0}, Column(connStr, "Qty"))
        Assert.Contains("Qty_Old : abc", db.CheckNoNum(connStr, "Sales", "Qty_Old"))

        ' Passing True for the amount and delold flags should leave Price as a CURRENCY field and
        ' remove Price_Old, which the following asserts check.
        Assert.EndsWith("数字化√ ", db.toNumSub(connStr, "Sales", "Price", True, True))
        Assert.Equal("CURRENCY", db.GetFieldType2(connStr, "Sales", "Price"))
        ' 3.14159 is kept to four places as 3.1416, 12.5元 becomes 0, and 7 stays 7.
        Assert.Equal({3.1416, 0, 7}, Column(connStr, "Price"))
        Assert.Equal("未知类型", db.GetFieldType2(connStr, "Sales", "Price_Old"))
    End Sub

    <Fact>
    Public Sub toNumSub_ReportsAnEmptyListAndAFailure()
        Assert.Equal("错误：字段列表为空！", db.toNumSub(NewDb(Sales), "Sales", ""))
        Assert.StartsWith("处理失败：", db.toNumSub(Missing, "Sales", "Qty"))
    End Sub

End Class
