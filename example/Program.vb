' The library's example: creates DBCast and prints what each call returns.
'   check <connStr> <table> <fields>
'   convert <connStr> <table> <fields> [amount] [delold]
'   type <connStr> <table> <field>
Module Program
    Sub Main(args As String())
        Dim db As New DBCast()
        Select Case args(0)
            Case "check" : Console.WriteLine(db.CheckNoNum(args(1), args(2), args(3)))
            Case "convert" : Console.WriteLine(db.toNumSub(args(1), args(2), args(3), args.Contains("amount"), args.Contains("delold")))
            Case "type" : Console.WriteLine(db.GetFieldType2(args(1), args(2), args(3)))
        End Select
    End Sub
End Module
