' Stand-in for the maker's bill-print library: the bill's header and lines as XML, the store's text
' above and below the items, and the cash drawer's kick sequence, read from MariaDB.
Namespace Web.Util4BillPrint
    Public Class BillPrintHelper
        Private Const BillKey As String = " WHERE BillDate = @BDate AND BillSeries = @BSeries AND BillNumber = @BNumber AND StoreCode = @SCode"

        Public Shared Function GetBillCopyHeader4Print(ByVal con As DbConnection, ByVal params As Hashtable, ByVal printFormat As Integer) As String
            Return BillXml(con, params, "BillHeader", "SELECT DATE_FORMAT(BillDate, '%d/%m/%Y') AS BillDate, TotalVAT, ROD, BalancePaid, CustomerName, UserName FROM BillHeaders" & BillKey)
        End Function

        Public Shared Function GetBillCopyDetail4Print(ByVal con As DbConnection, ByVal params As Hashtable, ByVal printFormat As Integer) As String
            Return BillXml(con, params, "Product", "SELECT ProductCode, ProductName, Quantity, Rate, Amount, IFNULL(DATE_FORMAT(ExpiryDate, '%d/%m/%Y'), '') AS ExpiryDate, " &
                           "TaxSymbol, Tax, PDiscountAmt, MRP, TransactionAmount FROM BillLines" & BillKey & " ORDER BY LineNumber")
        End Function

        ''' <summary>ESC p m t1 t2: m 0 kicks the drawer on pin 2 (drawer 1), m 1 the one on pin 5 (drawer 2),
        ''' for 50 ms on and 240 ms off.</summary>
        Public Shared Function GetCashDrawerSeq(ByVal drawer As String) As String
            Return Chr(27) & "p" & (CInt(drawer) - 1) & Chr(25) & Chr(120)
        End Function

        Public Shared Function GetBillItemHeader(ByVal storeCode As Integer, ByVal con As DbConnection) As String
            Return Convert.ToString(Helper.Scalar(con, Nothing, "SELECT ItemHeader FROM Stores WHERE StoreCode = @p0", storeCode))
        End Function

        Public Shared Function GetBillItemFooter(ByVal storeCode As Integer, ByVal con As DbConnection) As String
            Return Convert.ToString(Helper.Scalar(con, Nothing, "SELECT ItemFooter FROM Stores WHERE StoreCode = @p0", storeCode))
        End Function

        ''' <summary>The rows of the bill that params names, as one element each under BillInfo, a column an attribute.</summary>
        Private Shared Function BillXml(ByVal con As DbConnection, ByVal params As Hashtable, ByVal elementName As String, ByVal sql As String) As String
            Dim doc As New XmlDocument
            doc.LoadXml("<BillInfo/>")
            Using cmd As DbCommand = con.CreateCommand
                cmd.CommandText = sql
                For Each key As String In {"BDate", "BSeries", "BNumber", "SCode"}
                    cmd.Parameters.Add(Factory.CreateParameter(con, "@" & key, params(key)))
                Next
                Using reader As DbDataReader = cmd.ExecuteReader
                    Do While reader.Read
                        Dim row As XmlElement = doc.DocumentElement.AppendChild(doc.CreateElement(elementName))
                        For i As Integer = 0 To reader.FieldCount - 1
                            row.SetAttribute(reader.GetName(i), Convert.ToString(reader(i), CultureInfo.InvariantCulture))
                        Next
                    Loop
                End Using
            End Using
            Return doc.OuterXml
        End Function
    End Class
End Namespace
