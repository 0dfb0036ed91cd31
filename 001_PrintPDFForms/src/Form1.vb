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
    ''' myDataPath is still Nothing when this runs; Form1_Load sets FormRegistration later.
    ''' </summary>
    Public FormRegistration As String = myDataPath 'use to identfy registration

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ReadTaxData(cbxProfiles.Text, cbxRateTables.Text)
    End Sub

    Public Sub ReadTaxData(ByVal companyName, ByVal Period)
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

            Dim strLine As String
            ReDim strArray(FileAryJurisdiction, FileAryEntries)

            Dim i As Integer
            Dim x As Integer


            'Here I will be creating Array with inputed data from text file in SOLVETEC folder
            For i = 0 To FileAryJurisdiction 'rows, vertical
                strLine = sArray(i)
                sArray1 = strLine.Split(CChar(vbTab))

                For x = 0 To FileAryEntries 'collumns, horizontal
                    ' Rows with fewer than 13 fields leave their remaining cells Nothing instead
                    ' of failing.
                    On Error Resume Next
                    strArray(i, x) = sArray1(x)
                    On Error GoTo 0
                Next x

            Next i
            ' After the loop i is one past the last row, so the header fields go into the piece
            ' after the final line break.
            strArray(i - 1, 1) = companyName
            strArray(i - 1, 2) = Period
            Dim YearQuarterPeriod2 As String

            Dim FirstMonth As String
            Dim LastMonth As String

            Dim PreviousDocDate As String
            Dim NextDocDate As String
            Dim Year1 = Microsoft.VisualBasic.Right(Period, 4)
            YearQuarterPeriod2 = Year1
            ' Period looks like "1Q2013": first character is the quarter, last four the year.
            Select Case Microsoft.VisualBasic.Left(Period, 1)
                Case 1
                    FirstMonth = "03"
                    PreviousDocDate = "31"
                    LastMonth = "30"
                    NextDocDate = "04"
                Case 2
                    FirstMonth = "06"
                    PreviousDocDate = "30"
                    LastMonth = "31"
                    NextDocDate = "07"
                Case 3
                    FirstMonth = "09"
                    PreviousDocDate = "30"
                    LastMonth = "31"
                    NextDocDate = "10"
                Case Else
                    FirstMonth = "12"
                    PreviousDocDate = "31"
                    LastMonth = "31"
                    NextDocDate = "01"
                    YearQuarterPeriod2 = Format(CDbl(Year1) + 1, "0000")
            End Select
            ' For "1Q2013" with a month-first culture this gives 01/01/2013, 03/31/2013 and
            ' 04/30/2013; for "4Q2013" the last date moves into 2014.
            If Microsoft.VisualBasic.Left(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, 1) = "M" Then
                strArray(i - 1, 3) = Format(CDbl(FirstMonth) - 2, "00") + "/01/" + Year1
                strArray(i - 1, 4) = FirstMonth + "/" & PreviousDocDate + "/" + Year1
                strArray(i - 1, 5) = NextDocDate + "/" + LastMonth + "/" + YearQuarterPeriod2
            Else
                strArray(i - 1, 3) = "01" + "/" + Format(CDbl(FirstMonth) - 2, "00") + "/" + Year1
                strArray(i - 1, 4) = PreviousDocDate + "/" + FirstMonth + "/" + Year1
                strArray(i - 1, 5) = LastMonth + "/" + NextDocDate + "/" + YearQuarterPeriod2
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
        Dim WorkingDir As New PrintToPDF.TaxFormFiller
        ' When the data file is missing, the empty 2x2 array from the top is passed on.
        WorkingDir.FillFormONIFTA(strArray)
        Me.Close()
    End Sub
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxProfiles.SelectedIndexChanged

    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim FormSettingFilePath = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath) + "\PrintSetting.txt"
        Dim sr As StreamReader = File.OpenText(FormSettingFilePath)

        myDataPath = sr.ReadToEnd()
        sr.Close()
        ' Holds the position of "False" in the settings text as a string, or "0" when it is
        ' absent.
        FormRegistration = InStr(myDataPath, "False")
        ' The settings text must contain a path ending in "tax"; everything after it is cut away.
        While Not Microsoft.VisualBasic.Right(myDataPath, 3) = "tax"
            myDataPath = Microsoft.VisualBasic.Left(myDataPath, Microsoft.VisualBasic.Len(myDataPath) - 1)
        End While

        Dim NewPrint = myDataPath
        NewPrint = Microsoft.VisualBasic.Right(NewPrint, Microsoft.VisualBasic.Len(NewPrint) - Microsoft.VisualBasic.InStrRev(NewPrint, "\")).ToString
        ' The file name must look like company_period_..., with at least two underscores.
        cbxProfiles.Text = Microsoft.VisualBasic.Left(NewPrint, Microsoft.VisualBasic.InStr(NewPrint, "_") - 1).ToString
        Dim temp2 = Microsoft.VisualBasic.Right(NewPrint, Microsoft.VisualBasic.Len(NewPrint) - Microsoft.VisualBasic.InStr(NewPrint, "_"))
        cbxRateTables.Text = Microsoft.VisualBasic.Left(temp2, Microsoft.VisualBasic.InStr(temp2, "_") - 1).ToString

        Me.Text = myDataPath
        ' The report is run and the form closed straight from Load, without waiting for a click.
        Button1_Click(1, e)
    End Sub

End Class
