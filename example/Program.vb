''' <summary>
''' Does the host's part for one print: store code, bill date (yyyy-MM-dd), series, number, type and
''' folder come from the arguments, and what CreatePrint returns goes to standard output.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim print As IBillPrint = New Fennoren.Bill.Transaction.Bellalor
        print.StoreCode = CInt(args(0))
        print.TransactionDate = Date.ParseExact(args(1), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        print.TransactionSeries = args(2)
        print.TransactionNumber = CInt(args(3))
        print.Type = args(4)
        print.FilePath = args(5)
        Console.WriteLine(print.CreatePrint())
    End Sub
End Module
