Imports System
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports Microsoft.VisualBasic
Imports POSMySQL.POSControl
Imports POSInventoryPOROModule
Imports pRoMiSeLanguage
Imports pRoMiSeLanguage.Language_Data
Imports System.Globalization
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI


Partial Class Inventory_Report_CRReportTransferWithCostDocument
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Declaration"
    ''' <summary>
    ''' Owns the database access helper; Page_Load uses it to open objCnn, and it is passed into
    ''' every lookup below.
    ''' </summary>
    Dim objDB As CDBUtil = New CDBUtil
    ''' <summary>
    ''' Opened at the start of Page_Load and closed in its Finally block, so every lookup in
    ''' GenarateDataset runs on this one connection.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    ''' <summary>
    ''' Filled by LoadNewDocument through objInv. GenarateDataset reads all header, detail and
    ''' summary values from it, so it must be loaded before the dataset is built.
    ''' </summary>
    Dim docData As Document_Data
    ''' <summary>
    ''' Built in Page_Load from the open connection, staff, inventory and language. It needs objCnn
    ''' to be open before LoadNewDocument is called.
    ''' </summary>
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Invariant culture, so the month names and digits in formatted dates do not follow the
    ''' server's regional settings.
    ''' </summary>
    Dim InvC As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' Replaced in Page_Load by the InvenID query value. It also keys the company lookup that fills
    ''' the company profile table.
    ''' </summary>
    Dim InvId As Integer = 1
    Dim toInvID As Integer = 0
    ''' <summary>
    ''' Defaults for language, staff and role. Page_Load replaces each one only when its query value
    ''' is present and numeric.
    ''' </summary>
    Dim langID As Integer = 1
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2
    Dim ListLangData As New List(Of Language_Data)
    Dim pms_url As String = ""
    Dim msgSave As String = ""
    Dim msgApprove As String = ""
    Dim msgCancel As String = ""
    Dim msgDelete As String = ""
    ''' <summary>
    ''' Default document type values; a numeric DocumentTypeID or TranferDocumentTypeID in the query
    ''' string overrides them.
    ''' </summary>
    Dim DocumentTypeID As Integer = 25
    Dim TranferDocumentTypeID As Integer = 3
    ''' <summary>
    ''' Reused as output targets. Each lookup in GenarateDataset overwrites the previous contents,
    ''' so every value is copied into the row before the next call.
    ''' </summary>
    Dim venData As ClsWebInventory.Vendor_Data
    Dim staffData As ClsWebInventory.Staff_Data
    Dim companyData As ClsWebInventory.Company_Data
    Dim shopData As ClsWebInventory.Shop_Data
    ''' <summary>
    ''' Receives the result text from every vendor, shop, staff and company lookup in
    ''' GenarateDataset; each call overwrites it.
    ''' </summary>
    Dim strResultText As String = ""
    ''' <summary>
    ''' Set in Page_Init, before Page_Load runs, and loaded by the report engine there.
    ''' </summary>
    Dim crPath As String
    Dim docHeader As String

#End Region

#Region "Event"
    ''' <summary>
    ''' Chooses the report layout file before Page_Load needs it. The chosen file depends on LangID
    ''' alone: 2 gives the TH layout and any other value gives the EN one, while viewRPT has no
    ''' effect on the path.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        If (Request.QueryString("LangID") <> 2) Then
            If Request.QueryString("viewRPT") = 1 Then
                crPath = Server.MapPath("..\Report\CRTransferWithCostDocument-EN.rpt")
            Else
                crPath = Server.MapPath("..\Report\CRTransferWithCostDocument-EN.rpt")
            End If
        ElseIf (Request.QueryString("LangID") = 2) Then
            If Request.QueryString("viewRPT") = 1 Then
                crPath = Server.MapPath("..\Report\CRTransferWithCostDocument-TH.rpt")
            Else
                crPath = Server.MapPath("..\Report\CRTransferWithCostDocument-TH.rpt")
            End If
        End If

    End Sub
    Private PrinterName As String = ""
    ''' <summary>
    ''' Drives the whole request. It reads the query parameters, loads the document and builds a
    ''' dataset from it, then streams the Crystal report as a PDF. If the document does not load, it
    ''' writes the loader's message instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try

            objCnn = objDB.EstablishConnection()
            ' The non-short-circuit And still evaluates IsNumeric on a missing value, which simply
            ' gives False. The default therefore stays in place for absent or non-numeric input.
            If Not Request.QueryString("LangID") Is Nothing And IsNumeric(Request.QueryString("LangID")) Then
                langID = CInt(Request.QueryString("LangID"))
            End If
            If Not Request.QueryString("StaffID") Is Nothing And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = CInt(Request.QueryString("StaffID"))
            End If
            If Not Request.QueryString("StaffRoleID") Is Nothing And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = CInt(Request.QueryString("StaffRoleID"))
            End If
            If Not Request.QueryString("DocumentTypeID") Is Nothing And IsNumeric(Request.QueryString("DocumentTypeID")) Then
                DocumentTypeID = CInt(Request.QueryString("DocumentTypeID"))
            End If
            If Not Request.QueryString("TranferDocumentTypeID") Is Nothing And IsNumeric(Request.QueryString("TranferDocumentTypeID")) Then
                TranferDocumentTypeID = CInt(Request.QueryString("TranferDocumentTypeID"))
            End If
            ' Collects the effective parameters into a query fragment; InvenID is copied unchanged
            ' from the request.
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&DocumentTypeID=" & DocumentTypeID & "&TranferDocumentTypeID=" & TranferDocumentTypeID & "&InvenID=" & Request.QueryString("InvenID")
            Dim resultStr As String = ""
            ' This local list hides the shopData field of the same name. The field, not this list,
            ' is what the shop lookups in GenarateDataset fill.
            Dim shopData As New List(Of ClsWebInventory.Shop_Data)
            ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, shopData, resultStr)
            ' Implicit conversion of the raw InvenID query text; unlike the parameters above, it
            ' gets no IsNumeric check.
            InvId = Request.QueryString("InvenID")
            docData = New Document_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
            ' The old shop and document IDs are passed as 0. On failure, resultStr holds the
            ' loader's message, which is written to the response.
            If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), 0, 0, resultStr) = True Then

                Dim CrDS As DataSet = GenarateDataset()

                Using rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
                    ' The on-page viewer is hidden because the output is the exported PDF, not the
                    ' page.
                    Me.CrReport.Visible = False
                    rpt.Load(crPath)
                    ' Binds the four tables built by GenarateDataset. The loaded .rpt reads them
                    ' by table and column name, so renaming either would leave report fields
                    ' empty.
                    rpt.SetDataSource(CrDS)


                    ' Writes the PDF inline, since the attachment flag is False, under the name
                    ' Document. This ends the response.
                    rpt.ExportToHttpResponse(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, Response, False, "Document")
                End Using
            Else
                Response.Write(resultStr)
            End If
        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
            Diagnostics.Trace.TraceError(ex.ToString())
            Response.StatusCode = 500
            Response.Write("The report could not be made.")
        Finally
            ' Runs on success, failure and thread abort alike, so the connection opened in
            ' Page_Load is released each time.
            objCnn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' A thin wrapper over LoadDocumentDetail that fills docData for the given shop and document.
    ''' It returns True only when the load succeeds; resultText comes back carrying the loader's
    ''' message.
    ''' </summary>
    Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean

        If objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docData, resultText) Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

    ''' <summary>
    ''' Builds the four-table DataSet the report reads: one header row, one row per detail line, one
    ''' summary row and one company row. Vendor, shop, staff and company names come from separate
    ''' lookups on objCnn, and each failed lookup leaves its fields as empty strings.
    ''' </summary>
    Function GenarateDataset() As DataSet
        Dim resultDs As New DataSet
        Dim dtHeader As New DataTable
        Dim dtDetail As New DataTable
        Dim dtSum As New DataTable
        Dim dtCompany As New DataTable
        Dim dr As DataRow

        Dim strAddress As String = ""

        ' Clear Dt
        dtHeader.Clear()
        dtHeader.TableName = "dtDocHeader"
        dtHeader.Columns.Add("DocumentTypeName", GetType(String))
        dtHeader.Columns.Add("DocumentNumber", GetType(String))
        dtHeader.Columns.Add("DocumentRefNumber", GetType(String))
        dtHeader.Columns.Add("InvoiceRef", GetType(String))
        dtHeader.Columns.Add("DocumentDate", GetType(Date))
        dtHeader.Columns.Add("DocumentNote", GetType(String))
        dtHeader.Columns.Add("VendorCode", GetType(String))
        dtHeader.Columns.Add("VendorName", GetType(String))
        dtHeader.Columns.Add("VendorAddress1", GetType(String))
        dtHeader.Columns.Add("VendorAddress2", GetType(String))
        dtHeader.Columns.Add("VendorCity", GetType(String))
        dtHeader.Columns.Add("ProvinceName", GetType(String))
        dtHeader.Columns.Add("VendorZipCode", GetType(String))
        dtHeader.Columns.Add("VendorTelephone", GetType(String))
        dtHeader.Columns.Add("VendorTermOfPayment", GetType(String))
        dtHeader.Columns.Add("VendorCreditDay", GetType(String))
        dtHeader.Columns.Add("InventoryName", GetType(String))
        dtHeader.Columns.Add("ToInventoryName", GetType(String))
        dtHeader.Columns.Add("FromInventoryName", GetType(String))
        dtHeader.Columns.Add("VendorFax", GetType(String))
        dtHeader.Columns.Add("DueDate", GetType(String))
        dtHeader.Columns.Add("InsertBy", GetType(String))
        dtHeader.Columns.Add("UpdateBy", GetType(String))
        dtHeader.Columns.Add("ApproveBy", GetType(String))
        dtHeader.Columns.Add("CancelBy", GetType(String))
        dtHeader.Columns.Add("InsertDate", GetType(String))
        dtHeader.Columns.Add("UpdateDate", GetType(String))
        dtHeader.Columns.Add("ApproveDate", GetType(String))
        dtHeader.Columns.Add("CancelDate", GetType(String))

        dtDetail.Clear()
        dtDetail.TableName = "dtDocDetail"
        dtDetail.Columns.Add("No", GetType(String))
        dtDetail.Columns.Add("MaterialCode", GetType(String))
        dtDetail.Columns.Add("MaterialName", GetType(String))
        dtDetail.Columns.Add("Amount", GetType(Decimal))
        dtDetail.Columns.Add("PricePerUnit", GetType(Decimal))
        dtDetail.Columns.Add("UnitName", GetType(String))
        dtDetail.Columns.Add("MaterialDiscount", GetType(Decimal))
        dtDetail.Columns.Add("MaterialVAT", GetType(Decimal))
        dtDetail.Columns.Add("MaterialVATType", GetType(String))
        dtDetail.Columns.Add("MaterialNetPrice", GetType(Decimal))

        dtSum.Clear()
        dtSum.TableName = "dtDocSum"
        dtSum.Columns.Add("SubTotal", GetType(Decimal))
        dtSum.Columns.Add("Discount", GetType(Decimal))
        dtSum.Columns.Add("NetPrice", GetType(Decimal))
        dtSum.Columns.Add("TotalVAT", GetType(Decimal))
        dtSum.Columns.Add("GrandTotal", GetType(Decimal))
        dtSum.Columns.Add("GrandTotalText", GetType(String))

        dtCompany.Clear()
        dtCompany.TableName = "dtCompanyprofile"
        dtCompany.Columns.Add("CompanyName", GetType(String))
        dtCompany.Columns.Add("CompanyAddress", GetType(String))
        dtCompany.Columns.Add("CompanyTelephone", GetType(String))
        dtCompany.Columns.Add("CompanyFax", GetType(String))
        dtCompany.Columns.Add("CompanyTaxId", GetType(String))

        ' create doc header row
        dr = dtHeader.NewRow()
        ' With LangID 2 the document's own type name is shown; every other language gets the fixed
        ' English title.
        If (Request.QueryString("LangID") = 2) Then
            dr("DocumentTypeName") = docData.DocumentTypeName
        Else
            dr("DocumentTypeName") = "Delivery Order"
        End If

        dr("DocumentNumber") = docData.DocumentNumber
        dr("DocumentRefNumber") = docData.DocumentRefNumber
        dr("InvoiceRef") = docData.InvoiceRef
        dr("DocumentDate") = docData.DocumentDate
        ' Only status 1 appends its name to the note. For example, a note "Urgent" whose status
        ' name is X becomes "Urgent(Document Status : X)".
        If docData.DocumentStatus = 1 Then
            dr("DocumentNote") = docData.DocumentNote & "(Document Status : " & ShowStatusName(docData.DocumentStatus) & ")"
        Else
            dr("DocumentNote") = docData.DocumentNote
        End If

        ' On success, all five address parts are merged into VendorAddress1, and the other address
        ' columns are left blank. Each part is preceded by two spaces and has its semicolons
        ' turned into spaces, so "12;Main" becomes "  12 Main".
        If (ClsWebInventory.Vendors.VendorInfo(objDB, objCnn, docData.VendorID, 2, venData, strResultText)) Then
            dr("VendorCode") = venData.VendorCode
            dr("VendorName") = venData.VendorName
            strAddress = strAddress & "  " & venData.VendorAddress1.Replace(";", " ")
            strAddress = strAddress & "  " & venData.VendorAddress2.Replace(";", " ")
            strAddress = strAddress & "  " & venData.VendorCity.Replace(";", " ")
            strAddress = strAddress & "  " & venData.VendorProvinceName.Replace(";", " ")
            strAddress = strAddress & "  " & venData.VendorZipCode.Replace(";", " ")

            dr("VendorAddress1") = strAddress
            dr("VendorAddress2") = ""
            dr("VendorCity") = ""
            dr("ProvinceName") = ""
            dr("VendorZipCode") = ""
            dr("VendorTelephone") = venData.VendorTelephone
            dr("VendorFax") = venData.VendorFax
            ' Payment term 1 gets the first label; every other value gets the second.
            If (venData.VendorTermOfPayment = 1) Then
                dr("VendorTermOfPayment") = "เงินสด"
            Else
                dr("VendorTermOfPayment") = "เครดิต"
            End If

            dr("VendorCreditDay") = venData.VendorCreditDay
        Else
            dr("VendorCode") = ""
            dr("VendorName") = ""
            dr("VendorAddress1") = ""
            dr("VendorAddress2") = ""
            dr("VendorCity") = ""
            dr("ProvinceName") = ""
            dr("VendorZipCode") = ""
            dr("VendorTelephone") = ""
            dr("VendorFax") = ""
            dr("VendorTermOfPayment") = ""
            dr("VendorCreditDay") = ""
        End If
        ' The same shop lookup runs three times, for the document's own, destination and source
        ' inventories. Each result is copied before the next call overwrites shopData.
        If (ClsWebInventory.Shops.ShopInfo(objDB, objCnn, docData.DocumentInventoryID, shopData, strResultText)) Then
            dr("InventoryName") = shopData.ProductLevelName
        Else
            dr("InventoryName") = ""
        End If
        If (ClsWebInventory.Shops.ShopInfo(objDB, objCnn, docData.DocumentToInventoryID, shopData, strResultText)) Then
            dr("ToInventoryName") = shopData.ProductLevelName
        Else
            dr("ToInventoryName") = ""
        End If
        If (ClsWebInventory.Shops.ShopInfo(objDB, objCnn, docData.DocumentFromInventoryID, shopData, strResultText)) Then
            dr("FromInventoryName") = shopData.ProductLevelName
        Else
            dr("FromInventoryName") = ""
        End If

        ' A DueDate equal to the default DateTime is treated as unset and shown as an empty
        ' string.
        If docData.DueDate = Nothing Then
            dr("DueDate") = ""
        Else
            dr("DueDate") = docData.DueDate.ToString("dd MMMM yyyy", InvC)
        End If

        ' The same staff lookup fills the creator, updater, approver and canceller names in turn,
        ' joining first and last name with two spaces. A failed lookup leaves the name empty.
        If (ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, docData.InsertStaffID, staffData, strResultText)) Then
            dr("InsertBy") = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            dr("InsertBy") = ""
        End If

        If (ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, docData.UpdateStaffID, staffData, strResultText)) Then
            dr("UpdateBy") = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            dr("UpdateBy") = ""
        End If

        If (ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, docData.ApproveDocStaffID, staffData, strResultText)) Then
            dr("ApproveBy") = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            dr("ApproveBy") = ""
        End If

        If (ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, docData.CancelStaffID, staffData, strResultText)) Then
            dr("CancelBy") = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            dr("CancelBy") = ""
        End If


        ' The insert and update timestamps are always formatted. Approve and cancel dates are
        ' formatted only when they are not the default DateTime.
        dr("InsertDate") = docData.InsertDate.ToString("d/MM/yyyy HH:mm:ss", InvC)
        dr("UpdateDate") = docData.UpdateDate.ToString("d/MM/yyyy HH:mm:ss", InvC)

        ' check if ApproveDate is empty
        If docData.ApproveDate = Nothing Then
            dr("ApproveDate") = ""
        Else
            dr("ApproveDate") = docData.ApproveDate.ToString("d/MM/yyyy HH:mm:ss", InvC)
        End If


        ' check if CancelDate is empty
        If docData.CancelDate = Nothing Then
            dr("CancelDate") = ""
        Else
            dr("CancelDate") = docData.CancelDate.ToString("d/MM/yyyy HH:mm:ss", InvC)
        End If

        dtHeader.Rows.Add(dr)
        resultDs.Tables.Add(dtHeader)

        ' create detail row
        If docData.DocDetailList.Count > 0 Then
            ' Row numbers start at 1 (No = i + 1). An empty detail list still adds the table, just
            ' with no rows.
            For i As Integer = 0 To docData.DocDetailList.Count - 1
                dr = dtDetail.NewRow()
                dr("No") = i + 1
                dr("MaterialCode") = docData.DocDetailList.Item(i).MaterialCode
                dr("MaterialName") = docData.DocDetailList.Item(i).MaterialName
                dr("Amount") = docData.DocDetailList.Item(i).Amount
                dr("PricePerUnit") = docData.DocDetailList.Item(i).PricePerUnit
                dr("UnitName") = docData.DocDetailList.Item(i).UnitName
                dr("MaterialDiscount") = docData.DocDetailList.Item(i).MaterialDiscount
                dr("MaterialVAT") = docData.DocDetailList.Item(i).MaterialVAT

                ' VAT type codes map 0 to blank, 1 to E and 2 to V. Any other code leaves the
                ' column null.
                Select Case docData.DocDetailList.Item(i).MaterialVATType
                    Case 0
                        dr("MaterialVATType") = ""
                    Case 1
                        dr("MaterialVATType") = "E"
                    Case 2
                        dr("MaterialVATType") = "V"
                End Select

                ' Only type 2 lines add their VAT to the net price shown, so a net of 100 with VAT
                ' 7 prints 107. Other lines show the net unchanged.
                If docData.DocDetailList.Item(i).MaterialVATType = 2 Then
                    dr("MaterialNetPrice") = docData.DocDetailList.Item(i).MaterialNetPrice + docData.DocDetailList.Item(i).MaterialVAT
                Else
                    dr("MaterialNetPrice") = docData.DocDetailList.Item(i).MaterialNetPrice
                End If

                dtDetail.Rows.Add(dr)
            Next
        End If

        resultDs.Tables.Add(dtDetail)

        ' create sumary row
        dr = dtSum.NewRow()
        dr("SubTotal") = docData.DocSummary.SubTotal
        dr("Discount") = docData.DocSummary.Discount
        dr("NetPrice") = docData.DocSummary.NetPrice
        dr("TotalVAT") = docData.DocSummary.TotalVAT
        dr("GrandTotal") = docData.DocSummary.GrandTotal
        ' The grand total also goes through ConvertMoneyToAlphabet to fill the text column beside
        ' the number.
        dr("GrandTotalText") = pRoMiSeUtil.pRoMiSeUtil.ConvertMoneyToAlphabet(docData.DocSummary.GrandTotal)
        dtSum.Rows.Add(dr)

        resultDs.Tables.Add(dtSum)

        ' The company is looked up by InvId from the query string, not by the document's
        ' inventory. Exactly one row is added either way, blank when the lookup fails.
        If (ClsWebInventory.Company.CompanyInfo(objDB, objCnn, InvId, companyData, strResultText)) Then
            dr = dtCompany.NewRow()
            dr("CompanyName") = companyData.CompanyName
            dr("CompanyAddress") = companyData.CompanyAddress1 & " " & companyData.CompanyAddress2 & " " & companyData.CompanyProvinceName & " " & companyData.CompanyZipCode
            dr("CompanyTelephone") = companyData.CompanyTelephone
            dr("CompanyFax") = companyData.CompanyFax
            dr("CompanyTaxId") = companyData.CompanyTaxID
            dtCompany.Rows.Add(dr)
        Else
            dr = dtCompany.NewRow()
            dr("CompanyName") = ""
            dr("CompanyAddress") = ""
            dr("CompanyTelephone") = ""
            dr("CompanyFax") = ""
            dr("CompanyTaxId") = ""
            dtCompany.Rows.Add(dr)
        End If
        resultDs.Tables.Add(dtCompany)


        Return resultDs
    End Function

    ''' <summary>
    ''' Looks up the display name for a status ID in the current language's status list. Every item
    ''' is scanned, so a later match replaces an earlier one.
    ''' </summary>
    Function ShowStatusName(ByVal statusID As Integer) As String
        Dim statusName As String = ""
        ' Any exception from the status list is swallowed, so the caller then gets an empty name,
        ' the same as when no item matches.
        Try
            Dim li As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)
            If li.Count > 0 Then
                For i As Integer = 0 To li.Count - 1
                    If li(i).Value = statusID Then
                        statusName = li(i).Text
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        Return statusName
    End Function

End Class
