Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace ClsWebInventory
    ''' <summary>
    ''' Filled only through CDBUtil.ToList, which sets a field only from a column of the same name;
    ''' ProductLevelName is read straight from the shop row.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelName As String
    End Class

    Public Class Vendor_Data
        ''' <summary>
        ''' VendorProvinceName has no column in vendor; it comes from the alias in VendorInfo's
        ''' join, and the other fields come from vendor columns of the same names.
        ''' </summary>
        Public VendorCode, VendorName, VendorAddress1, VendorAddress2, VendorCity, VendorProvinceName, VendorZipCode, VendorTelephone, VendorFax As String
    End Class

    Public Class Staff_Data
        Public StaffFirstName, StaffLastName As String
    End Class

    Public Class Company_Data
    End Class

    ''' <summary>
    ''' Value and Text pair; Documents.Status sets Value to the position of the name in its list.
    ''' </summary>
    Public Class ListItem_Data
        Public Value As Integer
        Public Text As String
    End Class

    Public Class Shops
        Public Shared Sub InventoryDefault(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByRef listShop As List(Of Shop_Data), ByRef showName As String)
            ' Gives the shops linked to the role through staffroleshop, lowest ShopID first, so
            ' the first shop decides showName; with no rows, showName keeps whatever the caller
            ' passed in.
            listShop = CDBUtil.ToList(Of Shop_Data)(objDB.List("SELECT s.* FROM shop s JOIN staffroleshop r ON r.ShopID = s.ShopID WHERE r.StaffRoleID = @p0 ORDER BY s.ShopID", objCnn, staffRoleID))
            If listShop.Count > 0 Then showName = listShop(0).ProductLevelName
        End Sub

        Public Shared Function ShopInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByRef shopData As Shop_Data, ByRef resultText As String) As Boolean
            ' On no match, shopData is left as passed and resultText becomes "No data found" (see
            ' Found).
            Return Found(CDBUtil.ToList(Of Shop_Data)(objDB.List("SELECT * FROM shop WHERE ShopID = @p0", objCnn, shopID)), shopData, resultText)
        End Function
    End Class

    Public Class Vendors
        Public Shared Function VendorInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal vendorID As Integer, ByVal langID As Integer, ByRef venData As Vendor_Data, ByRef resultText As String) As Boolean
            ' The language is a condition of the LEFT JOIN, not of WHERE, so a vendor with no
            ' province row in that language is still returned, with an empty province name from
            ' IFNULL.
            Return Found(CDBUtil.ToList(Of Vendor_Data)(objDB.List("SELECT v.*, IFNULL(p.ProvinceName, '') AS VendorProvinceName FROM vendor v " &
                "LEFT JOIN province p ON p.ProvinceID = v.ProvinceID AND p.LangID = @p1 WHERE v.VendorID = @p0", objCnn, vendorID, langID)), venData, resultText)
        End Function
    End Class

    Public Class Staffs
        Public Shared Function StaffInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByRef staffData As Staff_Data, ByRef resultText As String) As Boolean
            Return Found(CDBUtil.ToList(Of Staff_Data)(objDB.List("SELECT * FROM staff WHERE StaffID = @p0", objCnn, staffID)), staffData, resultText)
        End Function
    End Class

    Public Class Documents
        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            ' Only langID 2 gives the Thai names, and any other value gives English; the position
            ' is the status code, so 0 is Cancelled, 1 is Working and 2 is Approved.
            Dim names() As String = If(langID = 2, {"ยกเลิก", "กำลังดำเนินการ", "อนุมัติแล้ว"}, {"Cancelled", "Working", "Approved"})
            Dim listItem As New List(Of ListItem_Data)
            For i As Integer = 0 To names.Length - 1
                listItem.Add(New ListItem_Data With {.Value = i, .Text = names(i)})
            Next
            Return listItem
        End Function
    End Class

    Module Rows
        ' The first row found, or False with the reason.
        Function Found(Of T)(ByVal rows As List(Of T), ByRef data As T, ByRef resultText As String) As Boolean
            ' rows must not be Nothing; when several rows match, only the first is used, and on no
            ' rows data is not touched.
            If rows.Count = 0 Then
                resultText = "No data found"
                Return False
            End If
            data = rows(0)
            Return True
        End Function
    End Module
End Namespace
