Imports System
Imports System.Globalization
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MySql.Data.MySqlClient
Imports System.Web.Configuration
Imports System.Data.DataTable
Imports System.Collections.Generic
Imports pRoMiSeUtil.pRoMiSeUtil


Partial Class Inventory_Report_CRReportReceivePurchase
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Streams one stored receive/purchase inventory document to the browser as an inline PDF built
    ''' with Crystal Reports. Page_Load reads the language, staff and role from the query string,
    ''' opens the MySQL connection and builds objInv. It then calls LoadNewDocument, GenarateDataset
    ''' and SetCrystalReporPrintFileName in that order, then binds and exports the report. The
    ''' isUseCompoareForm field decides whether every step works on docROData or on
    ''' docROCompareData.MainDocument, so the load must succeed before the other two run. The
    ''' connection opened here is shared by all lookups and closed in Page_Unload.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim objCnn As New MySql.Data.MySqlClient.MySqlConnection
    Dim docROData As POSInventoryPOROModule.Document_Data
    Dim docROCompareData As POSInventoryPOROModule.DocumentWithCompareMaterial_Data
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Invariant culture keeps the dates formatted in GenarateDataset the same whatever the server
    ''' culture is.
    ''' </summary>
    Dim InvC As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' These defaults stay in force when the matching query-string value is missing or not numeric.
    ''' </summary>
    Dim InvId As Integer = 1
    Dim langID As Integer = 1
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2
    Dim ListLangData As New List(Of pRoMiSeLanguage.Language_Data)
    Dim pms_url As String = ""
    Dim msgSave As String = ""
    Dim msgApprove As String = ""
    Dim msgCancel As String = ""
    Dim msgDelete As String = ""
    Dim ROPOAction As Integer = 2
    Dim isUseCompoareForm As Integer = 0
    Dim venData As ClsWebInventory.Vendor_Data
    Dim staffData As ClsWebInventory.Staff_Data
    Dim companyData As ClsWebInventory.Company_Data
    Dim shopData As ClsWebInventory.Shop_Data

    Dim strResultText As String = ""
    Dim crPath As String

    Dim docHeader As String
    Dim PrinterName As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            objCnn = objDB.EstablishConnection
            ' IsNumeric returns False for a missing value, so a missing or non-numeric LangID
            ' leaves langID at 1. StaffID and StaffRoleID below follow the same rule.
            If Not (Request.QueryString("LangID") Is Nothing) And IsNumeric(Request.QueryString("LangID")) Then
                langID = CInt(Request.QueryString("LangID"))
            End If

            If Not (Request.QueryString("StaffID") Is Nothing) And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = CInt(Request.QueryString("StaffID"))
            End If

            If Not (Request.QueryString("StaffRoleID") Is Nothing) And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = CInt(Request.QueryString("StaffRoleID"))
            End If
            ' Query-string suffix made from the resolved IDs. InvenID is copied as raw text, not
            ' parsed.
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID")

            Dim sh_ProductLevelShowName As String = ""
            Dim listShop As New List(Of ClsWebInventory.Shop_Data)
            ' InventoryDefault fills sh_ProductLevelShowName. That same variable is then passed
            ' ByRef to LoadNewDocument as its result-text buffer, so the load may overwrite it.
            ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, listShop, sh_ProductLevelShowName)

            ' InvenID and UseCompareForm are not checked first: non-numeric text makes CInt throw,
            ' which the outer Catch writes to the response. Any non-zero UseCompareForm selects
            ' the compare form.
            InvId = CInt(Request.QueryString("InvenID"))
            isUseCompoareForm = CInt(Request.QueryString("UseCompareForm"))
            docROData = New POSInventoryPOROModule.Document_Data
            docROCompareData = New POSInventoryPOROModule.DocumentWithCompareMaterial_Data
            ' The module is built only after langID, staffID and InvId are resolved, because it
            ' takes them as constructor arguments.
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)

            ' The old shop and document IDs are passed as 0. A False result skips the report
            ' entirely, so nothing is exported.
            If LoadNewDocument(CInt(Request.QueryString("DocumentShopID")), CInt(Request.QueryString("DocumentID")), 0, 0, sh_ProductLevelShowName) = True Then
                Dim ds As DataSet = GenarateDataset()
                Dim rpDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Try
                    crPath = SetCrystalReporPrintFileName()
                    ' The viewer control is hidden because the PDF is written straight to the
                    ' response rather than shown in the page.
                    CrReport.Visible = False
                    rpDocument.Load(crPath)
                    rpDocument.SetDataSource(ds)
                    ' False asks for the PDF to be sent inline rather than as an attachment.
                    ' "Document" is the file name offered to the browser.
                    rpDocument.ExportToHttpResponse(ExportFormatType.PortableDocFormat, Response, False, "Document")
                Finally
                    ' Runs even when loading or exporting throws, so the report engine's resources
                    ' are released on every path.
                    rpDocument.Close()
                    rpDocument.Dispose()
                End Try
            End If

        Catch ex As Exception
            ' Any failure in the whole load, including bad query-string values, is written to the
            ' page as the full exception text.
            Response.Write(ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Chooses the .rpt file. The module's per-document-type setting comes first. Only when that
    ''' returns an empty name is a built-in file used: langID 1 gives the EN variant, and every
    ''' other langID gives the TH variant. The compare form has its own pair of files.
    ''' </summary>
    Private Function SetCrystalReporPrintFileName() As String
        Dim docData As POSInventoryPOROModule.Document_Data
        If isUseCompoareForm = 0 Then
            docData = docROData
        Else
            docData = docROCompareData.MainDocument
        End If
        ' The document type read here comes from whichever document LoadNewDocument filled, so
        ' this call must follow a successful load.
        Dim reportFileName As String = objInv.GetPrintDocumentFormFileNameFromDocumentTypeProperty(docData.DocumentType, langID)

        If reportFileName = "" Then
            If isUseCompoareForm = 0 Then
                Select Case langID
                    Case 1
                        reportFileName = "CRReceivePurchase-EN.rpt"
                    Case 2
                        reportFileName = "CRReceivePurchase-TH.rpt"
                    Case Else
                        reportFileName = "CRReceivePurchase-TH.rpt"
                End Select
            Else
                Select Case langID
                    Case 1
                        reportFileName = "CRReceivePurchase_Compare-EN.rpt"
                    Case 2
                        reportFileName = "CRReceivePurchase_Compare-TH.rpt"
                    Case Else
                        reportFileName = "CRReceivePurchase_Compare-TH.rpt"
                End Select
            End If

        End If
        ' The file name is resolved relative to the page through the sibling Report folder.
        Return Server.MapPath("..\Report\" & reportFileName)
    End Function
    ''' <summary>
    ''' Fills docROData or docROCompareData depending on isUseCompoareForm and returns the module's
    ''' success flag unchanged. resultText is passed ByRef straight through to the module.
    ''' </summary>
    Public Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean
        Dim chk As Boolean
        If isUseCompoareForm = 0 Then
            chk = objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docROData, resultText)
        Else
            chk = objInv.CompareDocument_LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docROCompareData, resultText)
        End If
        Return chk
    End Function

    ''' <summary>
    ''' Builds the four tables the report binds to: dtDocHeader, dtDocDetail, dtDocSum and
    ''' dtCompanyprofile. The report matches them by these names, so renaming a table or column
    ''' breaks the binding. The header and sum tables get exactly one row each, and the detail table
    ''' gets one row per document line.
    ''' </summary>
    Public Function GenarateDataset() As DataSet
        Dim ds As New DataSet
        Dim dtHeader As New Data.DataTable
        Dim dtDetail As New Data.DataTable
        Dim dtCompanyprofile As New Data.DataTable
        Dim dtSum As New Data.DataTable
        Dim doc As POSInventoryPOROModule.Document_Data
        Dim headerAddress As String = ""
        Dim vendorAddress As String = ""
        dtHeader.Clear()
        dtHeader.TableName = "dtDocHeader"
        dtHeader.Columns.Add("DocumentTypeName", GetType(String))
        dtHeader.Columns.Add("DocumentNumber", GetType(String))
        dtHeader.Columns.Add("DocumentRefNumber", GetType(String))
        dtHeader.Columns.Add("InvoiceRef", GetType(String))
        dtHeader.Columns.Add("DocumentDate", GetType(DateTime))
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
        dtHeader.Columns.Add("SupplierInvoiceRef", GetType(String))
        dtHeader.Columns.Add("InvoiceBeforeVAT", GetType(String))
        dtHeader.Columns.Add("InvoiceVAT", GetType(String))
        dtHeader.Columns.Add("ImageLogo", GetType(String))

        dtDetail.Clear()
        dtDetail.TableName = "dtDocDetail"
        dtDetail.Columns.Add("No", GetType(String))
        dtDetail.Columns.Add("MaterialCode", GetType(String))
        dtDetail.Columns.Add("MaterialName", GetType(String))
        dtDetail.Columns.Add("Amount", GetType(Decimal))
        dtDetail.Columns.Add("POAmount", GetType(Decimal))
        dtDetail.Columns.Add("PricePerUnit", GetType(Decimal))
        dtDetail.Columns.Add("UnitName", GetType(String))
        dtDetail.Columns.Add("MaterialDiscount", GetType(Decimal))
        dtDetail.Columns.Add("MaterialVAT", GetType(Decimal))
        dtDetail.Columns.Add("MaterialVATType", GetType(String))
        dtDetail.Columns.Add("MaterialNetPrice", GetType(Decimal))
        dtDetail.Columns.Add("PONetPrice", GetType(Decimal))

        dtSum.Clear()
        dtSum.TableName = "dtDocSum"
        dtSum.Columns.Add("SubTotal", GetType(Decimal))
        dtSum.Columns.Add("Discount", GetType(Decimal))
        dtSum.Columns.Add("NetPrice", GetType(Decimal))
        dtSum.Columns.Add("TotalVAT", GetType(Decimal))
        dtSum.Columns.Add("GrandTotal", GetType(Decimal))
        dtSum.Columns.Add("GrandTotalText", GetType(String))
        dtSum.Columns.Add("Diff", GetType(Decimal))

        If isUseCompoareForm = 0 Then
            doc = docROData
        Else
            doc = docROCompareData.MainDocument
        End If
        Dim nRowH As DataRow = dtHeader.NewRow
        nRowH("DocumentTypeName") = doc.DocumentTypeName
        nRowH("DocumentNumber") = doc.DocumentNumber
        nRowH("DocumentRefNumber") = doc.DocumentRefNumber
        nRowH("InvoiceRef") = doc.InvoiceRef
        nRowH("DocumentDate") = doc.DocumentDate
        ' ShowStatusName returns "" for an unknown status, so the note then ends with "(Document
        ' Status : )".
        nRowH("DocumentNote") = doc.DocumentNote & "(Document Status : " & ShowStatusName(doc.DocumentStatus) & ")"
        If ClsWebInventory.Vendors.VendorInfo(objDB, objCnn, doc.VendorID, langID, venData, strResultText) = True Then
            nRowH("VendorCode") = venData.VendorCode
            nRowH("VendorName") = venData.VendorName

            vendorAddress &= venData.VendorAddress1.Replace(";", " ") & venData.VendorAddress2.Replace(";", " ")
            vendorAddress += "  " & venData.VendorCity.Replace(";", " ")
            vendorAddress += "  " & venData.VendorProvinceName.Replace(";", " ")
            vendorAddress += "  " & venData.VendorZipCode.Replace(";", " ")

            nRowH("VendorAddress1") = vendorAddress
            nRowH("VendorAddress2") = ""
            nRowH("VendorCity") = ""
            nRowH("ProvinceName") = ""
            nRowH("VendorZipCode") = ""
            nRowH("VendorTelephone") = venData.VendorTelephone
            nRowH("VendorFax") = venData.VendorFax

            ' A TermOfPayment of 1 prints the Thai word for cash. Every other value prints the
            ' Thai word for credit, in every language.
            If doc.TermOfPayment = 1 Then
                nRowH("VendorTermOfPayment") = "เงินสด"
            Else
                nRowH("VendorTermOfPayment") = "เครดิต"
            End If
            ' CreditDay is stored in a string column. The failed-lookup branch below writes "" to
            ' it instead.
            nRowH("VendorCreditDay") = doc.CreditDay
        Else
            nRowH("VendorCode") = ""
            nRowH("VendorName") = ""
            nRowH("VendorAddress1") = ""
            nRowH("VendorAddress2") = ""
            nRowH("VendorCity") = ""
            nRowH("ProvinceName") = ""
            nRowH("VendorZipCode") = ""
            nRowH("VendorTelephone") = ""
            nRowH("VendorFax") = ""
            nRowH("VendorTermOfPayment") = ""
            nRowH("VendorCreditDay") = ""
        End If

        ' shopData is reused for three lookups: document inventory, "to" inventory and "from"
        ' inventory. Each failed lookup blanks only its own column, so an earlier result is never
        ' carried into a later column.
        If ClsWebInventory.Shops.ShopInfo(objDB, objCnn, doc.DocumentInventoryID, shopData, strResultText) = True Then
            nRowH("InventoryName") = shopData.ProductLevelName
        Else
            nRowH("InventoryName") = ""
        End If

        If ClsWebInventory.Shops.ShopInfo(objDB, objCnn, doc.DocumentToInventoryID, shopData, strResultText) = True Then
            nRowH("ToInventoryName") = shopData.ProductLevelName
        Else
            nRowH("ToInventoryName") = ""
        End If

        If ClsWebInventory.Shops.ShopInfo(objDB, objCnn, doc.DocumentFromInventoryID, shopData, strResultText) = True Then
            nRowH("FromInventoryName") = shopData.ProductLevelName
        Else
            nRowH("FromInventoryName") = ""
        End If

        ' Comparing with Nothing checks for the default DateTime, which is treated as "no due
        ' date". A set date prints as day, full month name and year in invariant culture.
        If doc.DueDate = Nothing Then
            nRowH("DueDate") = ""
        Else
            nRowH("DueDate") = doc.DueDate.ToString("dd MMMM yyyy", InvC)
        End If

        ' Four lookups fill the same staffData in turn. Each name is first name, two spaces, then
        ' last name, or "" when the staff ID is not found.
        If ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, doc.InsertStaffID, staffData, strResultText) = True Then
            nRowH("InsertBy") = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            nRowH("InsertBy") = ""
        End If
        If ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, doc.UpdateStaffID, staffData, strResultText) = True Then
            nRowH("UpdateBy") = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            nRowH("UpdateBy") = ""
        End If
        If ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, doc.ApproveDocStaffID, staffData, strResultText) = True Then
            nRowH("ApproveBy") = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            nRowH("ApproveBy") = ""
        End If
        If ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, doc.CancelStaffID, staffData, strResultText) = True Then
            ' DataRow column lookup by name ignores case, so "Cancelby" fills the CancelBy column.
            nRowH("Cancelby") = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            nRowH("Cancelby") = ""
        End If
        ' Insert and update dates are always formatted, with no Nothing check. Approve and cancel
        ' dates print "" when unset.
        nRowH("InsertDate") = doc.InsertDate.ToString("d/MM/yyyy HH:mm:ss", InvC)
        nRowH("UpdateDate") = doc.UpdateDate.ToString("d/MM/yyyy HH:mm:ss", InvC)
        If doc.ApproveDate = Nothing Then
            nRowH("ApproveDate") = ""
        Else
            nRowH("ApproveDate") = doc.ApproveDate.ToString("d/MM/yyyy HH:mm:ss", InvC)
        End If
        If doc.CancelDate = Nothing Then
            nRowH("CancelDate") = ""
        Else
            nRowH("CancelDate") = doc.CancelDate.ToString("d/MM/yyyy HH:mm:ss", InvC)
        End If

        dtHeader.Rows.Add(nRowH)
        ds.Tables.Add(dtHeader)

        ' No is 1-based, so the first line prints 1.
        If doc.DocDetailList.Count > 0 Then

            For i As Integer = 0 To doc.DocDetailList.Count - 1
                Dim nRowD As DataRow = dtDetail.NewRow
                nRowD("No") = i + 1
                nRowD("MaterialCode") = doc.DocDetailList(i).MaterialCode
                nRowD("MaterialName") = doc.DocDetailList(i).MaterialName
                nRowD("Amount") = doc.DocDetailList(i).Amount
                If isUseCompoareForm = 0 Then
                    nRowD("POAmount") = doc.DocDetailList(i).Amount
                Else
                    ' In compare mode, detail line i is paired with compare entry i by position.
                    ' The compare list must therefore have at least as many entries, in the same
                    ' order, or indexing throws.
                    nRowD("POAmount") = docROCompareData.CompareWithMaterialList(i).OriginalDisplayAmount
                End If
                nRowD("PricePerUnit") = doc.DocDetailList(i).PricePerUnit
                nRowD("UnitName") = doc.DocDetailList(i).UnitName
                nRowD("MaterialDiscount") = doc.DocDetailList(i).MaterialDiscount
                nRowD("MaterialVAT") = doc.DocDetailList(i).MaterialVAT
                ' VAT types 0, 1 and 2 map to "", "E" and "V". Any other value leaves the column
                ' DBNull.
                Select Case doc.DocDetailList(i).MaterialVATType
                    Case 0
                        nRowD("MaterialVATType") = ""
                    Case 1
                        nRowD("MaterialVATType") = "E"
                    Case 2
                        nRowD("MaterialVATType") = "V"
                End Select
                ' For VAT type 2 the printed net price includes VAT: a net price of 100 with VAT 7
                ' prints as 107. Other types print the net price unchanged.
                If doc.DocDetailList(i).MaterialVATType = 2 Then
                    nRowD("MaterialNetPrice") = doc.DocDetailList(i).MaterialNetPrice + doc.DocDetailList(i).MaterialVAT
                Else
                    nRowD("MaterialNetPrice") = doc.DocDetailList(i).MaterialNetPrice
                End If
                dtDetail.Rows.Add(nRowD)
            Next
        End If
        ds.Tables.Add(dtDetail)

        Dim nRowS As DataRow = dtSum.NewRow
        nRowS("SubTotal") = doc.DocSummary.SubTotal
        nRowS("Discount") = doc.DocSummary.Discount
        nRowS("NetPrice") = doc.DocSummary.NetPrice
        nRowS("TotalVAT") = doc.DocSummary.TotalVAT
        nRowS("GrandTotal") = doc.DocSummary.GrandTotal
        ' The amount is converted to words only when langID is 2. Every other language prints an
        ' empty string.
        If langID = 2 Then
            nRowS("GrandTotalText") = pRoMiSeUtil.pRoMiSeUtil.ConvertMoneyToAlphabet(doc.DocSummary.GrandTotal)
        Else
            nRowS("GrandTotalText") = ""
        End If
        dtSum.Rows.Add(nRowS)
        ds.Tables.Add(dtSum)

        ' The company address table comes from the module for this document. The delivery columns
        ' added to dtSum afterwards stay DBNull in the row that already exists, because nothing
        ' fills them.
        dtCompanyprofile = objInv.PrintDocument_GetCompanyAddressDataTable(doc)
        dtSum.Columns.Add("DeliveryName", GetType(String))
        dtSum.Columns.Add("DeliveryAddress1", GetType(String))
        dtSum.Columns.Add("DeliveryAddress2", GetType(String))
        dtSum.Columns.Add("DeliveryCity", GetType(String))
        dtSum.Columns.Add("DeliveryProvince", GetType(String))
        dtSum.Columns.Add("DeliveryZipCode", GetType(String))
        dtSum.Columns.Add("DeliveryTelephone", GetType(String))
        dtSum.Columns.Add("DeliveryFax", GetType(String))

        dtCompanyprofile.TableName = "dtCompanyprofile"
        ds.Tables.Add(dtCompanyprofile)

        Return ds

    End Function
    ''' <summary>
    ''' Searches the status list for langID and returns the text of the last entry whose value
    ''' matches. It returns "" when nothing matches, and also when building the list throws, since
    ''' the exception is swallowed.
    ''' </summary>
    Public Function ShowStatusName(ByVal statusID As Integer) As String
        Dim docName As String = ""
        Try
            Dim listItem As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)
            If listItem.Count > 0 Then
                For i As Integer = 0 To listItem.Count - 1
                    If listItem(i).Value = statusID Then
                        docName = listItem(i).Text
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return docName
    End Function

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        ' Closes the connection opened at the start of Page_Load once the response has been
        ' produced.
        objCnn.Close()
    End Sub
End Class
