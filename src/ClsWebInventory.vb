Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace ClsWebInventory
    ''' <summary>
    ''' One inventory as the lookups in Shops return it: ProductLevelName holds the inventories
    ''' row's InventoryName.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelName As String
    End Class

    ''' <summary>
    ''' One vendors row as VendorInfo copies it; VendorProvinceName is the province's name in the
    ''' asked language, or an empty string when no province row matches.
    ''' </summary>
    Public Class Vendor_Data
        Public VendorCode As String
        Public VendorName As String
        Public VendorAddress1 As String
        Public VendorAddress2 As String
        Public VendorCity As String
        Public VendorProvinceName As String
        Public VendorZipCode As String
        Public VendorTelephone As String
        Public VendorFax As String
        Public VendorTermOfPayment As Integer
        Public VendorCreditDay As Integer
    End Class

    ''' <summary>
    ''' A staff member's first and last names, filled by StaffInfo from the staffs row.
    ''' </summary>
    Public Class Staff_Data
        Public StaffFirstName As String
        Public StaffLastName As String
    End Class

    ''' <summary>
    ''' One companies row as CompanyInfo copies it; CompanyProvinceName is empty when no province
    ''' row matches in Thai.
    ''' </summary>
    Public Class Company_Data
        Public CompanyName As String
        Public CompanyAddress1 As String
        Public CompanyAddress2 As String
        Public CompanyProvinceName As String
        Public CompanyZipCode As String
        Public CompanyTelephone As String
        Public CompanyFax As String
        Public CompanyTaxID As String
    End Class

    ''' <summary>
    ''' A value with its display text; Documents.Status puts status IDs 0 to 2 in Value.
    ''' </summary>
    Public Class ListItem_Data
        Public Value As Integer
        Public Text As String
    End Class

    Friend Module Lookup
        ' The rows of sql, or Nothing with resultText saying what was not found.
        Function Found(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal what As String, ByRef resultText As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataRowCollection
            ' CDBUtil.List binds values in order as @p0, @p1 and so on, so sql must name them that
            ' way. On success resultText is left as the caller passed it; with no rows it becomes,
            ' for example, "Vendor 7 not found". Callers that want one row read rows(0) and pass
            ' over any further rows.
            Dim dt As DataTable = objDB.List(sql, objCnn, values)
            If dt.Rows.Count > 0 Then Return dt.Rows
            resultText = what & " not found"
            Return Nothing
        End Function
    End Module

    Public Class Shops
        ''' <summary>
        ''' Lists the names of the inventories linked to staffRoleID in InventoryID order, one entry
        ''' per link row. shopList is replaced only when a row exists; on False it keeps what the
        ''' caller passed.
        ''' </summary>
        Public Shared Function InventoryDefault(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByRef shopList As List(Of Shop_Data), ByRef resultText As String) As Boolean
            Dim rows As DataRowCollection = Found(objDB, objCnn, "Inventory of staff role " & staffRoleID, resultText, "SELECT i.InventoryName FROM inventories i INNER JOIN staffroleinventories s ON s.InventoryID = i.InventoryID WHERE s.StaffRoleID = @p0 ORDER BY i.InventoryID", staffRoleID)
            If rows Is Nothing Then Return False
            shopList = New List(Of Shop_Data)
            For Each r As DataRow In rows
                ' The row value is converted to String on assignment, so a NULL InventoryName
                ' throws rather than giving Nothing.
                shopList.Add(New Shop_Data With {.ProductLevelName = r("InventoryName")})
            Next
            Return True
        End Function

        Public Shared Function ShopInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal inventoryID As Integer, ByRef shopData As Shop_Data, ByRef resultText As String) As Boolean
            ' shopData is set from the first row only when the inventory is found.
            Dim rows As DataRowCollection = Found(objDB, objCnn, "Inventory " & inventoryID, resultText, "SELECT InventoryName FROM inventories WHERE InventoryID = @p0", inventoryID)
            If rows Is Nothing Then Return False
            shopData = New Shop_Data With {.ProductLevelName = rows(0)("InventoryName")}
            Return True
        End Function
    End Class

    Public Class Vendors
        Public Shared Function VendorInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal vendorID As Integer, ByVal langID As Integer, ByRef venData As Vendor_Data, ByRef resultText As String) As Boolean
            ' The language test sits in the join's ON clause, so a vendor whose province has no
            ' name in langID still comes back, and IFNULL gives it an empty ProvinceName. vendorID
            ' binds to @p0 and langID to @p1, in the order they follow sql.
            Dim rows As DataRowCollection = Found(objDB, objCnn, "Vendor " & vendorID, resultText, "SELECT v.*, IFNULL(p.ProvinceName, '') AS ProvinceName FROM vendors v LEFT JOIN provinces p ON p.ProvinceID = v.ProvinceID AND p.LangID = @p1 WHERE v.VendorID = @p0", vendorID, langID)
            If rows Is Nothing Then Return False
            Dim r As DataRow = rows(0)
            ' The other columns are copied without a NULL test, and the two Integer fields take
            ' the row values by implicit conversion.
            venData = New Vendor_Data With {.VendorCode = r("VendorCode"), .VendorName = r("VendorName"), .VendorAddress1 = r("VendorAddress1"), .VendorAddress2 = r("VendorAddress2"),
                .VendorCity = r("VendorCity"), .VendorProvinceName = r("ProvinceName"), .VendorZipCode = r("VendorZipCode"), .VendorTelephone = r("VendorTelephone"),
                .VendorFax = r("VendorFax"), .VendorTermOfPayment = r("VendorTermOfPayment"), .VendorCreditDay = r("VendorCreditDay")}
            Return True
        End Function
    End Class

    Public Class Staffs
        Public Shared Function StaffInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByRef staffData As Staff_Data, ByRef resultText As String) As Boolean
            Dim rows As DataRowCollection = Found(objDB, objCnn, "Staff " & staffID, resultText, "SELECT StaffFirstName, StaffLastName FROM staffs WHERE StaffID = @p0", staffID)
            If rows Is Nothing Then Return False
            staffData = New Staff_Data With {.StaffFirstName = rows(0)("StaffFirstName"), .StaffLastName = rows(0)("StaffLastName")}
            Return True
        End Function
    End Class

    Public Class Company
        ' The company that owns inventoryID; its province's name in Thai (2), as the page asks for the vendor's.
        Public Shared Function CompanyInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal inventoryID As Integer, ByRef companyData As Company_Data, ByRef resultText As String) As Boolean
            ' The company is reached through the inventory's CompanyID. The INNER JOIN means an
            ' inventory with no matching company gives "Company of inventory N not found". The
            ' LEFT JOIN keeps a company whose province has no Thai name.
            Dim rows As DataRowCollection = Found(objDB, objCnn, "Company of inventory " & inventoryID, resultText, "SELECT c.*, IFNULL(p.ProvinceName, '') AS ProvinceName FROM inventories i INNER JOIN companies c ON c.CompanyID = i.CompanyID LEFT JOIN provinces p ON p.ProvinceID = c.ProvinceID AND p.LangID = 2 WHERE i.InventoryID = @p0", inventoryID)
            If rows Is Nothing Then Return False
            Dim r As DataRow = rows(0)
            companyData = New Company_Data With {.CompanyName = r("CompanyName"), .CompanyAddress1 = r("CompanyAddress1"), .CompanyAddress2 = r("CompanyAddress2"),
                .CompanyProvinceName = r("ProvinceName"), .CompanyZipCode = r("CompanyZipCode"), .CompanyTelephone = r("CompanyTelephone"),
                .CompanyFax = r("CompanyFax"), .CompanyTaxID = r("CompanyTaxID")}
            Return True
        End Function
    End Class

    Public Class Documents
        ' The document statuses with their names in langID (1 English, 2 Thai).
        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            ' Rows are indexed by status ID (0 Cancelled, 1 Working, 2 Approved); column 0 is
            ' English and column 1 Thai.
            Dim names(,) As String = {{"Cancelled", "ยกเลิก"}, {"Working", "กำลังดำเนินการ"}, {"Approved", "อนุมัติแล้ว"}}
            Dim li As New List(Of ListItem_Data)
            For statusID As Integer = 0 To 2
                ' Any langID other than 2 falls back to English, so langID 1 and langID 3 both
                ' give "Working" for status 1.
                li.Add(New ListItem_Data With {.Value = statusID, .Text = names(statusID, If(langID = 2, 1, 0))})
            Next
            Return li
        End Function
    End Class
End Namespace
