' Stand-in for the point-of-sale program's plug-in interface: the host sets these properties on a
' bill-print class such as Bellalor and calls CreatePrint.
Namespace Shopaid.Interfaces
    Public Interface IBillPrint
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property Type() As String
        Property FilePath() As String
        Property Mode() As String
        Function CreatePrint() As Object
    End Interface
End Namespace
