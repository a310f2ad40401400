Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSInventoryPOROModule
    ''' <summary>
    ''' Built by CDBUtil.ToList from a document row; DocDetailList and DocSummary match no column,
    ''' so they start empty and LoadDocumentDetail fills them.
    ''' </summary>
    Public Class Document_Data
        Public DocumentType, DocumentStatus, VendorID, TermOfPayment, CreditDay As Integer
        Public DocumentInventoryID, DocumentToInventoryID, DocumentFromInventoryID, RefDocumentID, RefShopID As Integer
        Public InsertStaffID, UpdateStaffID, ApproveDocStaffID, CancelStaffID As Integer
        Public DocumentTypeName, DocumentNumber, DocumentRefNumber, InvoiceRef, DocumentNote As String
        Public DocumentDate, DueDate, InsertDate, UpdateDate, ApproveDate, CancelDate As Date
        ''' <summary>
        ''' Initialised per object, so each document read gets its own list and a summary that
        ''' starts at zero, which the totals loop relies on.
        ''' </summary>
        Public DocDetailList As New List(Of DocDetail_Data)
        Public DocSummary As New DocSummary_Data
    End Class

    ''' <summary>
    ''' Mixes docdetail columns with MaterialCode, MaterialName and UnitName taken from the joined
    ''' material row.
    ''' </summary>
    Public Class DocDetail_Data
        Public MaterialCode, MaterialName, UnitName As String
        Public Amount, PricePerUnit, MaterialDiscount, MaterialVAT, MaterialNetPrice As Decimal
        Public MaterialVATType As Integer
    End Class

    Public Class DocSummary_Data
        Public SubTotal, Discount, NetPrice, TotalVAT, GrandTotal As Decimal
    End Class

    Public Class DocumentWithCompareMaterial_Data
        Public MainDocument As New Document_Data
        Public CompareWithMaterialList As New List(Of CompareMaterial_Data)
    End Class

    ''' <summary>
    ''' One per line of the receive document, in the same DocDetailID order as
    ''' MainDocument.DocDetailList, so the two lists are paired by position.
    ''' </summary>
    Public Class CompareMaterial_Data
        Public OriginalDisplayAmount As Decimal
    End Class

    Public Class POSInventoryPOROModule
        Private objDB As CDBUtil
        Private objCnn As MySqlConnection
        Private langID As Integer

        Public Sub New(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal inventoryID As Integer, ByVal langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.langID = langID
        End Sub

        Public Function LoadDocumentDetail(ByVal docID As Integer, ByVal shopID As Integer, ByVal isCopy As Boolean, ByVal oldDocID As Integer, ByVal oldShopID As Integer, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Both ID and shop must match; the LEFT JOIN keeps a document whose type has no name
            ' in this language, giving an empty DocumentTypeName.
            Dim docs As List(Of Document_Data) = CDBUtil.ToList(Of Document_Data)(objDB.List("SELECT d.*, IFNULL(t.DocumentTypeName, '') AS DocumentTypeName FROM document d " &
                "LEFT JOIN documenttype t ON t.DocumentTypeID = d.DocumentType AND t.LangID = @p2 WHERE d.DocumentID = @p0 AND d.ShopID = @p1", objCnn, docID, shopID, langID))
            If docs.Count = 0 Then
                resultText = "Document not found"
                Return False
            End If
            doc = docs(0)
            ' Inner join on material, so a detail line whose material row is missing is not
            ' returned; lines come in DocDetailID order.
            doc.DocDetailList = CDBUtil.ToList(Of DocDetail_Data)(objDB.List("SELECT dd.*, m.MaterialCode, m.MaterialName, m.UnitName FROM docdetail dd " &
                "JOIN material m ON m.MaterialID = dd.MaterialID WHERE dd.DocumentID = @p0 AND dd.ShopID = @p1 ORDER BY dd.DocDetailID", objCnn, docID, shopID))
            For Each detail As DocDetail_Data In doc.DocDetailList
                ' SubTotal is the sum of Amount × PricePerUnit, while Discount, NetPrice and
                ' TotalVAT add the stored per-line values: one line of 10 × 20 with discount 10,
                ' net 190 and VAT 13.30 gives SubTotal 200, NetPrice 190 and TotalVAT 13.30.
                doc.DocSummary.SubTotal += detail.Amount * detail.PricePerUnit
                doc.DocSummary.Discount += detail.MaterialDiscount
                doc.DocSummary.NetPrice += detail.MaterialNetPrice
                doc.DocSummary.TotalVAT += detail.MaterialVAT
            Next
            ' Built from NetPrice and VAT only, not from SubTotal minus Discount: in the example
            ' above it is 190 + 13.30 = 203.30.
            doc.DocSummary.GrandTotal = doc.DocSummary.NetPrice + doc.DocSummary.TotalVAT
            Return True
        End Function

        ' The receive document, and for each of its lines the amount of that material on the purchase order it refers to.
        Public Function CompareDocument_LoadDocumentDetail(ByVal docID As Integer, ByVal shopID As Integer, ByVal isCopy As Boolean, ByVal oldDocID As Integer, ByVal oldShopID As Integer, ByRef data As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
            ' The main document must load first, because its RefDocumentID and RefShopID choose
            ' the order that the second query compares against.
            If Not LoadDocumentDetail(docID, shopID, isCopy, oldDocID, oldShopID, data.MainDocument, resultText) Then Return False
            ' For each receive line, this sums Amount over the referred document's lines with the
            ' same MaterialID, or gives 0 when none: received 10, 4, 12, 2 against ordered 10, 5,
            ' 12 and nothing gives 10, 5, 12, 0.
            data.CompareWithMaterialList = CDBUtil.ToList(Of CompareMaterial_Data)(objDB.List("SELECT IFNULL((SELECT SUM(o.Amount) FROM docdetail o WHERE o.DocumentID = @p2 " &
                "AND o.ShopID = @p3 AND o.MaterialID = dd.MaterialID), 0) AS OriginalDisplayAmount FROM docdetail dd WHERE dd.DocumentID = @p0 AND dd.ShopID = @p1 ORDER BY dd.DocDetailID",
                objCnn, docID, shopID, data.MainDocument.RefDocumentID, data.MainDocument.RefShopID))
            Return True
        End Function

        Public Function GetPrintDocumentFormFileNameFromDocumentTypeProperty(ByVal documentType As Integer, ByVal langID As Integer) As String
            ' Uses the langID argument, not the one the instance was built with, and returns ""
            ' when the type has no row in that language.
            Dim dt As DataTable = objDB.List("SELECT PrintFormFileName FROM documenttype WHERE DocumentTypeID = @p0 AND LangID = @p1", objCnn, documentType, langID)
            If dt.Rows.Count = 0 Then Return ""
            Return dt.Rows(0)(0).ToString
        End Function

        Public Function PrintDocument_GetCompanyAddressDataTable(ByVal doc As Document_Data) As DataTable
            ' Looks up the company profile whose ShopID equals the document's DocumentInventoryID.
            Return objDB.List("SELECT * FROM companyprofile WHERE ShopID = @p0", objCnn, doc.DocumentInventoryID)
        End Function
    End Class
End Namespace
