' Finds and converts text columns of an OLE DB table that should hold numbers, and returns a
' timestamped report string instead of throwing. CheckNoNum and toNumSub each open their own
' connection, split a comma-separated field list, skip names the table does not have, and test
' each field's provider type. CheckNoNum only reads and lists every column of each row whose
' trimmed value fails IsNumeric. toNumSub backs a field up into <field>_Old, recreates it as
' CURRENCY or DOUBLE, then CleanAndConvertData builds <field>_Temp from the backup and renames it
' into place through RenameFieldSimple. The type helpers read ProviderType from a schema-only
' reader.
Imports System.Data.OleDb
Imports System.Text

Public Class DBCast

    ''' <summary>
    ''' Builds one report for all listed fields: "√" after a numeric field, and " 非数字 " followed by
    ''' "column : value" pairs for each row whose trimmed value is not numeric.
    ''' </summary>
    Public Function CheckNoNum(connStr As String, tableName As String,
                            fieldList As String) As String
        Dim sb As New StringBuilder()

        Dim conn As OleDbConnection = Nothing

        ' Closing brackets are stripped so the name can be wrapped in [ ] in the SQL below.
        tableName = Replace(tableName, "]", "")
        CheckNoNum = ""
        Try
            conn = New OleDbConnection(connStr)
            conn.Open()
            sb.Append(Now() & " 表 " & tableName & " ：")
            ' Empty entries are dropped, so "a,,b" gives two fields, and "," gives none and
            ' returns the error text at once.
            Dim fields() As String = fieldList.Split(","c, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length = 0 Then
                CheckNoNum = "错误：字段列表为空！"
                Return CheckNoNum
            End If

            For Each fld In fields
                Dim fieldName As String = fld.Trim()

                If Not IsFieldExists(conn, tableName, fieldName) Then
                    sb.AppendLine("  警告：字段不存在，跳过")
                    Continue For
                End If

                ' GetFieldType2 opens a second connection from connStr for each field and returns
                ' a type name such as "DOUBLE" or "TEXT", which IsNumericType compares without
                ' regard to case.
                Dim fieldType As String = GetFieldType2(connStr, tableName, fieldName)
                If IsNumericType(fieldType) Then
                    sb.Append(fieldName & " √ ")
                Else
                    Dim rowsText As String = ""
                    ' IsNumeric runs in the database engine on the trimmed value, so " 12 " passes
                    ' while "12元" or "abc" is listed.
                    Dim sqlSTR As String = "select * from [" & tableName & "] WHERE not IsNumeric(trim([" & fieldName & "])) "
                    Using cmd As New OleDbCommand(sqlSTR, conn)
                        Dim sdr As OleDbDataReader = cmd.ExecuteReader()
                        Do While sdr.Read()
                            Dim aCol As String
                            Dim aVal As Object
                            For j As Integer = 0 To sdr.FieldCount - 1
                                aCol = sdr.GetName(j)
                                aVal = sdr.GetValue(j)
                                If aVal Is DBNull.Value Then
                                    aVal = ""
                                Else
                                    aVal = aVal.ToString()
                                End If
                                ' rowsText grows across every matching row, and each row adds all
                                ' of its columns, not only the checked field.
                                rowsText = rowsText & aCol & " : " & aVal & " "
                            Next j
                        Loop
                        sdr.Close()
                    End Using
                    sb.Append(" 非数字 " & rowsText)
                    ' The report is copied to the return value only after a non-numeric field has
                    ' been scanned, so fields reported after the last such scan do not reach the
                    ' result.
                    CheckNoNum = sb.ToString
                End If
            Next
        Catch ex As Exception
            ' Any failure, including a failed Open, replaces the partial report with this message.
            CheckNoNum = "查找 非数字 失败：" & ex.Message
            Return CheckNoNum
        Finally
            ' The connection is closed and disposed only when it is still open.
            If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' For each non-numeric field: keep its text in &lt;field&gt;_Old, drop and re-add the field
    ''' with a numeric type, then fill it through CleanAndConvertData; isAmount picks CURRENCY over
    ''' DOUBLE and DelOld removes the backup afterwards.
    ''' </summary>
    Public Function toNumSub(connStr As String, tableName As String,
                        fieldList As String,
                        Optional isAmount As Boolean = False,
                        Optional DelOld As Boolean = False) As String
        Dim sb As New StringBuilder()

        Dim conn As OleDbConnection = Nothing
        tableName = Replace(tableName, "]", "")
        Try
            conn = New OleDbConnection(connStr)
            conn.Open()
            sb.Append(Now() & " 表 " & tableName & " ：")
            Dim fields() As String = fieldList.Split(","c, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length = 0 Then
                toNumSub = "错误：字段列表为空！"
                Return toNumSub
            End If

            For Each fld In fields
                Dim fieldName As String = fld.Trim()

                If Not IsFieldExists(conn, tableName, fieldName) Then
                    sb.AppendLine("  警告：字段不存在，跳过")
                    Continue For
                End If

                Dim fieldType As OleDbType = GetFieldType(conn, tableName, fieldName)
                ' The raw OleDbType is passed here, so a match depends on the enum name, e.g.
                ' Double gives "double"; SmallInt gives "smallint", which the list does not
                ' contain.
                If IsNumericType(fieldType) Then
                    sb.Append(fieldName & " √ ")
                Else
                    Dim oldFld As String = fieldName & "_Old"
                    ' An existing _Old column is reused, and refilled from the current field.
                    If Not IsFieldExists(conn, tableName, oldFld) Then
                        Using cmd As New OleDbCommand("ALTER TABLE [" & tableName & "] ADD COLUMN [" & oldFld & "] TEXT(255)", conn)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The copy must finish before the DROP below, since after it the old values
                    ' exist only in the _Old column.
                    Using cmd As New OleDbCommand("UPDATE [" & tableName & "] SET [" & oldFld & "] = [" & fieldName & "]", conn)
                        cmd.ExecuteNonQuery()
                    End Using
                    Using cmd As New OleDbCommand("ALTER TABLE [" & tableName & "] DROP COLUMN [" & fieldName & "]", conn)
                        cmd.ExecuteNonQuery()
                    End Using
                    Dim newFieldType As String = If(isAmount, "CURRENCY", "DOUBLE")

                    ' Re-adding the field under the same name leaves it empty for every row until
                    ' CleanAndConvertData fills it.
                    Using cmd As New OleDbCommand("ALTER TABLE [" & tableName & "] ADD COLUMN [" & fieldName & "] " & newFieldType, conn)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' An exception from here reaches the Catch below, and earlier fields stay
                    ' converted because nothing is rolled back.
                    CleanAndConvertData(conn, tableName, fieldName, oldFld, isAmount, DelOld)
                    sb.Append(fieldName & " 转换√ ")
                End If

            Next
            sb.Append(" 数字化√ ")
            toNumSub = sb.ToString
        Catch ex As Exception
            toNumSub = "处理失败：" & ex.Message
            Return toNumSub
        Finally
            If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns OleDbType.Empty on any error, and GetFieldTypeStr treats Empty as a request to call
    ''' this method.
    ''' </summary>
    Private Function GetFieldType(conn As OleDbConnection, tableName As String, fieldName As String) As OleDbType
        Try
            Using cmd As New OleDbCommand("SELECT TOP 1 [" & fieldName & "] FROM [" & tableName & "]", conn)
                Using reader = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                    Dim schema As DataTable = reader.GetSchemaTable()
                    ' The select names one column, so the schema table has one row, whose
                    ' ProviderType holds the OleDbType value as an integer.
                    Return CInt(schema.Rows(0)("ProviderType"))
                End Using
            End Using
        Catch
            Return OleDbType.Empty
        End Try
    End Function

    '获取字段类型
    Public Function GetFieldType2(connStr As String, tableName As String, fieldName As String) As String
        ' Strips "]" from both names and works on its own connection, so it needs only connStr and
        ' can be called without an open connection.
        tableName = Replace(tableName, "]", "")
        fieldName = Replace(fieldName, "]", "")
        Using conn As New OleDbConnection(connStr)
            Try
                conn.Open()
                Using cmd As New OleDbCommand("SELECT TOP 1 [" & fieldName & "] FROM [" & tableName & "]", conn)
                    Using reader = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                        Dim schema As DataTable = reader.GetSchemaTable()
                        Dim fldType As OleDbType = CInt(schema.Rows(0)("ProviderType"))
                        GetFieldType2 = GetFieldTypeStr(conn, tableName, fieldName, fldType)
                        Return GetFieldType2
                    End Using
                End Using
            Catch ex As Exception
                ' "未知类型" is not in IsNumericType's list, so a field whose type cannot be read is
                ' treated as non-numeric.
                GetFieldType2 = "未知类型"
                Return GetFieldType2
            End Try
        End Using
    End Function

    '判断数据类型是否数字
    Private Function IsNumericType(fldType As Object) As Boolean
        ' Takes either an OleDbType or a type-name string, because both give names like "Double"
        ' or "DOUBLE" after ToString and lower-casing.
        Select Case LCase(fldType.ToString)
            Case "integer", "double", "currency", "decimal", "single", "numeric"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Compares names ignoring case against the schema's ColumnName values; any error, such as a
    ''' missing table, yields False.
    ''' </summary>
    Private Function IsFieldExists(conn As OleDbConnection, tableName As String, fieldName As String) As Boolean
        Try
            Using cmd As New OleDbCommand("SELECT TOP 1 * FROM [" & tableName & "]", conn)
                Using reader = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                    For Each row As DataRow In reader.GetSchemaTable().Rows
                        If row("ColumnName").ToString.Equals(fieldName, StringComparison.OrdinalIgnoreCase) Then
                            Return True
                        End If
                    Next
                End Using
            End Using
        Catch
        End Try
        Return False
    End Function

    Private Sub CleanAndConvertData(conn As OleDbConnection,
                                 tableName As String,
                                 targetFld As String,
                                 oldFld As String,
                                 isAmount As Boolean,
                                 Optional DelOld As Boolean = False)
        ' The converted values go into a separate _Temp column first, which then replaces
        ' targetFld.
        Dim newFld As String = targetFld & "_Temp"
        Dim sqlCmd As String
        Try
            ' Rows whose trimmed text is not numeric get 0 in the new field; the backup column keeps
            ' their text.
            sqlCmd = "UPDATE [" & tableName & "] SET [" & targetFld & "] = 0 WHERE not IsNumeric(trim([" & oldFld & "])) "
            Using cmd As New OleDbCommand(sqlCmd, conn)
                cmd.ExecuteNonQuery()
            End Using

            ' An existing _Temp column is kept and its values are reset to 0 on the next step.
            If Not IsFieldExists(conn, tableName, newFld) Then
                Dim newFieldType As String = If(isAmount, "CURRENCY", "DOUBLE")
                Using cmd As New OleDbCommand("ALTER TABLE [" & tableName & "] ADD COLUMN [" & newFld & "] " & newFieldType, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            ' Presetting every row to 0 gives non-numeric rows a value of 0, since the conversion
            ' updates below only touch numeric rows.
            Using cmd As New OleDbCommand("UPDATE [" & tableName & "] SET [" & newFld & "] = 0", conn)
                cmd.ExecuteNonQuery()
            End Using

            If isAmount Then
                sqlCmd = "UPDATE [" & tableName & "] SET [" & newFld & "] = CCur(trim([" & oldFld & "])) WHERE IsNumeric(trim([" & oldFld & "])) = True"
                Using cmd As New OleDbCommand(sqlCmd, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Else
                ' Values are rounded to four decimal places, e.g. " 12.34567 " becomes 12.3457;
                ' the CURRENCY branch above converts with CCur without this rounding.
                sqlCmd = "UPDATE [" & tableName & "] SET [" & newFld & "] =  Round(CDbl(trim([" & oldFld & "])), 4)  WHERE IsNumeric(trim([" & oldFld & "])) = True"
                '设置精度为决的 0.0001，无法删除只补0 
                Using cmd As New OleDbCommand(sqlCmd, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Using cmd As New OleDbCommand(
            "SELECT Count(*) FROM [" & tableName & "] WHERE [" & newFld & "] IS NULL", conn)

                ' Every row was set to 0 above, so no row should be left without a value. An empty
                ' table has none to check.
                Dim nullCount As Integer = CInt(cmd.ExecuteScalar())

                ' This message is wrapped again by the Catch below, so the caller sees both
                ' prefixes.
                If nullCount > 0 Then
                    Throw New Exception("数据处理失败，临时新字段无有效数据")
                End If
            End Using
            ' Drops the numeric field added by toNumSub, so the rename below can reuse its name.
            If IsFieldExists(conn, tableName, targetFld) Then
                Using cmd As New OleDbCommand(
                                "ALTER TABLE [" & tableName & "] DROP COLUMN [" & targetFld & "]", conn)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            '重命名字段
            RenameFieldSimple(conn, tableName, newFld, targetFld)
            ' And evaluates both sides, so IsFieldExists runs even when DelOld is False; the
            ' backup is dropped only when both are true.
            If DelOld And IsFieldExists(conn, tableName, oldFld) Then
                Using cmd As New OleDbCommand(
                            "ALTER TABLE [" & tableName & "] DROP COLUMN [" & oldFld & "]", conn)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Catch ex As Exception
            ' Rethrowing with a prefix keeps only the message of the inner exception.
            Throw New Exception("数据处理失败：" & ex.Message)
        End Try
    End Sub

    '数字转换处理，只支持金额/元
    Private Function RemoveYuan(input As String) As String
        ' Null and empty both give "", and otherwise each "元" is removed, e.g. "12元" gives "12".
        If String.IsNullOrEmpty(input) Then Return ""
        Return input.Replace("元", "")
    End Function

    ''' <summary>
    ''' Renames by adding newFld with oldFld's type, copying every value, then dropping oldFld, so
    ''' the column ends up with the new name rather than being altered in place.
    ''' </summary>
    Private Sub RenameFieldSimple(conn As OleDbConnection,
                             tableName As String,
                             oldFld As String,
                             newFld As String)
        ' The type string becomes part of the DDL, so CURRENCY and DOUBLE columns from
        ' CleanAndConvertData keep their type.
        Dim fieldType As String = GetFieldTypeStr(conn, tableName, oldFld)
        '添加新列
        Using cmd As New OleDbCommand("ALTER TABLE [" & tableName & "] ADD COLUMN [" & newFld &
                                "] " & fieldType, conn)
            cmd.ExecuteNonQuery()
        End Using
        '复制数据
        Using cmd As New OleDbCommand("UPDATE [" & tableName & "] SET [" & newFld &
                                    "] = [" & oldFld & "]", conn)
            cmd.ExecuteNonQuery()
        End Using
        ' 删除原列
        Using cmd As New OleDbCommand("ALTER TABLE [" & tableName &
                                    "] DROP COLUMN [" & oldFld & "]", conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Maps an OleDbType to a type name for ALTER TABLE, e.g. Currency gives "CURRENCY" and
    ''' SmallInt gives "INTEGER"; an explicit fldType skips the schema lookup.
    ''' </summary>
    Private Function GetFieldTypeStr(conn As OleDbConnection,
                                 tableName As String,
                                 fieldName As String,
                                 Optional fldType As OleDbType = OleDbType.Empty) As String


        If fldType = OleDbType.Empty Then
            fldType = GetFieldType(conn, tableName, fieldName)
        End If

        Select Case fldType
            Case OleDbType.Currency : Return "CURRENCY"
            Case OleDbType.Double : Return "DOUBLE"
            Case OleDbType.SmallInt, OleDbType.Integer : Return "INTEGER"
            Case OleDbType.Char, OleDbType.VarChar : Return "TEXT"
            Case OleDbType.BigInt : Return "BIGINT"
            Case OleDbType.Date, OleDbType.DBDate : Return "DATE/TIME"
            Case OleDbType.Boolean : Return "YES/NO"
            Case OleDbType.Binary, OleDbType.VarBinary : Return "OLE OBJECT"
        End Select
        ' Types not mapped above fall back to the enum name, e.g. OleDbType.Single gives "Single".
        Return fldType.ToString()

    End Function

End Class
