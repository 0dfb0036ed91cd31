Imports System.Globalization
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The Ontario IFTA report as the program runs it: PrintSetting.txt and a report beside
''' PrintPDFForms.exe, Form1 shown so that Form1_Load reads them and fills the merged PDF.
''' </summary>
Public Class IftaReportTests
    Private Shared ReadOnly AppFolder As String = Path.GetDirectoryName(New Uri(GetType(Form1).Assembly.CodeBase).LocalPath)
    ' A first quarter of next year, so the due date is always ahead and no late-filing prompt shows.
    Private Shared ReadOnly Period As String = "1Q" & (Date.Today.Year + 1)
    Private Shared ReadOnly Year As String = CStr(Date.Today.Year + 1)
    Private Shared ReadOnly Sample As String = File.ReadAllText(Path.Combine(AppFolder, "AcmeHaul_4Q2027_report.tax"))

    ''' <summary>Hands the report over as the IFTA program does and returns the merged PDF.</summary>
    Private Shared Function RunReport(report As String) As String
        Dim folder = Path.Combine(AppFolder, "AcmeHaul", Period)
        Directory.CreateDirectory(folder)
        Dim reportPath = Path.Combine(folder, "AcmeHaul_" & Period & "_report.tax")
        File.WriteAllText(reportPath, report)
        File.WriteAllText(Path.Combine(AppFolder, "PrintSetting.txt"), reportPath.Replace("/", "\") & vbCrLf & "False" & vbCrLf)
        Dim merged = Path.Combine(folder, "AcmeHaul_" & Period & "_Ontario.pdf")
        File.Delete(merged)

        Dim failures As New List(Of Exception)
        Dim handler As ThreadExceptionEventHandler = Sub(sender, e) failures.Add(e.Exception)
        AddHandler Application.ThreadException, handler
        Try
            Using form As New Form1
                Try
                    form.Show()
                Catch ex As ObjectDisposedException
                    ' Mono's Form.SetVisibleCore after a Load that ended the form.
                End Try
            End Using
        Finally
            RemoveHandler Application.ThreadException, handler
        End Try
        ' Form1 leaves its readers of PrintSetting.txt and the report open until the program ends.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' Only the opener of the finished PDF may fail: Mono cannot shell-execute a document.
        Assert.All(failures, Sub(ex) Assert.IsType(Of ComponentModel.Win32Exception)(ex))
        Assert.True(File.Exists(merged), merged)
        Return merged
    End Function

    Private Shared Function PageText(pdf As String, page As Integer) As String
        Dim start As New ProcessStartInfo("pdftotext", String.Format("-layout -f {0} -l {0} ""{1}"" -", page, pdf)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(start)
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    Private Shared Function PageCount(pdf As String) As Integer
        Return New iTextSharp.text.pdf.PdfReader(pdf).NumberOfPages
    End Function

    Private Shared Function RowOf(text As String, label As String) As String
        Return text.Split(ControlChars.Lf).First(Function(l) l.TrimStart().StartsWith(label))
    End Function

    <Fact>
    Public Sub SampleReportBecomesTheMergedOntarioReturn()
        Dim merged = RunReport(Sample)
        Assert.Equal(2, PageCount(merged))
        Dim cover = PageText(merged, 1)
        Assert.Contains("AcmeHaul", RowOf(cover, "USERNAME"))
        Assert.Contains("Toronto", RowOf(cover, "CITY"))
        Assert.Contains("01-Jan-" & Year & " to 31-Mar-" & Year, RowOf(cover, "FIRSTDATELASTDATE"))
        Assert.Contains("30-Apr-" & Year, RowOf(cover, "DUEDATE"))
        Assert.Matches("VOID\s+VOID", RowOf(cover, "VOID"))
        Assert.Contains("X", RowOf(cover, "DIESEL"))
        Assert.Contains("70000", RowOf(cover, "DKILOMETERS"))
        Assert.Contains("23728", RowOf(cover, "DLITERS"))
        Assert.Contains("2.95", RowOf(cover, "DKPL"))
        Assert.Equal("PENALTY", RowOf(cover, "PENALTY").Trim())
        Assert.Contains("468.02", RowOf(cover, "PAYMENT"))
        Assert.Contains("00000012345678", RowOf(cover, "IFTAIDBOTTOM"))
        Assert.Contains(Year & "0331", RowOf(cover, "DATEBOTTOM"))

        Dim schedule = PageText(merged, 2)
        Assert.Matches("VOID\s+VOID", RowOf(schedule, "Ontario IFTA"))
        Assert.Matches("D\s+ON\s+42000\s+42000\s+14237\s+15000\s+-763\s+1430\s+-109.11\s+0.00\s+-109.11", schedule)
        Assert.Matches("D\s+QC\s+18500\s.*\s2020\s+862.74\s+3.10\s+865.84", schedule)
        Assert.Matches("D\s+MI\s.*\s0823\s", schedule)
        Assert.Matches("Totals\s+70000\s+70000\s+23728\s+23728\s+0\s+464.92\s+3.10\s+468.02", schedule)
    End Sub

    <Fact>
    Public Sub GasolineReportFillsTheGasolineFields()
        Dim cover = PageText(RunReport(Sample.Replace("Diesel", "Gasoline")), 1)
        Assert.Equal("DIESEL", RowOf(cover, "DIESEL").Trim())
        Assert.Equal("DKILOMETERS", RowOf(cover, "DKILOMETERS").Trim())
        Assert.Contains("X", RowOf(cover, "GASOLINE"))
        Assert.Contains("70000", RowOf(cover, "GKILOMETERS"))
        Assert.Contains("23728", RowOf(cover, "GLITERS"))
        Assert.Contains("2.95", RowOf(cover, "GKPL"))
    End Sub

    <Fact>
    Public Sub MoreThanEighteenJurisdictionsGoOnPageThree()
        Dim extra = String.Concat(Enumerable.Range(0, 17).Select(Function(k) "X" & ChrW(65 + k) & vbTab & "Diesel" & vbTab & "100" & vbTab & "100" & vbTab & vbTab & "34" & vbTab & "34" & vbTab & "0" & vbTab & "0.150" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "0.00" & vbLf))
        Dim merged = RunReport(Sample.Replace("Totals" & vbTab, extra & "Totals" & vbTab))
        Assert.Equal(3, PageCount(merged))
        Dim page2 = PageText(merged, 2)
        Assert.Matches("D\s+XO\s", page2)
        Assert.DoesNotMatch("XP|Totals\s+\d", page2)
        Dim page3 = PageText(merged, 3)
        Assert.Matches("VOID\s+VOID", RowOf(page3, "Ontario IFTA"))
        Assert.Matches("D\s+XP\s+100\s+100\s+34\s+34\s+0\s+1500\s", page3)
        Assert.Matches("D\s+XQ\s", page3)
        Assert.Matches("Totals\s+70000\s+70000\s+23728\s+23728\s+0\s+464.92\s+3.10\s+468.02", page3)
    End Sub

    <Fact>
    Public Sub DayFirstCultureGivesTheSameDates()
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Try
            Dim cover = PageText(RunReport(Sample), 1)
            Assert.Contains("01-Jan-" & Year & " to 31-Mar-" & Year, RowOf(cover, "FIRSTDATELASTDATE"))
            Assert.Contains("30-Apr-" & Year, RowOf(cover, "DUEDATE"))
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub TooShortRateKeepsThePreviousRate()
        Dim schedule = PageText(RunReport(Sample.Replace(vbTab & "0.202" & vbTab, vbTab & "0" & vbTab)), 2)
        Assert.Matches("D\s+QC\s.*\s1430\s+862.74", schedule)
    End Sub
End Class
