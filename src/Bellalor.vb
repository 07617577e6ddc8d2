' Builds a plain-text bill for one transaction, sized for a 40-column printer, and writes it to a
' .txt file in the configured folder. The host sets the transaction properties and then calls
' CreatePrint. CreatePrint opens a connection, reads the bill header and items as XML through
' BillPrintHelper, and reads store details and payments through stored procedures. It then writes
' the store header, item lines, totals, tenders and footer in that order. The properties, the
' connection and the result string live in fields shared by the properties and CreatePrint.
Imports Fennoren.Web.Help
Imports Fennoren.Web.Util4BillPrint
Imports System.Data
Imports System.Data.Common
Imports System.Text
Imports System.Xml
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Shopaid.Data4Sql
Imports System.IO
Public Class Bellalor
    Implements IBillPrint

    ''' <summary>
    ''' Backing fields for the IBillPrint properties, filled by the host before CreatePrint reads
    ''' them.
    ''' </summary>
    Dim Print_StoreCode, Print_TerminalNumber, Print_TransactionNumber As Integer
    Dim Print_TransactionDate As Date
    Dim Print_TransactionSeries, Print_Type, Print_FilePath, Print_Mode As String
    ''' <summary>
    ''' CreatePrint returns this field, which starts as "1" and is replaced by an error text when a
    ''' step throws.
    ''' </summary>
    Dim PrintResult As String = "1"
    Dim Con As DbConnection
    Dim Cmd As DbCommand
    Dim ParentFolderName As String
    Dim ParamTable As Hashtable
    ''' <summary>
    ''' Returns PrintResult rather than throwing, so every failure reaches the caller as text. The
    ''' output lines are written strictly top to bottom, so moving a block changes its place on the
    ''' printed bill.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Shopaid.Interfaces.IBillPrint.CreatePrint
        'Declare the variables ===================================================================================================
        Dim ForCounter As Integer = 0
        Dim LineWidth As Integer = 40
        Dim PrintLine, Item_Header, Item_Footer, CashDrawerSQ, Expiry_Date As String
        Dim Total_Amount As Double
        PrintLine = ""
        Dim PrintStep As String
        Dim Packs As Integer = 0
        Dim Services_Amount As Double = 0
        Dim CashDrawerNum, ProdCode As String
        Dim ExpiryParts() As String
        Dim Product_Qty As Integer = 0
        Dim Product_Discount As Double = 0
        Dim Loyalty_Amount As Double = 0
        Dim FileName, FullFileName, Bill_Title As String
        Dim myStream1 As FileStream = Nothing
        '==========================================================================================================================
        Try
            ' PrintStep is a step marker, not a value: it is reassigned before each stage so
            ' the error text built in the Catch shows which stage failed.
            PrintStep = "1"
            ' CreateDirectory builds any missing parent folders too, so the FileStream opened
            ' later has a folder to write into.
            If Not Directory.Exists(Print_FilePath) Then Directory.CreateDirectory(Print_FilePath)
            ' The title printed below: "Bill" gives "Invoice" and every other value "TAX INVOICE".
            ' Type keeps the value the host set, for the copy and test print checks.
            If Print_Type = "Bill" Then
                Bill_Title = "Invoice"
            Else
                Bill_Title = "TAX INVOICE"
            End If
            'Open connection
            PrintStep = "2"
            Con = Helper.GetConnection
            ' Opens the connection only if it is not already open; the helper calls, option reads
            ' and the payments command all use this Con.
            If Con.State <> ConnectionState.Open Then Con.Open()
            PrintStep = "3"
            'Get the BillPrintData
            ParamTable = New Hashtable
            ' These four keys match the parameter names the payments procedure receives further
            ' down, so both reads select the same transaction.
            ParamTable.Add("BDate", Print_TransactionDate)
            ParamTable.Add("BSeries", Print_TransactionSeries)
            ParamTable.Add("BNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)
            'Get the BillPrint Header
            PrintStep = "4"
            Dim BillCopyData, BillCopyItemData As String
            BillCopyData = BillPrintHelper.GetBillCopyHeader4Print(Con, ParamTable, 2)
            PrintStep = "5"
            BillCopyItemData = BillPrintHelper.GetBillCopyDetail4Print(Con, ParamTable, 2)
            Dim HeaderDocument As New XmlDocument
            HeaderDocument.LoadXml(BillCopyData)
            Dim ItemDocument As New XmlDocument
            ItemDocument.LoadXml(BillCopyItemData)
            PrintStep = "6"
            Dim XHeader As XmlNode
            Dim XProducts As XmlNodeList
            FileName = Print_TransactionSeries & Print_TransactionNumber
            ' The leading "//" finds BillHeader anywhere in the document. If no node matches,
            ' XHeader is Nothing and the first attribute read on it throws, which is reported
            ' under the step current at that point.
            XHeader = HeaderDocument.DocumentElement.SelectSingleNode("//BillInfo/BillHeader")
            XProducts = ItemDocument.DocumentElement.SelectNodes("//BillInfo/Product")

            PrintStep = "7"
            Dim ResultData, xFranName As String
            Dim xStore As XmlNode
            ' The store procedure returns text. Only a result containing the StoreDetails element
            ' is parsed; anything else is rethrown with the procedure name appended and reported
            ' at step "8".
            ResultData = Fennoren.Web.Help.Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Print_StoreCode)
            PrintStep = "8"
            If ResultData.Contains("<StoreDetails>") Then
                Dim xDoc As New XmlDocument
                xDoc.LoadXml(ResultData)
                xStore = xDoc.DocumentElement.SelectSingleNode("//StoreDetails/Store")
            Else
                Throw New ApplicationException(ResultData & " - ssp_GetStoreDetails4PrintOut")
            End If
            PrintStep = "9"
            ' An empty StoreBrandName makes the header fall back to the client name from Setup.
            If xStore.Attributes("StoreBrandName").Value <> String.Empty Then
                xFranName = xStore.Attributes("StoreBrandName").Value
            Else
                xFranName = Setup.GetClientName(Con)
            End If
            PrintStep = "11"
            ' The name is the series followed by the number, so series "A" and number 12 give
            ' "A12.txt". FileMode.Create replaces an earlier file of the same name.
            FullFileName = Print_FilePath & "\" & FileName & ".txt"
            myStream1 = New FileStream(FullFileName, FileMode.Create, FileAccess.Write, FileShare.Write)
            Dim file As New StreamWriter(myStream1)

            PrintStep = "12"
            ' The cash drawer sequence is written first, ahead of the header. This happens only
            ' when Type is neither copy value, option 91 equals 1, option 154 equals 0 and option
            ' 92 is not empty. ForCounter holds the option value here before it is reused as a
            ' loop counter.
            If Type <> "BillCopy" And Type <> "InvoiceCopy" Then
                ForCounter = Helper.GetOptionValue(2, 91, Print_StoreCode, Con, Nothing)
                If ForCounter = 1 Then
                    If Helper.GetOptionValue(2, 154, Print_StoreCode, Con, Nothing) = 0 Then
                        CashDrawerNum = Helper.GetOptionValue(2, 92, Print_StoreCode, Con, Nothing)
                        If CashDrawerNum <> "" Then
                            CashDrawerSQ = BillPrintHelper.GetCashDrawerSeq(CashDrawerNum)
                            file.WriteLine(CashDrawerSQ)
                        End If
                    End If
                End If
            End If
            ' Centring uses LineWidth/2 + length/2 as the padded width. The Double result is
            ' rounded to an Integer, so a 7-character "Invoice" gives 23.5, rounded to 24, which
            ' is 17 spaces. The ESC character and "G" are sent just before the brand name.
            file.WriteLine(Chr(27) & "G" & xFranName.PadLeft(LineWidth / 2 + (xFranName.Length / 2)))

            PrintStep = "13"
            Dim sb2 As New StringBuilder
            If xStore.Attributes("Address1").Value <> "" Then
                sb2.Append(xStore.Attributes("Address1").Value & ",")
            End If
            file.WriteLine(sb2.ToString.PadLeft(LineWidth / 2 + (sb2.ToString.Length / 2)))

            sb2 = New StringBuilder
            ' CityName is added only when the City attribute is not 0. The pincode follows with a
            ' leading dash and a trailing comma.
            If xStore.Attributes("City").Value <> 0 Then
                sb2.Append(xStore.Attributes("CityName").Value)
            End If
            If xStore.Attributes("Pincode").Value <> "" Then
                sb2.Append("-" & xStore.Attributes("Pincode").Value & ",")
            End If
            file.WriteLine(sb2.ToString.PadLeft(LineWidth / 2 + (sb2.ToString.Length / 2)))

            sb2 = New StringBuilder
            If xStore.Attributes("LandLine").Value <> "" Then
                sb2.Append("PH: " & xStore.Attributes("LandLine").Value)
            End If
            file.WriteLine(sb2.ToString.PadLeft(LineWidth / 2 + (sb2.ToString.Length / 2)))
            PrintStep = "14"
            sb2 = New StringBuilder
            sb2.Append("TIN#")
            ' In VB a string compared with Nothing matches the empty string, so the TIN and CST
            ' numbers are added only when present. The "TIN#" and "CST:" labels are printed either
            ' way.
            If xStore.Attributes("TINNumber").Value <> Nothing Then
                sb2.Append(xStore.Attributes("TINNumber").Value & ",")
            End If
            sb2.Append("CST:")
            If xStore.Attributes("CSTNumber").Value <> Nothing Then
                sb2.Append(xStore.Attributes("CSTNumber").Value)
            End If
            file.WriteLine(sb2.ToString.PadLeft(LineWidth / 2 + (sb2.ToString.Length / 2)))

            PrintStep = "15"
            sb2 = New StringBuilder
            sb2.Append("CIN NO.")
            If xStore.Attributes("DLNumber").Value <> Nothing Then
                sb2.Append(xStore.Attributes("DLNumber").Value)
            End If
            file.WriteLine(sb2.ToString.PadLeft(LineWidth / 2 + (sb2.ToString.Length / 2)))

            file.WriteLine(Bill_Title.PadLeft(LineWidth / 2 + (Bill_Title.Length / 2)))

            ' Fifteen spaces and then eleven dashes (15 to 25 inclusive) fill columns 16 to 26.
            ' That underlines "TAX INVOICE", whose centred width is 25.5, rounded to 26.
            file.Write("".PadLeft(15))
            For ForCounter = 15 To 25
                file.Write("-")
            Next
            file.WriteLine()

            sb2 = New StringBuilder
            ' "Date: ".PadLeft(17) puts 11 spaces before the label, separating it from the invoice
            ' number.
            sb2.Append("Invoice#:" & FileName & " " & "Date: ".PadLeft(17) & XHeader.Attributes("BillDate").Value)
            file.WriteLine(sb2)
            PrintStep = "16"
            Dim TaxTable As New Hashtable
            For ForCounter = 1 To LineWidth
                file.Write("-")
            Next
            file.WriteLine()
            PrintStep = "17"
            ' PadLeft never cuts text, so "Description".PadLeft(3) stays whole. The heading comes
            ' to 39 characters: 5, 12, 5, 8 and 9.
            PrintLine = PrintLine & "I.No "
            PrintLine = PrintLine & "Description".PadLeft(3) & " "
            PrintLine = PrintLine & "Qty".PadLeft(4) & " "
            PrintLine = PrintLine & "Rate".PadLeft(8)
            PrintLine = PrintLine & "Amount".PadLeft(9)
            file.WriteLine(PrintLine)
            PrintStep = "18"
            Dim strBarCodes() As String
            ' A Type starting with "Tes" is split on "|" into a product code and a quantity, and
            ' Type is then set to "TestPrint". A Type shorter than three characters, or one with
            ' no second part, throws, and the failure is reported at step "18".
            If Print_Type.Substring(0, 3) = "Tes" Then
                strBarCodes = Print_Type.Split("|")
                ProdCode = strBarCodes(0)
                Product_Qty = Convert.ToInt32(strBarCodes(1))
                Type = "TestPrint"
            End If
            PrintStep = "19"
            For ForCounter = 1 To LineWidth
                file.Write("-")
            Next
            PrintStep = "20"
            file.WriteLine()
            Item_Header = BillPrintHelper.GetBillItemHeader(Print_StoreCode, Con)
            If Item_Header <> "" Then
                file.WriteLine(Item_Header)
                file.WriteLine("")
            End If
            PrintStep = "21"
            ' Val reads the leading number of each text value, so a non-numeric quantity counts as
            ' 0. Zero-quantity lines are printed but add to neither total.
            For Each xNode As XmlNode In XProducts
                'Write Products Info
                If Val(xNode.Attributes("Quantity").Value) > 0 Then
                    ' Only positive-quantity lines feed Total_Amount and Packs. Negative
                    ' quantities are summed separately into Loyalty_Amount.
                    Total_Amount += xNode.Attributes("Amount").Value
                    Packs += Val(xNode.Attributes("Quantity").Value)
                End If
                'Checking Loyalty Products
                If Val(xNode.Attributes("Quantity").Value) < 0 Then
                    Loyalty_Amount += Val(xNode.Attributes("Amount").Value)
                End If
                'Holding Days Calculation
                If xNode.Attributes("ExpiryDate").Value <> "" Then
                    ' Keeps the second slash-separated part and the last two characters of the
                    ' third. A value with fewer than three parts throws at this line.
                    ExpiryParts = xNode.Attributes("ExpiryDate").Value.Split("/")
                    Expiry_Date = ExpiryParts(1) & "/" & Right(ExpiryParts(2), 2)
                End If

                PrintStep = "22"
                Dim sb As New StringBuilder
                ' Column widths are 3+1, 15+1, 3+1, 8+1 and 8. Left after PadLeft right-aligns
                ' short names and keeps the first 15 characters of long ones.
                sb.Append(Left(xNode.Attributes("ProductCode").Value, 3) & " ")
                sb.Append(Left(xNode.Attributes("ProductName").Value.PadLeft(15), 15) & " ")
                sb.Append(Left(xNode.Attributes("Quantity").Value.PadLeft(3), 3) & " ")
                sb.Append(Left(Format(xNode.Attributes("Rate").Value, "FIXED").PadLeft(8), 8) & " ")
                sb.Append(Left(Format(xNode.Attributes("Amount").Value, "FIXED").PadLeft(8), 8))
                file.WriteLine(sb.ToString)
                PrintStep = "23"
                If xNode.Attributes("TaxSymbol").Value <> "" Then
                    ' Only the first Tax value seen for each TaxSymbol is kept; later lines with
                    ' the same symbol are skipped.
                    If Not TaxTable.ContainsKey(xNode.Attributes("TaxSymbol").Value) Then
                        TaxTable.Add(xNode.Attributes("TaxSymbol").Value, xNode.Attributes("Tax").Value)
                    End If

                End If
                PrintStep = "24"
                Product_Discount += CDbl(xNode.Attributes("PDiscountAmt").Value)
                ' Each line adds MRP × Quantity − TransactionAmount. MRP 100, quantity 2 and
                ' transaction amount 180 add 20.
                Services_Amount += CDbl(xNode.Attributes("MRP").Value * xNode.Attributes("Quantity").Value) - CDbl(xNode.Attributes("TransactionAmount").Value)
            Next

            PrintStep = "25"
            Item_Footer = BillPrintHelper.GetBillItemFooter(Print_StoreCode, Con)
            If Item_Footer <> "" Then
                file.WriteLine(Item_Footer)
            End If
            PrintStep = "26"
            For ForCounter = 1 To LineWidth
                file.Write("*")
            Next
            file.WriteLine()
            PrintStep = "27"
            ' Packs is the sum of positive quantities. It is padded to 13 columns, and the total
            ' is padded to 11 columns with two decimals.
            file.WriteLine("VAT:" & XHeader.Attributes("TotalVAT").Value & Packs.ToString.PadLeft(13) & " Total:" & Format(Total_Amount, "FIXED").PadLeft(11))
            For ForCounter = 1 To LineWidth
                file.Write("*")
            Next
            PrintStep = "TotalProdDiscount"
            file.WriteLine()
            ' "Round:" is 6 characters, padded to 35, so the ROD value starts at column 36.
            file.WriteLine("Round:".PadLeft(35) & XHeader.Attributes("ROD").Value)
            ' CDbl throws on an empty BalancePaid. The balance is shown only when it is non-zero.
            If CDbl(XHeader.Attributes("BalancePaid").Value) <> 0 Then
                file.WriteLine("TenderDetails:-" & "Balance: ".PadLeft(20) & XHeader.Attributes("BalancePaid").Value)
            Else
                file.WriteLine("TenderDetails:-")
            End If

            ' Reads payments with the same date, series, number and store keys. The command and
            ' adapter are disposed before the rows are printed. With no rows, nothing follows
            ' "TenderDetails:-".
            Using dtPayments As New DataTable
                Using payCmd As DbCommand = Con.CreateCommand
                    With payCmd
                        Using da As DbDataAdapter = Helper.GetDataAdapter()
                            .CommandText = "ssp_BillPayments4Print"
                            .CommandType = CommandType.StoredProcedure
                            .Parameters.Add(Factory.CreateParameter(Con, "BDate", Print_TransactionDate))
                            .Parameters.Add(Factory.CreateParameter(Con, "BSeries", Print_TransactionSeries))
                            .Parameters.Add(Factory.CreateParameter(Con, "BNumber", Print_TransactionNumber))
                            .Parameters.Add(Factory.CreateParameter(Con, "SCode", Print_StoreCode))
                            da.SelectCommand = payCmd
                            da.Fill(dtPayments)
                        End Using
                    End With
                End Using
                For PaymentLoop As Integer = 0 To dtPayments.Rows.Count - 1
                    ' "##,##0.00" groups thousands and keeps two decimals, so 1234.5 prints as
                    ' 1,234.50.
                    file.WriteLine(dtPayments.Rows(PaymentLoop)("PaymentMode") & ":" & Format(dtPayments.Rows(PaymentLoop)("Amount"), "##,##0.00"))
                Next
            End Using

            ' The vbCrLf adds a blank line after the text, because WriteLine ends the line again.
            file.WriteLine("E & OE" & vbCrLf)
            ' Left cuts the customer name to the 40-column line width.
            file.WriteLine(Left(XHeader.Attributes("CustomerName").Value, LineWidth))  'Test For Customer Name
            file.WriteLine("Head Office:12,Sample Road,")
            file.WriteLine("Sample Nagar,Sample City-600 000")
            file.WriteLine("Feedback:store-feedback.example" & vbCrLf)
            file.WriteLine("bellalor....60 Year helping travel better")
            file.WriteLine("*Conditions Apply")
            file.WriteLine("You were Served by :" & XHeader.Attributes("UserName").Value)
            ' Closing the writer flushes its buffered text into myStream1 before the stream itself
            ' is closed.
            file.Close()
            myStream1.Close()
        Catch ex As Exception
            ' The message ends with the PrintStep value, so the failing stage can be told from the
            ' returned text.
            PrintResult = Helper.FormatErrorMessage(ex, ErrorMsgFormat.FullException) & " - Error For Bellalor : " & PrintStep
        Finally
            ' A print that fails after the file is opened still releases it.
            If myStream1 IsNot Nothing Then myStream1.Close()
        End Try
        Return PrintResult
    End Function

#Region "IBillPrint Implementations"


    ''' <summary>
    ''' The properties in this region only store and return their Print_ fields. CreatePrint reads
    ''' the store code, date, series, number, Type and file path from those fields, so they must be
    ''' set before it is called.
    ''' </summary>
    Public Property StoreCode() As Integer Implements Shopaid.Interfaces.IBillPrint.StoreCode
        Get

            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)

            Print_StoreCode = value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Shopaid.Interfaces.IBillPrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property

    Public Property TransactionDate() As Date Implements Shopaid.Interfaces.IBillPrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property

    Public Property TransactionNumber() As Integer Implements Shopaid.Interfaces.IBillPrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements Shopaid.Interfaces.IBillPrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property

    ''' <summary>
    ''' CreatePrint also sets this property to "TestPrint" on a test print. After that, Print_Type
    ''' holds that value rather than the barcode text the host passed.
    ''' </summary>
    Public Property Type() As String Implements Shopaid.Interfaces.IBillPrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property

    Public Property FilePath() As String Implements Shopaid.Interfaces.IBillPrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property

    Public Property Mode() As String Implements Shopaid.Interfaces.IBillPrint.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property

#End Region

End Class
