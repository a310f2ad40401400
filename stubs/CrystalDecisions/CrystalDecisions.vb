' Stand-in for the Crystal Reports runtime, a renderer that can't be had here. It does not read
' the .rpt design: the PDF it exports names the template file, then lists each table's rows.
Imports System.Text

Namespace CrystalDecisions.Web
    ''' <summary>
    ''' Empty in this stub, while the Crystal Reports viewer has members such as ReportSource.
    ''' </summary>
    Public Class CrystalReportViewer
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace

Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        PortableDocFormat = 5
    End Enum
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Private fileName As String
        Private data As DataSet

        Public Sub Load(ByVal path As String)
            If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException("Report file not found", path)
            fileName = IO.Path.GetFileName(path)
        End Sub

        Public Sub SetDataSource(ByVal ds As DataSet)
            data = ds
        End Sub

        Public Sub ExportToHttpResponse(ByVal format As CrystalDecisions.Shared.ExportFormatType, ByVal response As HttpResponse, ByVal asAttachment As Boolean, ByVal attachmentName As String)
            response.Clear()
            ' The format argument is ignored here, so the answer is always this text PDF, whereas
            ' Crystal Reports exports in the format asked for.
            response.ContentType = "application/pdf"
            response.AddHeader("Content-Disposition", If(asAttachment, "attachment", "inline") & "; filename=" & attachmentName & ".pdf")
            response.BinaryWrite(Encoding.GetEncoding(28591).GetBytes(ToPdf()))
            response.Flush()
            response.SuppressContent = True
            response.End()
        End Sub

        ' This stand-in holds no engine handle or temporary file: closing lets go of the template and data.
        Public Sub Close()
            fileName = Nothing
            data = Nothing
        End Sub

        Public Sub Dispose()
            Close()
        End Sub

        ' Lines of text: the template's name, then each table's name and each row's "column: value".
        Private Function ToPdf() As String
            Dim lines As New List(Of String) From {"Report: " & fileName}
            For Each table As DataTable In data.Tables
                lines.Add("")
                lines.Add("[" & table.TableName & "]")
                For Each row As DataRow In table.Rows
                    For Each col As DataColumn In table.Columns
                        lines.Add(col.ColumnName & ": " & Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture))
                    Next
                    lines.Add("")
                Next
            Next
            ' Loma with WinAnsi bytes, Thai U+0E01..U+0E5B moved to bytes &HA1..&HFB; Thai marks take no width.
            Dim widths As New StringBuilder
            Dim names As New StringBuilder
            For c As Integer = 32 To 251
                widths.Append(If(c = &HD1 OrElse (c >= &HD4 AndAlso c <= &HDA) OrElse (c >= &HE7 AndAlso c <= &HEE), "0 ", "550 "))
                If c > 160 Then names.Append("/uni0E" & (c - &HA0).ToString("X2"))
            Next
            Dim objects As New List(Of String) From {"<</Type/Catalog/Pages 2 0 R>>", "",
                "<</Type/Font/Subtype/TrueType/BaseFont/Loma/FirstChar 32/LastChar 251/Widths[" & widths.ToString & "]/Encoding<</BaseEncoding/WinAnsiEncoding/Differences[161" & names.ToString & "]>>>>"}
            Dim kids As String = ""
            ' Unlike a laid-out Crystal report, each page holds at most 64 plain text lines, 12
            ' points apart, starting near the top left.
            For first As Integer = 0 To lines.Count - 1 Step 64
                Dim text As New StringBuilder("BT /F1 10 Tf 12 TL 40 800 Td")
                For Each line As String In lines.GetRange(first, Math.Min(64, lines.Count - first))
                    text.Append(" T* (")
                    For Each ch As Char In line
                        Dim code As Integer = AscW(ch)
                        If code > &HE00 AndAlso code < &HE5C Then code = code - &HE00 + &HA0 Else If code > 255 Then code = AscW("?"c)
                        If ch = "("c OrElse ch = ")"c OrElse ch = "\"c Then text.Append("\")
                        text.Append(ChrW(code))
                    Next
                    text.Append(") Tj")
                Next
                text.Append(" ET")
                objects.Add("<</Length " & text.Length & ">>stream" & vbLf & text.ToString & vbLf & "endstream")
                objects.Add("<</Type/Page/Parent 2 0 R/MediaBox[0 0 595 842]/Resources<</Font<</F1 3 0 R>>>>/Contents " & objects.Count & " 0 R>>")
                kids &= objects.Count & " 0 R "
            Next
            objects(1) = "<</Type/Pages/Kids[" & kids & "]/Count " & (objects.Count - 3) \ 2 & ">>"
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim xref As New StringBuilder("xref" & vbLf & "0 " & objects.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For i As Integer = 0 To objects.Count - 1
                xref.Append(pdf.Length.ToString("D10") & " 00000 n " & vbLf)
                pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Return pdf.ToString & xref.ToString & "trailer<</Size " & objects.Count + 1 & "/Root 1 0 R>>" & vbLf & "startxref" & vbLf & pdf.Length & vbLf & "%%EOF"
        End Function
    End Class
End Namespace
