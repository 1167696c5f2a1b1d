' Turns a report template and a delimited data file into RTF and PDF output from the command line.
' Main builds input and output base paths from the arguments. dbCSV.getDataSet fills a DataSet
' whose tables come from an XML schema stored beside the template, and the report is bound to that
' DataSet before both exports. The page count becomes the exit code, and any failure exits with 1.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class CrystalPDF

    Public Shared Sub Main()
        Dim sArgs As String() = Environment.GetCommandLineArgs
        Dim iReturn As Integer

        ' GetCommandLineArgs puts the program path at index 0, so three user arguments are
        ' required: output folder, input folder and base file name.
        If sArgs.Length <> 4 Then
            Console.Write("The wrong number of perameters were provided.")
            MessageBox.Show("The wrong number of perameters were provided ", "Winflex RTF Generator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Environment.Exit(1)
        Else

            Dim oReport As New ReportDocument()
            Dim sInput As String
            Dim sOutput As String

            Try

                ' For the arguments out, in and rep, the template and schema are read from in\rep,
                ' while the data file and both exports use out\rep.
                sInput = sArgs(2) & "\" & sArgs(3)
                sOutput = sArgs(1) & "\" & sArgs(3)

                oReport.Load(sInput & ".rpt")
                oReport.SetDataSource(dbCSV.getDataSet(sOutput, sInput))

                ' Forces the report to paginate and keeps the last page number as the process exit
                ' code.
                iReturn = oReport.FormatEngine.GetLastPageNumber(New ReportPageRequestContext)

                oReport.ExportToDisk(ExportFormatType.RichText, sOutput & ".rtf")
                oReport.ExportToDisk(ExportFormatType.PortableDocFormat, sOutput & ".pdf")

            Catch oReportException As Exception
                MessageBox.Show("The RTF generation had a problem " & _
                                 Environment.NewLine & _
                                "Please screen print this message and send to the Winflex team. " & _
                                 Environment.NewLine & Environment.NewLine & _
                                oReportException.ToString, "Winflex RTF Generator Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Environment.Exit(1)
            End Try
            Environment.Exit(iReturn)
        End If
    End Sub

End Class

Public Class dbCSV

    Public Shared Function getDataSet(ByVal fName As String, ByVal xName As String) As DataSet

        Dim ds As New DataSet
        Dim sr As IO.StreamReader
        Dim s As String
        Dim dr As DataRow

        Dim sArray() As String
        Dim col As Integer
        Dim tName As String

        Try
            ds.ReadXmlSchema(xName & ".xml")
            sr = New IO.StreamReader(fName & ".csv", System.Text.Encoding.Default())

            Do While sr.Peek() > 0
                s = sr.ReadLine()

                ' A line starting with þ names the table that receives the data rows that follow
                ' it.
                If Left(s, 1) = "þ" Then
                    tName = s.Substring(1)
                ElseIf s <> "" Then
                    ' Fields split on ÿ fill the columns by position, so their order must match
                    ' the schema's column order.
                    sArray = s.Split("ÿ"c)
                    dr = ds.Tables.Item(tName).NewRow()
                    For col = 0 To sArray.Length - 1
                        dr.Item(col) = sArray(col)
                    Next col
                    ds.Tables.Item(tName).Rows.Add(dr)
                End If
            Loop
            Return (ds)
        Catch ex As Exception
            Throw ex
        Finally
            If Not sr Is Nothing Then sr.Close()
        End Try

    End Function

End Class
