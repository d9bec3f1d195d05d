''' <summary>
''' Does the sales program's part: opens the database named by COURIER_DB, begins the transaction,
''' asks clsCourierService for an AWB number, commits and prints the result.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 And args.Length <> 3 And args.Length <> 8 Then
            Console.WriteLine("Usage: Example.exe INVOICEID BRANCHID [print]")
            Console.WriteLine("       Example.exe INVOICEID BRANCHID COURIERID INVOICEDETAILID LENGTH BREADTH HEIGHT WEIGHT")
            Return 2
        End If

        Dim Service As New clsCourierService
        Dim Result As Boolean
        Dim AWBNo As String = ""
        Dim ErrorMsg As String = ""

        Service.ObjConn = New DBConnection(Environment.GetEnvironmentVariable("COURIER_DB"))
        Service.objTrans = Service.ObjConn.Conn.BeginTransaction()
        If args.Length = 8 Then
            Result = Service.BlueDartAPIAWBNo(args(0), args(3), AWBNo, args(1), args(2), args(4), args(5), args(6), args(7))
        Else
            Result = Service.UpdateAWBNoInInvoice(args(0), args(1), ErrorMsg, AWBNo, args.Length = 3 AndAlso args(2) = "print")
        End If
        Service.objTrans.Commit()

        Console.WriteLine("Result: " & Result)
        Console.WriteLine("AWB number: " & AWBNo)
        Console.WriteLine("ErrorMsg: " & ErrorMsg)
        Return If(Result, 0, 1)
    End Function
End Module
