Imports System.Globalization
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The Ontario IFTA report as the program runs it: PrintSetting.txt and a report beside
''' PrintPDFForms.exe, Form1 shown so that Form1_Load reads them and fills the merged PDF.
''' </summary>
Public Class IftaReportTests
    ''' <summary>
    ''' Folder of the assembly that holds Form1, found by turning its CodeBase URI into a local
    ''' path. PrintSetting.txt and the AcmeHaul report folders are written here, where Form1_Load
    ''' looks for them.
    ''' </summary>
    Private Shared ReadOnly AppFolder As String = Path.GetDirectoryName(New Uri(GetType(Form1).Assembly.CodeBase).LocalPath)
    ' A first quarter of next year, so the due date is always ahead and no late-filing prompt shows.
    Private Shared ReadOnly Period As String = "1Q" & (Date.Today.Year + 1)
    ''' <summary>
    ''' Same year as Period, used to build the expected date strings on the cover.
    ''' </summary>
    Private Shared ReadOnly Year As String = CStr(Date.Today.Year + 1)
    ''' <summary>
    ''' Every test starts from this report text and edits a copy of it by plain string replacement.
    ''' </summary>
    Private Shared ReadOnly Sample As String = File.ReadAllText(Path.Combine(AppFolder, "AcmeHaul_4Q2027_report.tax"))

    ' Form1's TextBox1, as the last hand-over left it.
    Private Shared Shown As String

    ''' <summary>
    ''' Expected merged PDF path,
    ''' AppFolder/AcmeHaul/&lt;quarter&gt;/AcmeHaul_&lt;quarter&gt;_Ontario.pdf; for quarter
    ''' "1Q&lt;year&gt;" the file is AcmeHaul_1Q&lt;year&gt;_Ontario.pdf inside folder
    ''' 1Q&lt;year&gt;.
    ''' </summary>
    Private Shared Function Merged(quarter As String) As String
        Return Path.Combine(AppFolder, "AcmeHaul", quarter, "AcmeHaul_" & quarter & "_Ontario.pdf")
    End Function

    ''' <summary>Hands the report over as the IFTA program does; returns what Form1_Load raised.</summary>
    Private Shared Function HandOver(report As String, quarter As String) As List(Of Exception)
        ' The report is written into the same folder that the merged PDF is expected in.
        Dim folder = Path.GetDirectoryName(Merged(quarter))
        Directory.CreateDirectory(folder)
        Dim reportPath = Path.Combine(folder, "AcmeHaul_" & quarter & "_report.tax")
        File.WriteAllText(reportPath, report)
        ' PrintSetting.txt gets two CRLF-ended lines: the report path with '/' changed to '\',
        ' then "False".
        File.WriteAllText(Path.Combine(AppFolder, "PrintSetting.txt"), reportPath.Replace("/", "\") & vbCrLf & "False" & vbCrLf)

        Dim failures As New List(Of Exception)
        ' Exceptions raised while Load runs reach Application.ThreadException instead of leaving
        ' Show, so this handler collects them. It is removed in Finally so that a later test's
        ' exceptions never go into this list.
        Dim handler As ThreadExceptionEventHandler = Sub(sender, e) failures.Add(e.Exception)
        AddHandler Application.ThreadException, handler
        Try
            Using form As New Form1
                Try
                    ' Show raises Load, which reads PrintSetting.txt and produces the PDF.
                    form.Show()
                Catch ex As ObjectDisposedException
                    ' Mono's Form.SetVisibleCore after a Load that ended the form.
                End Try
                ' TextBox1 is read before the Using disposes the form. Single throws unless
                ' exactly one control has that name.
                Shown = form.Controls.Find("TextBox1", True).Single().Text
            End Using
        Finally
            RemoveHandler Application.ThreadException, handler
        End Try
        ' iTextSharp.LGPLv2.Core leaves the files it wrote open until they are finalized.
        GC.Collect()
        ' Finalizers run here so those files are closed before a test reads, deletes or overwrites
        ' them.
        GC.WaitForPendingFinalizers()
        Return failures
    End Function

    ''' <summary>Runs the report for the quarter (by default Period) and returns the merged PDF.</summary>
    Private Shared Function RunReport(report As String, Optional quarter As String = Nothing) As String
        ' Without a quarter the run uses Period.
        quarter = If(quarter, Period)
        Dim pdf = Merged(quarter)
        ' Any PDF left by an earlier run is removed, so the Exists assertion below shows that this
        ' run wrote the file.
        If File.Exists(pdf) Then File.Delete(pdf)
        Dim failures = HandOver(report, quarter)
        ' Only the opener of the finished PDF may fail: Mono cannot shell-execute a document.
        Assert.All(failures, Sub(ex) Assert.IsType(Of ComponentModel.Win32Exception)(ex))
        Assert.True(File.Exists(pdf), pdf)
        Return pdf
    End Function

    ''' <summary>Runs the action, answering each message box it shows; returns their count.</summary>
    Private Shared Function AnswerPrompts(answer As DialogResult, action As Action) As Integer
        Dim count = 0
        ' A Windows Forms timer ticks on this UI thread while a message box runs its own message
        ' loop. Each tick clicks, on every open form except Form1, the button whose text is the
        ' answer's name, for example "Yes" for DialogResult.Yes.
        Using timer As New Windows.Forms.Timer With {.Interval = 300}
            AddHandler timer.Tick, Sub()
                                       For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) Not TypeOf f Is Form1).ToList()
                                           count += 1
                                           box.Controls.OfType(Of Button)().First(Function(b) b.Text = answer.ToString()).PerformClick()
                                       Next
                                   End Sub
            timer.Start()
            ' The action runs on this thread, so ticks happen only while something inside it pumps
            ' messages.
            action()
        End Using
        Return count
    End Function

    Private Shared Function Jurisdictions(count As Integer) As String
        ' Builds count tab-separated Diesel rows coded XA, XB, and so on, since 65 is 'A';
        ' Jurisdictions(17) gives XA to XQ. Tests insert them before the Totals line and leave
        ' that line as it is, so the expected totals stay the sample's own.
        Return String.Concat(Enumerable.Range(0, count).Select(Function(k) "X" & ChrW(65 + k) & vbTab & "Diesel" & vbTab & "100" & vbTab & "100" & vbTab & vbTab & "34" & vbTab & "34" & vbTab & "0" & vbTab & "0.150" & vbTab & "0.00" & vbTab & "0.00" & vbTab & "0.00" & vbLf))
    End Function

    Private Shared Function PageText(pdf As String, page As Integer) As String
        ' Equal -f and -l values extract a single page, and "-" sends the text to standard output,
        ' which is read below.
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
        ' Returns the first line whose text, after leading spaces, starts with label, and throws
        ' if there is none. Lines are split on LF only.
        Return text.Split(ControlChars.Lf).First(Function(l) l.TrimStart().StartsWith(label))
    End Function

    <Fact>
    Public Sub SampleReportBecomesTheMergedOntarioReturn()
        Dim merged = RunReport(Sample)
        ' A cover page plus one schedule page.
        Assert.Equal(2, PageCount(merged))
        Dim cover = PageText(merged, 1)
        Assert.Contains("AcmeHaul", RowOf(cover, "USERNAME"))
        Assert.Contains("Toronto", RowOf(cover, "CITY"))
        ' A first quarter runs from 1 January to 31 March, and its due date is 30 April.
        Assert.Contains("01-Jan-" & Year & " to 31-Mar-" & Year, RowOf(cover, "FIRSTDATELASTDATE"))
        Assert.Contains("30-Apr-" & Year, RowOf(cover, "DUEDATE"))
        Assert.Matches("VOID\s+VOID", RowOf(cover, "VOID"))
        Assert.Contains("X", RowOf(cover, "DIESEL"))
        Assert.Contains("70000", RowOf(cover, "DKILOMETERS"))
        Assert.Contains("23728", RowOf(cover, "DLITERS"))
        Assert.Contains("2.95", RowOf(cover, "DKPL"))
        ' On time, the PENALTY row holds only its label.
        Assert.Equal("PENALTY", RowOf(cover, "PENALTY").Trim())
        Assert.Contains("468.02", RowOf(cover, "PAYMENT"))
        Assert.Contains("00000012345678", RowOf(cover, "IFTAIDBOTTOM"))
        Assert.Contains(Year & "0331", RowOf(cover, "DATEBOTTOM"))

        Dim schedule = PageText(merged, 2)
        Assert.Matches("VOID\s+VOID", RowOf(schedule, "Ontario IFTA"))
        ' 14237 is 42000 / 2.95 rounded, and -763 is 14237 - 15000.
        Assert.Matches("D\s+ON\s+42000\s+42000\s+14237\s+15000\s+-763\s+1430\s+-109.11\s+0.00\s+-109.11", schedule)
        Assert.Matches("D\s+QC\s+18500\s.*\s2020\s+862.74\s+3.10\s+865.84", schedule)
        Assert.Matches("D\s+MI\s.*\s0823\s", schedule)
        ' 464.92 + 3.10 = 468.02, the same PAYMENT value the cover shows.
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
        ' The 17 added rows follow the sample's own. The schedule on page two ends at XO, the
        ' fifteenth added row, and XP, XQ and the totals move to page three.
        Dim merged = RunReport(Sample.Replace("Totals" & vbTab, Jurisdictions(17) & "Totals" & vbTab))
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
    Public Sub EighteenJurisdictionsKeepTheirTotalsOnPageTwo()
        ' Fifteen added rows bring the schedule to the eighteen in the test's name, and the totals
        ' still fit on page two.
        Dim merged = RunReport(Sample.Replace("Totals" & vbTab, Jurisdictions(15) & "Totals" & vbTab))
        Assert.Equal(2, PageCount(merged))
        Assert.Matches("Totals\s+70000\s+70000\s+23728\s+23728\s+0\s+464.92\s+3.10\s+468.02", PageText(merged, 2))
    End Sub

    <Fact>
    Public Sub WindowsLineEndingsGiveTheSameRows()
        RunReport(Sample)
        ' TextBox1 from the LF run, compared below with the CRLF run.
        Dim rows = Shown
        RunReport(Sample.Replace(vbLf, vbCrLf))
        Assert.Equal(rows, Shown)
    End Sub

    <Fact>
    Public Sub FailedMergeIsReportedAndNothingOpened()
        Dim pdf = Merged("2Q" & Year)
        ' A directory at the merged PDF's path makes writing it fail. Single also checks that no
        ' second failure, such as the opener's Win32Exception, was raised.
        Directory.CreateDirectory(pdf)
        Dim failure = Assert.Single(HandOver(Sample, "2Q" & Year))
        Assert.IsType(Of UnauthorizedAccessException)(failure)
    End Sub

    <Fact>
    Public Sub LatePenaltyIsFivePercentToTheCent()
        ' A quarter two years back is past due, so exactly one late-filing prompt is expected, and
        ' it is answered Yes.
        Dim late = "4Q" & (Date.Today.Year - 2)
        Dim merged As String = Nothing
        Assert.Equal(1, AnswerPrompts(DialogResult.Yes, Sub() merged = RunReport(Sample.Replace("464.92", "1234.56"), late)))
        Dim cover = PageText(merged, 1)
        ' 5% of 1234.56 is 61.728, which rounds to 61.73, and 1234.56 + 3.10 + 61.73 = 1299.39.
        Assert.Contains("61.73", RowOf(cover, "PENALTY"))
        Assert.Contains("1299.39", RowOf(cover, "PAYMENT"))
    End Sub

    <Fact>
    Public Sub ReturnPreparedOnItsDueDateIsNotLate()
        ' A 6-by-13 table of empty strings is passed straight to FillFormONIFTA. It is set up as
        ' fuel type, Totals label, tax amount, then row 5 with the folder name and the period.
        Dim data = New String(5, 12) {}
        For row = 0 To 5
            For column = 0 To 12
                data(row, column) = ""
            Next
        Next
        data(0, 0) = "Diesel" : data(2, 0) = "Totals" : data(3, 9) = "1234.56"
        data(5, 1) = "OnTime" : data(5, 2) = Period
        ' All three dates in row 5 are today's short date in the current culture.
        data(5, 3) = Date.Today.ToShortDateString() : data(5, 4) = data(5, 3) : data(5, 5) = data(5, 3)
        ' The output folder must exist. A count of zero prompts shows that no late-filing question
        ' appeared, and the Win32Exception comes from opening the finished PDF.
        Directory.CreateDirectory(Path.Combine(AppFolder, "OnTime", Period))
        Assert.Equal(0, AnswerPrompts(DialogResult.Yes, Sub() Assert.Throws(Of ComponentModel.Win32Exception)(Sub() Call New PrintToPDF.TaxFormFiller().FillFormONIFTA(data))))
    End Sub

    <Fact>
    Public Sub DayFirstCultureGivesTheSameDates()
        Dim culture = Thread.CurrentThread.CurrentCulture
        ' en-GB reads dates day first. The expected strings do not change, so the output must not
        ' depend on culture. Finally restores the culture because the other tests run on this same
        ' thread.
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
    Public Sub TooShortRateIsShownAsItStands()
        ' QC's rate 0.202 becomes "0", and the row still shows 862.74 after it.
        Dim schedule = PageText(RunReport(Sample.Replace(vbTab & "0.202" & vbTab, vbTab & "0" & vbTab)), 2)
        Assert.Matches("D\s+QC\s.*\s0\s+862.74", schedule)
    End Sub
End Class
