' Needs the page running (./start.sh); loads tests/data.sql into its database first.
Public Class SampleData
    Public Sub New()
        ' Loads data.sql into the pos database from a path three folders above the test binaries;
        ' as a class fixture, this runs once before the class's tests.
        Dim mysql As Process = Process.Start(New ProcessStartInfo("sh", "-c 'mysql pos < ../../../data.sql'") With {
            .UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        mysql.WaitForExit()
        ' A failed load throws here, so the tests fail instead of running against stale data.
        If mysql.ExitCode <> 0 Then Throw New Exception("mysql could not load data.sql")
    End Sub
End Class

Public Class PageTests
    Implements IClassFixture(Of SampleData)

    ' The page's answer, read as the PDF stand-in writes it: one byte a character.
    Private Shared Function Fetch(ByVal query As String) As String
        Using client As New Net.WebClient
            ' Fixes shop, staff, role and inventory, then adds the test's own query; code page
            ' 28591 maps each byte to one character, the reverse of how the stub encodes.
            Return Text.Encoding.GetEncoding(28591).GetString(client.DownloadData("http://127.0.0.1:8080/Inventory/Report/CRReportReceivePurchase.aspx?DocumentShopID=1&StaffID=2&StaffRoleID=2&InvenID=1&" & query))
        End Using
    End Function

    ' The values a column takes in the PDF, in order.
    Private Shared Function Values(ByVal pdf As String, ByVal column As String) As String
        ' Captures what follows "column: " up to the closing parenthesis of each PDF text string,
        ' joined by spaces.
        Return String.Join(" ", Regex.Matches(pdf, "\(" & column & ": ([^)]*)\)").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    ' Thai as the stand-in writes it: U+0E01..U+0E5B as bytes &HA1..&HFB.
    Private Shared Function Thai(ByVal text As String) As String
        ' Moves characters above U+0E00 down by the same offset the stub uses, so ก (U+0E01)
        ' becomes U+00A1 and other characters are kept.
        Return String.Concat(text.Select(Function(c) If(AscW(c) > &HE00, ChrW(AscW(c) - &HE00 + &HA0), c)))
    End Function

    <Fact>
    Public Sub PrintsReceiveDocumentAsPdf()
        Dim pdf As String = Fetch("DocumentID=2&LangID=1")
        Assert.StartsWith("%PDF-", pdf)
        Assert.Contains("(Report: CRReceivePurchase-EN.rpt)", pdf)
        Assert.Contains("(DocumentNumber: RO-0001)", pdf)
        Assert.Contains("(VendorName: Siam Supply)", pdf)
        Assert.Contains("Document Status : Approved", pdf)
        Assert.Equal("M001 M002 M003 M004", Values(pdf, "MaterialCode"))
        Assert.Equal("200.0000 190.0000 1284.0000 30.5000", Values(pdf, "MaterialNetPrice"))
        ' SubTotal shows eight decimals because it multiplies two four-decimal values, and Decimal
        ' adds their scales; GrandTotal is 1620.5 + 84 = 1704.5.
        Assert.Equal("1630.50000000 10.0000 1620.5000 84.0000 1704.5000", String.Join(" ", {"SubTotal", "Discount", "NetPrice", "TotalVAT", "GrandTotal"}.Select(Function(c) Values(pdf, c))))
    End Sub

    <Fact>
    Public Sub ChoosesTemplateOrWritesTheError()
        ' An unreadable language still gets the English template, and language 3 gets the Thai
        ' one.
        Assert.Contains("(Report: CRReceivePurchase-EN.rpt)", Fetch("DocumentID=2&LangID=x"))
        Assert.Contains("(Report: CRReceivePurchase-TH.rpt)", Fetch("DocumentID=2&LangID=3"))
        ' The page is expected to show the FileNotFoundException the stub's Load throws when a
        ' template file is absent, naming that file.
        Dim page As String = Fetch("DocumentID=1&LangID=1")
        Assert.Contains("FileNotFoundException", page)
        Assert.Contains("CRPurchaseOrder-EN.rpt", page)
        Assert.DoesNotContain("%PDF", Fetch("LangID=1"))
    End Sub

    <Fact>
    Public Sub PrintsCompareFormWithOrderedAmounts()
        Dim pdf As String = Fetch("DocumentID=2&LangID=1&UseCompareForm=1")
        Assert.Contains("(Report: CRReceivePurchase_Compare-EN.rpt)", pdf)
        Assert.Equal("10.0000 4.0000 12.0000 2.0000", Values(pdf, "Amount"))
        ' The second material was ordered 5 and received 4, and the fourth is not on the purchase
        ' order, so it gets 0 from IFNULL.
        Assert.Equal("10.0000 5.0000 12.0000 0.0000", Values(pdf, "POAmount"))
    End Sub

    <Fact>
    Public Sub PrintsThaiFormWithAmountInWords()
        Dim pdf As String = Fetch("DocumentID=2&LangID=2")
        Assert.Contains("(Report: CRReceivePurchase-TH.rpt)", pdf)
        ' 1704.50 in words; Thai() turns the expected text into the byte form Fetch reads back.
        Assert.Contains(Thai("(GrandTotalText: หนึ่งพันเจ็ดร้อยสี่บาทห้าสิบสตางค์)"), pdf)
        Assert.Contains(Thai("Document Status : อนุมัติแล้ว"), pdf)
    End Sub

    <Fact>
    Public Sub ReadsMoneyInThaiWords()
        ' The cases cover the tens rules (21), เอ็ด after hundreds (101), two six-digit groups
        ' (11000001), satang only (0.25), zero, and rounding up (1.255).
        Dim cases As New Dictionary(Of Decimal, String) From {{1234.5D, "หนึ่งพันสองร้อยสามสิบสี่บาทห้าสิบสตางค์"}, {21D, "ยี่สิบเอ็ดบาทถ้วน"},
            {2000000D, "สองล้านบาทถ้วน"}, {0.25D, "ยี่สิบห้าสตางค์"}, {0D, "ศูนย์บาทถ้วน"}, {101D, "หนึ่งร้อยเอ็ดบาทถ้วน"},
            {11000001D, "สิบเอ็ดล้านหนึ่งบาทถ้วน"}, {1.255D, "หนึ่งบาทยี่สิบหกสตางค์"}}
        For Each c As KeyValuePair(Of Decimal, String) In cases
            Assert.Equal(c.Value, pRoMiSeUtil.pRoMiSeUtil.ConvertMoneyToAlphabet(c.Key))
        Next
    End Sub
End Class
