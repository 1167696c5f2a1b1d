Imports UglyToad.PdfPig

Public Class CrystalPDFTests
    ''' <summary>
    ''' Each test gets a new random temp folder, because xUnit builds one class instance per test.
    ''' Every file a test writes or reads is this path plus an extension: .xml, .csv, .rpt, .rtf or
    ''' .pdf.
    ''' </summary>
    Private ReadOnly sBase As String = IO.Directory.CreateDirectory(IO.Path.GetTempPath() & IO.Path.GetRandomFileName()).FullName & "/T"

    ' Writes the schema of tables A (Name, Age) and B (Year, Amount) and the csv lines.
    Private Function Write(ByVal ParamArray sLines As String()) As String
        Dim ds As New DataSet
        ds.Tables.Add("A").Columns.Add("Name")
        ds.Tables("A").Columns.Add("Age", GetType(Integer))
        ds.Tables.Add("B").Columns.Add("Year", GetType(Integer))
        ds.Tables("B").Columns.Add("Amount", GetType(Decimal))
        ds.WriteXmlSchema(sBase & ".xml")
        IO.File.WriteAllLines(sBase & ".csv", sLines)
        Return sBase
    End Function

    <Fact>
    Public Sub ExportWritesRtfAndPdfAndExitsWithPageCount()
        ' Forty-five rows under one table line give (45 + 39) \ 40 = 2 pages of 40 lines, so row
        ' 45 is the first line on page 2 and the exit code should be 2.
        Write(Enumerable.Range(1, 45).Select(Function(i) "Name" & i & "ÿ" & i).Prepend("þA").ToArray())
        ' An empty .rpt is enough because the report file is only opened and closed, never read.
        IO.File.WriteAllText(sBase & ".rpt", "")
        Dim sFolder = IO.Path.GetDirectoryName(sBase)
        Dim p = Process.Start(New ProcessStartInfo(AppDomain.CurrentDomain.BaseDirectory & "/CrystalPDF.exe", $"{sFolder} {sFolder} T") With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(2, p.ExitCode)
        Assert.Contains("Name45 45\par", IO.File.ReadAllText(sBase & ".rtf"))
        Using pdf = PdfDocument.Open(sBase & ".pdf")
            Assert.Contains("Name1 1", pdf.GetPage(1).Text)
            Assert.Contains("Name45 45", pdf.GetPage(2).Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetDataSetSwitchesTablesAndTypesFieldsByPosition()
        ' The blank line adds no row, and the second þA appends to table A again, so A holds Ann
        ' and Bob. Fields take the Integer and Decimal types from the schema by position.
        Dim ds = dbCSV.getDataSet(Write("þA", "Annÿ42", "", "þB", "2026ÿ1000.50", "þA", "Bobÿ7"), sBase)
        Assert.Equal(2, ds.Tables("A").Rows.Count)
        Assert.Equal(Of Object)(7, ds.Tables("A").Rows(1)("Age"))
        Assert.Equal(Of Object)(1000.5D, ds.Tables("B").Rows(0)("Amount"))
    End Sub

    <Fact>
    Public Sub GetDataSetThrowsOnRowBeforeTableLine()
        Assert.ThrowsAny(Of Exception)(Function() dbCSV.getDataSet(Write("Annÿ42"), sBase))
    End Sub
End Class
