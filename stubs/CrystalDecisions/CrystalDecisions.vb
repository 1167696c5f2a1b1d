' Stand-in for the Crystal Reports runtime, which needs Windows and its native report engine.
' It reads no layout from the .rpt file: the report's lines are the data set's rows, 40 to a page.
Imports UglyToad.PdfPig.Writer
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts

Namespace CrystalDecisions.Shared
    Public Enum ExportFormatType
        RichText
        PortableDocFormat
    End Enum
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportPageRequestContext
    End Class

    Public Class ReportDocument
        Private oLines As New List(Of String)

        Public Sub Load(ByVal file As String)
            IO.File.OpenRead(file).Close()
        End Sub

        Public Sub SetDataSource(ByVal ds As DataSet)
            oLines.Clear()
            For Each t As DataTable In ds.Tables
                For Each r As DataRow In t.Rows
                    oLines.Add(String.Join(" ", r.ItemArray))
                Next
            Next
        End Sub

        ''' <summary>
        ''' Unlike Crystal Reports, whose FormatEngine is a separate engine object, this stub
        ''' returns the report itself, so the page count comes from the data rows alone.
        ''' </summary>
        Public ReadOnly Property FormatEngine As ReportDocument
            Get
                Return Me
            End Get
        End Property

        Public Function GetLastPageNumber(ByVal context As ReportPageRequestContext) As Integer
            Return Math.Max(1, (oLines.Count + 39) \ 40)
        End Function

        Public Sub ExportToDisk(ByVal format As [Shared].ExportFormatType, ByVal file As String)
            Dim rtf As New Text.StringBuilder("{\rtf1\ansi ")
            Dim pdf As New PdfDocumentBuilder
            Dim font = pdf.AddStandard14Font(Standard14Font.Helvetica)
            For p = 0 To GetLastPageNumber(Nothing) - 1
                Dim page = pdf.AddPage(595, 842)
                If p > 0 Then rtf.Append("\page ")
                For i = p * 40 To Math.Min(oLines.Count, p * 40 + 40) - 1
                    page.AddText(oLines(i), 10, New PdfPoint(40, 800 - (i Mod 40) * 19), font)
                    rtf.Append(Text.RegularExpressions.Regex.Replace(oLines(i), "[\\{}]", "\$0") & "\par ")
                Next
            Next
            If format = [Shared].ExportFormatType.RichText Then
                IO.File.WriteAllText(file, rtf.Append("}").ToString)
            Else
                IO.File.WriteAllBytes(file, pdf.Build)
            End If
        End Sub
    End Class
End Namespace
