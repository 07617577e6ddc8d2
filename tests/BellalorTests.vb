''' <summary>
''' Each test starts from one bill of store 7 in the database, changes what it needs, sets a Bellalor
''' through IBillPrint as the host does, calls CreatePrint and reads the file it wrote.
''' </summary>
Public Class BellalorTests
    ''' <summary>
    ''' Each test reads its result from PrintFile in this temp folder, and expects CreatePrint to
    ''' write bill A/123 there, as the "Invoice#:A123" line shows.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "bellalor-tests")
    Private Shared ReadOnly PrintFile As String = Path.Combine(Folder, "A123.txt")
    ''' <summary>
    ''' Print and InsertForBill share this date, so the properties set on Bellalor and the inserted
    ''' rows match the key BillXml filters on: date, series, number and store.
    ''' </summary>
    Private Shared ReadOnly BillDate As New Date(2026, 12, 15)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from the same data: all six
    ''' tables emptied, then one store, one bill with three lines and two payments.
    ''' </summary>
    Public Sub New()
        For Each table In {"Stores", "Setup", "OptionValues", "BillHeaders", "BillLines", "BillPayments"}
            Exec("DELETE FROM " & table)
        Next
        ' The old output is removed so that, if CreatePrint writes nothing, ReadAllLines fails
        ' instead of reading a stale file.
        If File.Exists(PrintFile) Then File.Delete(PrintFile)
        Insert("Setup", "Client Co")
        Insert("Stores", 7, "Bellalor Shoes", "1 Main St", 3, "Chennai", "600001", "044-1234", "TIN9", "CST8", "DL7", "-- items --", "-- end --")
        InsertForBill("BillHeaders", 12.5, 0.25, 0.5, "Ravi Kumar", "clerk1")
        InsertForBill("BillLines", 1, "P1001", "Walking Shoes Deluxe", 2, 100, 200, New Date(2027, 6, 30), "V", 5, 0, 110, 200)
        InsertForBill("BillLines", 2, "P2002", "Socks", 1, 99.5, 99.5, DBNull.Value, "V", 5, 0, 99.5, 99.5)
        ' This line has a negative quantity and amount and no expiry date, which the expected
        ' output shows as "-1 50.00 -50.00".
        InsertForBill("BillLines", 3, "P3003", "Loyalty", -1, 50, -50, DBNull.Value, "", 0, 0, 50, -50)
        ' 1234.5 is expected back with a group separator, as "Cash:1,234.50".
        InsertForBill("BillPayments", 1, "Cash", 1234.5)
        InsertForBill("BillPayments", 2, "Card", 65)
    End Sub

    <Fact>
    Public Sub BillPrintsTheWholeInvoice()
        ' "1" is what CreatePrint is expected to return when it has written the file. In the item
        ' lines, "P1001" keeps its first three characters and the name is cut or padded to 15
        ' right-aligned characters, so "Walking Shoes Deluxe" prints as "Walking Shoes D".
        Assert.Equal("1", Print("Bill"))
        Assert.Equal({
            Chr(27) & "G             Bellalor Shoes",
            "               1 Main St,",
            "             Chennai-600001,",
            "              PH: 044-1234",
            "           TIN#TIN9,CST:CST8",
            "               CIN NO.DL7",
            "                 Invoice",
            "               -----------",
            "Invoice#:A123            Date: 15/12/2026",
            New String("-"c, 40),
            "I.No Description  Qty     Rate   Amount",
            New String("-"c, 40),
            "-- items --",
            "",
            "P10 Walking Shoes D   2   100.00   200.00",
            "P20           Socks   1    99.50    99.50",
            "P30         Loyalty  -1    50.00   -50.00",
            "-- end --",
            New String("*"c, 40),
            "VAT:12.50            3 Total:     299.50",
            New String("*"c, 40),
            "                             Round:0.25",
            "TenderDetails:-           Balance: 0.50",
            "Cash:1,234.50",
            "Card:65.00",
            "E & OE",
            "",
            "Ravi Kumar",
            "Head Office:12,Sample Road,",
            "Sample Nagar,Sample City-600 000",
            "Feedback:store-feedback.example",
            "",
            "bellalor....60 Year helping travel better",
            "*Conditions Apply",
            "You were Served by :clerk1"}, File.ReadAllLines(PrintFile))
    End Sub

    <Fact>
    Public Sub OtherTypesPrintTaxInvoiceAndABareTenderLineWithoutBalance()
        ' With BalancePaid at 0, the tender line is expected to be only "TenderDetails:-", with no
        ' Balance text.
        Exec("UPDATE BillHeaders SET BalancePaid = @p0", 0)
        Assert.Equal("1", Print("Copy"))
        Dim lines = File.ReadAllLines(PrintFile)
        ' Index 6 is the title, after the six store lines.
        Assert.Equal("               TAX INVOICE", lines(6))
        Assert.Contains("TenderDetails:-", lines)
    End Sub

    ''' <summary>
    ''' Only the first row opens the drawer: option 91 "1", option 154 "0", option 92 set, and type
    ''' "Bill". Each other row changes just one of these.
    ''' </summary>
    <Theory>
    <InlineData("1", "0", "2", "Bill", True)>
    <InlineData("0", "0", "2", "Bill", False)>
    <InlineData("1", "1", "2", "Bill", False)>
    <InlineData("1", "0", "", "Bill", False)>
    <InlineData("1", "0", "2", "BillCopy", False)>
    Public Sub CashDrawerOpensFirstOnlyWhenTheOptionsAskForItAndNotForACopy(ByVal option91 As String, ByVal option154 As String, ByVal option92 As String, ByVal type As String, ByVal opens As Boolean)
        Insert("OptionValues", 2, 91, 7, option91)
        Insert("OptionValues", 2, 154, 7, option154)
        Insert("OptionValues", 2, 92, 7, option92)
        Assert.Equal("1", Print(type))
        Dim lines = File.ReadAllLines(PrintFile)
        ' The expected kick is GetCashDrawerSeq("2"): m = CInt("2") - 1 = 1, giving ESC "p1" and
        ' then the two timing characters.
        Assert.Equal(opens, lines(0) = Chr(27) & "p1" & Chr(25) & Chr(120))
        ' When the kick is printed, it pushes the ESC G brand line down from index 0 to index 1.
        Assert.StartsWith(Chr(27) & "G", lines(If(opens, 1, 0)))
    End Sub

    <Fact>
    Public Sub EmptyBrandNamePrintsTheClientName()
        ' With an empty brand name, the first line falls back to ClientName from Setup.
        Exec("UPDATE Stores SET StoreBrandName = @p0", "")
        Assert.Equal("1", Print("Bill"))
        Assert.Equal(Chr(27) & "G               Client Co", File.ReadAllLines(PrintFile)(0))
    End Sub

    <Fact>
    Public Sub UnknownStoreReturnsTheErrorText()
        ' Store 99 has no Stores row, so CreatePrint returns error text instead of "1".
        Dim result As Object = Print("Bill", 99)
        Assert.EndsWith("ssp_GetStoreDetails4PrintOut - Error For Bellalor : 8", CStr(result))
    End Sub

    Private Shared Function Print(ByVal type As String, Optional ByVal storeCode As Integer = 7) As Object
        Dim billPrint As IBillPrint = New Bellalor
        billPrint.StoreCode = storeCode
        billPrint.TerminalNumber = 1
        billPrint.TransactionDate = BillDate
        billPrint.TransactionSeries = "A"
        billPrint.TransactionNumber = 123
        billPrint.Type = type
        billPrint.FilePath = Folder
        billPrint.Mode = "Print"
        Return billPrint.CreatePrint()
    End Function

    ''' <summary>A row of the test bill: store 7, its date, series A and number 123, then the values.</summary>
    Private Shared Sub InsertForBill(ByVal table As String, ByVal ParamArray values() As Object)
        Insert(table, New Object() {7, BillDate, "A", 123}.Concat(values).ToArray)
    End Sub

    Private Shared Sub Insert(ByVal table As String, ByVal ParamArray values() As Object)
        ' VALUES is positional, so the arguments must follow the table's column order. The
        ' placeholders @p0, @p1, ... match the names Exec gives its parameters.
        Exec("INSERT INTO " & table & " VALUES (" & String.Join(", ", values.Select(Function(value, i) "@p" & i)) & ")", values)
    End Sub

    Private Shared Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        ' Each statement opens and disposes its own connection.
        Using con = Helper.GetConnection, cmd = con.CreateCommand
            con.Open()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.Add(Fennoren.Shopaid.Data4Sql.Factory.CreateParameter(con, "@p" & i, values(i)))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
