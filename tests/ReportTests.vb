Imports System.IO
Imports System.Net
Imports NUnit.Framework
Imports POSMySQL.POSControl
Imports ClsWebInventory

' Run by "bash start.sh test", which serves the page on tests/data.sql.
Public Class ReportTests
    ''' <summary>
    ''' Fixes staff, role, inventory and shop 1; each request appends LangID and DocumentID.
    ''' </summary>
    Private Const PageUrl As String = "http://127.0.0.1:8080/Inventory/Report/CRReportTransferWithCostDocument.aspx?StaffID=1&StaffRoleID=1&InvenID=1&DocumentShopID=1"

    ' The page's PDF as text, or Nothing when it answers no PDF.
    Private Function ReportText(ByVal langID As Integer, ByVal documentID As Integer) As String
        Dim client As New WebClient
        ' DownloadData throws on an error status, so ReportText returns Nothing only for a
        ' successful answer that is not a PDF.
        Dim pdf As Byte() = client.DownloadData(PageUrl & "&LangID=" & langID & "&DocumentID=" & documentID)
        If client.ResponseHeaders("Content-Type") <> "application/pdf" Then Return Nothing
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, pdf)
        ' Given "-", pdftotext writes the text to standard output, which is read as UTF-8 so the
        ' Thai survives.
        Dim info As New ProcessStartInfo("pdftotext", "-enc UTF-8 " & file & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p As Process = Process.Start(info)
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Test>
    Public Sub ReportAnswersTheDocumentAsPdfInEnglishAndThai()
        Dim english As String = ReportText(1, 1)
        Dim objDB As New CDBUtil
        Dim objCnn = objDB.EstablishConnection()
        ' Counts the server's connections through the test's own connection, which is itself one
        ' of them.
        Dim connections As Func(Of Object) = Function() objDB.List("SELECT COUNT(*) FROM information_schema.PROCESSLIST", objCnn).Rows(0)(0)
        Dim before = connections()
        ' The "Name: value" strings match the lines the stub export writes. SubTotal 455 less a
        ' discount of 5 gives NetPrice 450, and GrandTotal 457 is also expected in Thai words.
        For Each expected As String In {"CRTransferWithCostDocument-EN", "TR-0001", "Jasmine rice", "Fish sauce", "InventoryName: Central Kitchen", "ToInventoryName: Silom Branch",
                "Somchai", "Rakdee", "MaterialNetPrice: 350", "MaterialNetPrice: 107", "SubTotal: 455", "NetPrice: 450", "TotalVAT: 29.9", "GrandTotal: 457", "สี่ร้อยห้าสิบเจ็ดบาทถ้วน", "Siam Foods Co., Ltd."}
            StringAssert.Contains(expected, english)
        Next
        Dim thai As String = ReportText(2, 1)
        ' before is taken after the English request, so an equal count shows the Thai request left
        ' no extra connection open.
        Assert.AreEqual(before, connections(), "the page closes its connection")
        ' With LangID 2 the type and status names come back in Thai; กำลังดำเนินการ is the
        ' Documents.Status text for status 1.
        For Each expected As String In {"CRTransferWithCostDocument-TH", "TR-0001", "DocumentTypeName: ใบโอนสินค้า", "Weekly stock(Document Status : กำลังดำเนินการ)", "Fish sauce", "GrandTotal: 457"}
            StringAssert.Contains(expected, thai)
        Next
    End Sub

    <Test>
    Public Sub ReportAnswersNoPdfForAnUnknownDocument()
        Assert.IsNull(ReportText(1, 99))
        ' The page shows the resultText that LoadDocumentDetail sets for a missing document.
        StringAssert.Contains("Document 99 of shop 1 not found", New WebClient().DownloadString(PageUrl & "&LangID=1&DocumentID=99"))
    End Sub

    <Test>
    Public Sub ConvertMoneyToAlphabetReadsThaiAmounts()
        ' The cases cover เอ็ด and ยี่สิบ, millions, satang alone, zero, and 2.999 rounding up to
        ' whole baht.
        Dim cases As New Dictionary(Of Decimal, String) From {
            {1D, "หนึ่งบาทถ้วน"}, {11D, "สิบเอ็ดบาทถ้วน"}, {21D, "ยี่สิบเอ็ดบาทถ้วน"}, {101D, "หนึ่งร้อยเอ็ดบาทถ้วน"}, {1000001D, "หนึ่งล้านเอ็ดบาทถ้วน"},
            {12345.5D, "หนึ่งหมื่นสองพันสามร้อยสี่สิบห้าบาทห้าสิบสตางค์"}, {0D, "ศูนย์บาทถ้วน"}, {0.25D, "ยี่สิบห้าสตางค์"}, {2.999D, "สามบาทถ้วน"}}
        For Each amount As Decimal In cases.Keys
            Assert.AreEqual(cases(amount), pRoMiSeUtil.pRoMiSeUtil.ConvertMoneyToAlphabet(amount), amount.ToString())
        Next
    End Sub

    <Test>
    Public Sub LookupsAnswerFalseForAMissingRow()
        Dim objDB As New CDBUtil
        Dim objCnn = objDB.EstablishConnection()
        Dim resultText As String = ""
        ' Each lookup with ID 99 answers False. Each one overwrites resultText, so the final check
        ' sees CompanyInfo's message.
        Assert.IsFalse(Shops.InventoryDefault(objDB, objCnn, 99, New List(Of Shop_Data), resultText))
        Assert.IsFalse(Shops.ShopInfo(objDB, objCnn, 99, Nothing, resultText))
        Assert.IsFalse(Vendors.VendorInfo(objDB, objCnn, 99, 2, Nothing, resultText))
        Assert.IsFalse(Staffs.StaffInfo(objDB, objCnn, 99, Nothing, resultText))
        Assert.IsFalse(Company.CompanyInfo(objDB, objCnn, 99, Nothing, resultText))
        StringAssert.Contains("not found", resultText)
    End Sub
End Class
