Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSInventoryPOROModule
    ''' <summary>
    ''' One document header as LoadDocumentDetail fills it. DocDetailList and DocSummary are created
    ''' with each instance, so the loader can add lines and totals to them straight away.
    ''' </summary>
    Public Class Document_Data
        Public DocumentTypeName As String
        Public DocumentNumber As String
        Public DocumentRefNumber As String
        Public InvoiceRef As String
        Public DocumentDate As Date
        Public DocumentStatus As Integer
        Public DocumentNote As String
        Public VendorID As Integer
        Public DocumentInventoryID As Integer
        Public DocumentToInventoryID As Integer
        Public DocumentFromInventoryID As Integer
        Public DueDate As Date
        Public InsertStaffID As Integer
        Public UpdateStaffID As Integer
        Public ApproveDocStaffID As Integer
        Public CancelStaffID As Integer
        Public InsertDate As Date
        Public UpdateDate As Date
        Public ApproveDate As Date
        Public CancelDate As Date
        Public DocDetailList As New List(Of DocDetail_Data)
        Public DocSummary As New DocSummary_Data
    End Class

    ''' <summary>
    ''' One document line; MaterialNetPrice is computed by LoadDocumentDetail, not read from the
    ''' database.
    ''' </summary>
    Public Class DocDetail_Data
        Public MaterialCode As String
        Public MaterialName As String
        Public Amount As Decimal
        Public PricePerUnit As Decimal
        Public UnitName As String
        Public MaterialDiscount As Decimal
        Public MaterialVAT As Decimal
        Public MaterialVATType As Integer
        Public MaterialNetPrice As Decimal
    End Class

    ''' <summary>
    ''' Totals that LoadDocumentDetail adds up over a document's lines; they stay zero for a
    ''' document without lines.
    ''' </summary>
    Public Class DocSummary_Data
        Public SubTotal As Decimal
        Public Discount As Decimal
        Public NetPrice As Decimal
        Public TotalVAT As Decimal
        Public GrandTotal As Decimal
    End Class

    Public Class POSInventoryPOROModule
        Private objDB As CDBUtil
        Private objCnn As MySqlConnection
        Private langID As Integer

        ''' <summary>
        ''' Keeps the connection and langID for later loads; this class itself neither opens nor
        ''' closes the connection.
        ''' </summary>
        Public Sub New(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal inventoryID As Integer, ByVal langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.langID = langID
        End Sub

        ' Reads the document of documentID and shopID with its lines, and sums the lines.
        ' The page asks for no copy of an old document: isCopy, oldDocumentID and oldShopID are not read.
        Public Function LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal isCopy As Boolean, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' documentID, shopID and langID bind to @p0, @p1 and @p2 in that order. The type-name
            ' language test is in the ON clause, so a type with no name in langID still returns
            ' the document, with an empty DocumentTypeName.
            Dim dt As DataTable = objDB.List("SELECT d.*, IFNULL(t.DocumentTypeName, '') AS DocumentTypeName FROM documents d LEFT JOIN documenttypes t ON t.DocumentTypeID = d.DocumentTypeID AND t.LangID = @p2 WHERE d.DocumentID = @p0 AND d.ShopID = @p1", objCnn, documentID, shopID, langID)
            ' With no row, docData is left untouched.
            If dt.Rows.Count = 0 Then
                resultText = "Document " & documentID & " of shop " & shopID & " not found"
                Return False
            End If
            Dim r As DataRow = dt.Rows(0)
            docData = New Document_Data
            With docData
                ' Columns set here without an IsDBNull test must hold values, since a NULL cannot
                ' be converted to these fields.
                .DocumentTypeName = r("DocumentTypeName")
                .DocumentNumber = r("DocumentNumber")
                .DocumentRefNumber = r("DocumentRefNumber")
                .InvoiceRef = r("InvoiceRef")
                .DocumentDate = r("DocumentDate")
                .DocumentStatus = r("DocumentStatus")
                .DocumentNote = r("DocumentNote")
                .VendorID = r("VendorID")
                .DocumentInventoryID = r("InventoryID")
                .DocumentToInventoryID = r("ToInventoryID")
                .DocumentFromInventoryID = r("FromInventoryID")
                .InsertStaffID = r("InsertStaffID")
                .UpdateStaffID = r("UpdateStaffID")
                .ApproveDocStaffID = r("ApproveStaffID")
                .CancelStaffID = r("CancelStaffID")
                .InsertDate = r("InsertDate")
                .UpdateDate = r("UpdateDate")
                ' These three dates may be NULL; they then keep Date's default value, 1 January of
                ' year 1.
                If Not IsDBNull(r("DueDate")) Then .DueDate = r("DueDate")
                If Not IsDBNull(r("ApproveDate")) Then .ApproveDate = r("ApproveDate")
                If Not IsDBNull(r("CancelDate")) Then .CancelDate = r("CancelDate")
            End With

            ' Gives the lines of the same document and shop in DocumentDetailID order; a line
            ' whose material or unit row is missing drops out through the INNER JOINs.
            dt = objDB.List("SELECT m.MaterialCode, m.MaterialName, u.UnitName, l.Amount, l.PricePerUnit, l.MaterialDiscount, l.MaterialVAT, l.MaterialVATType FROM documentdetails l INNER JOIN materials m ON m.MaterialID = l.MaterialID INNER JOIN units u ON u.UnitID = l.UnitID WHERE l.DocumentID = @p0 AND l.ShopID = @p1 ORDER BY l.DocumentDetailID", objCnn, documentID, shopID)
            ' sum refers to the object inside docData, so each += below updates docData.DocSummary
            ' directly.
            Dim sum As DocSummary_Data = docData.DocSummary
            For Each r In dt.Rows
                Dim line As New DocDetail_Data
                With line
                    .MaterialCode = r("MaterialCode")
                    .MaterialName = r("MaterialName")
                    .UnitName = r("UnitName")
                    .Amount = r("Amount")
                    .PricePerUnit = r("PricePerUnit")
                    .MaterialDiscount = r("MaterialDiscount")
                    .MaterialVAT = r("MaterialVAT")
                    .MaterialVATType = r("MaterialVATType")
                    ' A line's net is its quantity times its price less its discount; for instance
                    ' 10 × 35 − 0 = 350.
                    .MaterialNetPrice = .Amount * .PricePerUnit - .MaterialDiscount
                    sum.SubTotal += .Amount * .PricePerUnit
                    sum.Discount += .MaterialDiscount
                    sum.TotalVAT += .MaterialVAT
                    ' Only lines of VAT type 2 put their VAT on top of the grand total; VAT of any
                    ' other type is counted in TotalVAT alone.
                    If .MaterialVATType = 2 Then sum.GrandTotal += .MaterialVAT
                End With
                docData.DocDetailList.Add(line)
            Next
            ' With the test document's figures, SubTotal 455 less Discount 5 gives NetPrice 450.
            ' Type-2 VAT of 7 then lifts GrandTotal to 457, while TotalVAT reads 29.9.
            sum.NetPrice = sum.SubTotal - sum.Discount
            sum.GrandTotal += sum.NetPrice
            Return True
        End Function
    End Class
End Namespace
