' Stand-in for the Crystal Reports runtime: only what the report page calls.
' It lays out no .rpt file: ExportToHttpResponse writes the data source as a plain PDF through PDFsharp.
Imports System.IO
Imports System.Web
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace CrystalDecisions.Web
    ''' <summary>
    ''' An empty control here, without the Crystal Reports viewer's members such as ReportSource.
    ''' </summary>
    Public Class CrystalReportViewer
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace

Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        PortableDocFormat
    End Enum
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportDocument
        Implements IDisposable
        Private fileName As String
        Private dataSource As DataSet

        ''' <summary>
        ''' Only checks that the file exists and keeps its name for the PDF's first line; Crystal
        ''' Reports' Load opens and reads the report file itself.
        ''' </summary>
        Public Sub Load(ByVal fileName As String)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("Report file not found", fileName)
            Me.fileName = fileName
        End Sub

        Public Sub SetDataSource(ByVal dataSet As DataSet)
            dataSource = dataSet
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            dataSource = Nothing
        End Sub

        Public Sub ExportToHttpResponse(ByVal formatType As CrystalDecisions.Shared.ExportFormatType, ByVal response As HttpResponse, ByVal asAttachment As Boolean, ByVal attachmentName As String)
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New GarudaFontResolver
            Dim font As New XFont("Garuda", 10)
            Dim document As New PdfDocument
            Dim gfx As XGraphics = Nothing
            Dim y As Double = 1000
            Dim lines As New List(Of String) From {Path.GetFileName(fileName)}
            For Each table As DataTable In dataSource.Tables
                lines.Add("")
                lines.Add(table.TableName)
                For Each row As DataRow In table.Rows
                    For Each column As DataColumn In table.Columns
                        lines.Add("    " & column.ColumnName & ": " & row(column).ToString())
                    Next
                    lines.Add("")
                Next
            Next
            For Each line As String In lines
                If y > 800 Then
                    gfx = XGraphics.FromPdfPage(document.AddPage())
                    y = 40
                End If
                gfx.DrawString(line, font, XBrushes.Black, 40, y)
                y += 14
            Next
            Dim stream As New MemoryStream
            document.Save(stream)
            response.Clear()
            response.ContentType = "application/pdf"
            response.AddHeader("Content-Disposition", If(asAttachment, "attachment", "inline") & "; filename=" & attachmentName & ".pdf")
            response.BinaryWrite(stream.ToArray())
            response.End()
        End Sub
    End Class

    Friend Class GarudaFontResolver
        Implements IFontResolver

        Public Function ResolveTypeface(ByVal familyName As String, ByVal bold As Boolean, ByVal italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo("Garuda")
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
            Return File.ReadAllBytes("/usr/share/fonts/truetype/tlwg/Garuda.ttf")
        End Function
    End Class
End Namespace
