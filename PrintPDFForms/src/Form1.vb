' Reads a settings file that names a tab-separated data file, turns that file into a grid of rows
' by thirteen columns, stamps the last row with company, period, quarter dates, due date and a
' registration flag, shows the grid as text, hands it to TaxFormFiller.FillFormONIFTA, and closes.
' Form1_Load does the setup and then calls Button1_Click itself, so the whole run happens on load
' without a user click. myDataPath and FormRegistration are filled by Form1_Load and read by
' ReadTaxData, so Load must run first.
Imports System.IO
Imports System.Globalization
Imports System.Reflection


Public Class Form1
    Public myDataPath As String
    ''' <summary>
    ''' CodeBase is a file URI; the folder of its local path is the program's folder.
    ''' </summary>
    Public myAppPath = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath)
    ''' <summary>
    ''' At construction myDataPath is still unset; Form1_Load overwrites this with the InStr
    ''' position of "False" as text, "0" when absent.
    ''' </summary>
    Public FormRegistration As String = myDataPath 'use to identfy registration

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ReadTaxData(cbxProfiles.Text, cbxRateTables.Text)
    End Sub

    Public Sub ReadTaxData(ByVal companyName, ByVal Period)
        ' If the data file is missing, this 2 by 2 array of empty cells is still passed to the
        ' form filler below.
        Dim strArray(,) As String = New String(1, 1) {}
        If File.Exists(myDataPath) Then
            ' Open the file to read from. 
            Dim sr As StreamReader = File.OpenText(myDataPath)
            Dim LocalString As String = sr.ReadToEnd()
            sr.Close()

            Dim sArray() As String
            Dim sArray1() As String
            ' Rows end in CR LF or in LF alone.
            sArray = LocalString.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            Dim FileAryJurisdiction As Long
            FileAryJurisdiction = UBound(sArray)
            sArray1 = sArray(0).Split(CChar(vbTab))
            Dim FileAryEntries As Int64 = 12

            ' ReDim replaces the initial array: one row per split line, columns 0 to 12.
            ReDim strArray(FileAryJurisdiction, FileAryEntries)

            Dim i As Integer
            Dim x As Integer


            'Here I will be creating Array with inputed data from text file in SOLVETEC folder
            For i = 0 To FileAryJurisdiction 'rows, vertical
                sArray1 = sArray(i).Split(CChar(vbTab))

                For x = 0 To FileAryEntries 'collumns, horizontal
                    ' Rows with fewer than 13 fields would raise an index error; it is skipped so
                    ' those cells stay empty, and fields past column 12 are ignored.
                    On Error Resume Next
                    strArray(i, x) = sArray1(x)
                    On Error GoTo 0
                Next x

            Next i
            ' After the loop i is one past the last row, so i - 1 is the last row; when the file
            ' ends with a line break that row is the empty line after it.
            strArray(i - 1, 1) = companyName
            strArray(i - 1, 2) = Period
            Dim DueYear As String

            Dim QuarterEndMonth As String
            Dim DueDay As String

            Dim QuarterEndDay As String
            Dim DueMonth As String
            Dim PeriodYear = Microsoft.VisualBasic.Right(Period, 4)
            DueYear = PeriodYear
            ' Period's first character is the quarter and its last four are the year; quarter 3
            ' gives start 07/01, end 09/30 and due 10/31 of that year.
            Select Case Microsoft.VisualBasic.Left(Period, 1)
                Case 1
                    QuarterEndMonth = "03"
                    QuarterEndDay = "31"
                    DueDay = "30"
                    DueMonth = "04"
                Case 2
                    QuarterEndMonth = "06"
                    QuarterEndDay = "30"
                    DueDay = "31"
                    DueMonth = "07"
                Case 3
                    QuarterEndMonth = "09"
                    QuarterEndDay = "30"
                    DueDay = "31"
                    DueMonth = "10"
                ' Any other first character is treated as quarter 4, due in January of the next
                ' year.
                Case Else
                    QuarterEndMonth = "12"
                    QuarterEndDay = "31"
                    DueDay = "31"
                    DueMonth = "01"
                    DueYear = Format(CDbl(PeriodYear) + 1, "0000")
            End Select
            ' Dates follow the current culture: month first when the short date pattern starts
            ' with "M", otherwise day first.
            If Microsoft.VisualBasic.Left(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, 1) = "M" Then
                strArray(i - 1, 3) = Format(CDbl(QuarterEndMonth) - 2, "00") + "/01/" + PeriodYear
                strArray(i - 1, 4) = QuarterEndMonth + "/" & QuarterEndDay + "/" + PeriodYear
                strArray(i - 1, 5) = DueMonth + "/" + DueDay + "/" + DueYear
            Else
                strArray(i - 1, 3) = "01" + "/" + Format(CDbl(QuarterEndMonth) - 2, "00") + "/" + PeriodYear
                strArray(i - 1, 4) = QuarterEndDay + "/" + QuarterEndMonth + "/" + PeriodYear
                strArray(i - 1, 5) = DueDay + "/" + DueMonth + "/" + DueYear
            End If

            strArray(i - 1, 6) = FormRegistration
            ' Display the file content to a textbox 

            For i = 0 To FileAryJurisdiction 'rows, vertical

                For x = 0 To FileAryEntries 'collumns, horizontal
                    TextBox1.Text += strArray(i, x) & ","
                Next x
                TextBox1.Text += Environment.NewLine
            Next i
        End If
        Dim FormFiller As New PrintToPDF.TaxFormFiller
        FormFiller.FillFormONIFTA(strArray)
        Me.Close()
    End Sub
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxProfiles.SelectedIndexChanged

    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim FormSettingFilePath = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath) + "\PrintSetting.txt"
        Dim sr As StreamReader = File.OpenText(FormSettingFilePath)

        myDataPath = sr.ReadToEnd()
        sr.Close()
        FormRegistration = InStr(myDataPath, "False")
        ' Drops characters from the end until the text ends in "tax", removing any line break or
        ' trailing text after the path.
        While Not Microsoft.VisualBasic.Right(myDataPath, 3) = "tax"
            myDataPath = Microsoft.VisualBasic.Left(myDataPath, Microsoft.VisualBasic.Len(myDataPath) - 1)
        End While

        Dim ReportFileName = myDataPath
        ' Keeps only the file name after the last backslash; a name like A_B_C.tax gives profile A
        ' and rate table B.
        ReportFileName = Microsoft.VisualBasic.Right(ReportFileName, Microsoft.VisualBasic.Len(ReportFileName) - Microsoft.VisualBasic.InStrRev(ReportFileName, "\"))
        cbxProfiles.Text = Microsoft.VisualBasic.Left(ReportFileName, Microsoft.VisualBasic.InStr(ReportFileName, "_") - 1)
        Dim NameAfterCompany = Microsoft.VisualBasic.Right(ReportFileName, Microsoft.VisualBasic.Len(ReportFileName) - Microsoft.VisualBasic.InStr(ReportFileName, "_"))
        cbxRateTables.Text = Microsoft.VisualBasic.Left(NameAfterCompany, Microsoft.VisualBasic.InStr(NameAfterCompany, "_") - 1)

        Me.Text = myDataPath
        ' Runs the button handler directly so processing starts as soon as the form loads.
        Button1_Click(1, e)
    End Sub

End Class
