' Fills PDF tax form templates with iTextSharp and saves flattened copies, so the filled values
' become fixed page content. The Ontario fuel tax path takes a two-dimensional array and reads
' each value from a fixed row and column. It writes a first page and four continuation pages as
' separate files, then joins the pages in use into one PDF through a private merge routine and
' opens the result. A second path sets one field in another template. Two listing methods put a
' template's AcroField names into a text box; these are the names that SetField calls use.
Imports System.IO
Imports System.Text
Imports iTextSharp
Imports iTextSharp.text.pdf.PdfWriter
Imports System.Windows.Forms
''' <summary>
''' Holds form-filling routines, a title-like Text string and the text box that the field-listing
''' methods write into.
''' </summary>
Public Class TaxFormFiller
#Region "Public Properties"
    ''' <summary>
    ''' Plain auto-property; each listing method appends " - " and its template path to it, so calls
    ''' made one after another add up.
    ''' </summary>
    Property Text As String
    ''' <summary>
    ''' Opens the template, sets one cell of the page 2 table, and reads fields f1_09 and f1_10 into
    ''' a status string. It then flattens the fields and closes the stamper, which writes the output
    ''' file. The companyName argument is not read.
    ''' </summary>
    Public Sub FillFormf2290(ByVal companyName As Object)
        Dim destinationFolder As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
        Dim sPDFTemplate, sPDFOut As String
        Dim pdfReader As iTextSharp.text.pdf.PdfReader
        Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
        Dim pdfFormFields As iTextSharp.text.pdf.AcroFields

        'setup stuff.
        sPDFTemplate = "C:\Users\Pribetia\Desktop\f2290.pdf"
        sPDFOut = "C:\Users\Pribetia\Documents\PDF Creator\PDF Generator_VB latest\Final_f2290.pdf"
        pdfReader = New iTextSharp.text.pdf.PdfReader(sPDFTemplate)
        ' FileMode.Create replaces any existing output file with the stamped copy.
        pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, New FileStream(sPDFOut, FileMode.Create))
        pdfFormFields = pdfStamper.AcroFields

        'The names of the text fields may be obtained by unzipping the PDF
        'and viewing the template file in Notepad. Look for the AcroFields.

        pdfFormFields.SetField("topmostSubform[0].Page2[0].TaxCompTableBody[0].Row15[0].Cell7[0]", "one")
        ' GetField returns the values the stamper's fields hold, here the ones carried over from
        ' the template.
        Dim Completedf2290 As String = "f2290 Completed for " & pdfFormFields.GetField("f1_09(0)") & " " & pdfFormFields.GetField("f1_10(0)")

        'Close out the PDF.
        pdfStamper.FormFlattening = True
        ' Close writes the flattened result through the FileStream passed to the stamper; the
        ' output file is not complete until this call.
        pdfStamper.Close()

    End Sub

    ''' <summary>
    ''' Builds the Ontario return from TaxArray, a two-dimensional array indexed (row, column). Row
    ''' 0 holds the filer header, rows from 2 hold jurisdiction lines up to a row ending in
    ''' "Totals", and the last row (UBound) holds the account name, period dates, due date and void
    ''' flag. Rows UBound-2 and UBound-3 feed the page 1 summary. The last row's columns 1 and 2
    ''' also name the two nested output folders and prefix every file name, so those folders must
    ''' already exist under the program folder.
    ''' </summary>
    Sub FillFormONIFTA(ByVal TaxArray As Array)

        ' CodeBase is a file URI; the folder of its local path is the program's folder.
        Dim destinationFolder As String = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath)
        ' A failed Kill for any of the six earlier outputs, missing or locked, is skipped here, so
        ' a first run with no old files still goes on.
        On Error Resume Next ' Stops error to see if file is open
        Kill(destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario.pdf")
        Kill(destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario1.pdf")
        Kill(destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario2.pdf")
        Kill(destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario3.pdf")
        Kill(destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario4.pdf")
        Kill(destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario5.pdf")
        ' Normal error handling is back from here on, so a template that can't be read or an
        ' output that can't be created raises an exception.
        On Error GoTo 0

        ' Pages 2 to 5 each get their own template path, output path, reader, stamper and field
        ' set, because every continuation page is a separate copy of one form with its own 18 row
        ' slots.
        Dim sPDFTemplate01, sPDFTemplate02, sPDFTemplate03, sPDFTemplate04, sPDFTemplate05, sPDFOut01, sPDFOut02, sPDFOut03, sPDFOut04, sPDFOut05, sRowName As String    'ON
        Dim pdfReader01, pdfReader02, pdfReader03, pdfReader04, pdfReader05 As iTextSharp.text.pdf.PdfReader
        Dim pdfStamper01, pdfStamper02, pdfStamper03, pdfStamper04, pdfStamper05 As iTextSharp.text.pdf.PdfStamper
        Dim pdfFormFields01, pdfFormFields02, pdfFormFields03, pdfFormFields04, pdfFormFields05 As iTextSharp.text.pdf.AcroFields
        Dim sTaxRate02, sTaxRate03, sTaxRate04, sTaxRate05 As String

        ' Page 1 uses its own template; every later page uses ONP2F.pdf.
        sPDFTemplate01 = destinationFolder & "\Forms\ONP1F.pdf"  'ON Page 1
        sPDFOut01 = destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario1.pdf"
        pdfReader01 = New iTextSharp.text.pdf.PdfReader(sPDFTemplate01)
        pdfStamper01 = New iTextSharp.text.pdf.PdfStamper(pdfReader01, New FileStream(sPDFOut01, FileMode.Create))
        pdfFormFields01 = pdfStamper01.AcroFields

        ' Only the reader is made here; the page 3 stamper is created just before the loop, which
        ' is the first place page 3 is written.
        sPDFTemplate03 = destinationFolder & "\Forms\ONP2F.pdf"  'ON Page 3
        sPDFOut03 = destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario3.pdf"
        pdfReader03 = New iTextSharp.text.pdf.PdfReader(sPDFTemplate03)

        sPDFTemplate04 = destinationFolder & "\Forms\ONP2F.pdf"  'ON Page 4
        sPDFOut04 = destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario4.pdf"
        pdfReader04 = New iTextSharp.text.pdf.PdfReader(sPDFTemplate04)
        pdfStamper04 = New iTextSharp.text.pdf.PdfStamper(pdfReader04, New FileStream(sPDFOut04, FileMode.Create))
        pdfFormFields04 = pdfStamper04.AcroFields

        sPDFTemplate05 = destinationFolder & "\Forms\ONP2F.pdf"  'ON Page 5
        sPDFOut05 = destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario5.pdf"
        pdfReader05 = New iTextSharp.text.pdf.PdfReader(sPDFTemplate05)
        pdfStamper05 = New iTextSharp.text.pdf.PdfStamper(pdfReader05, New FileStream(sPDFOut05, FileMode.Create))
        pdfFormFields05 = pdfStamper05.AcroFields

        Dim icardNumberIndex As Integer
        Dim PlusFlag As Short = 0
        Dim Penalty As Double
        ' All of pages 2 to 5 need open stampers before the loop, because a row can land on any of
        ' them and each stamper is closed after the loop.
        pdfStamper03 = New iTextSharp.text.pdf.PdfStamper(pdfReader03, New FileStream(sPDFOut03, FileMode.Create))
        pdfFormFields03 = pdfStamper03.AcroFields
        ' iRecCount is the last row index, and every header lookup below is measured from it. With
        ' 30 rows it is 29, the totals row read is 27 and the kilometres-per-litre row is 26.
        Dim iRecCount As Integer = UBound(TaxArray)

        'Fill Fields Page 1

        'The names of the text fields may be obtained by unzipping the PDF
        'and viewing the template file in Notepad. Look for the AcroFields.

        pdfFormFields01.SetField("USERNAME", TaxArray(iRecCount, 1))
        ' Header fields come from row 0: address, city, state, postal code, IFTA id, and the
        ' preparer's name, title and phone. The account name comes from the last row.
        pdfFormFields01.SetField("ADDRESS", TaxArray(0, 1))
        pdfFormFields01.SetField("CITY", TaxArray(0, 2))
        pdfFormFields01.SetField("ST", TaxArray(0, 3))
        pdfFormFields01.SetField("ZIP", TaxArray(0, 4))
        pdfFormFields01.SetField("IFTAID", TaxArray(0, 6))
        pdfFormFields01.SetField("PREPARERNAME", TaxArray(0, 8))
        pdfFormFields01.SetField("PREPARERTITLE", TaxArray(0, 9))
        pdfFormFields01.SetField("PREPARERPHONE", TaxArray(0, 11))
        ' DateValue parses the stored text by the current culture; the dates are printed as day,
        ' short month name and four-digit year.
        pdfFormFields01.SetField("FIRSTDATELASTDATE", DateValue(TaxArray(iRecCount, 3)).ToString("dd-MMM-yyyy") & " to " & DateValue(TaxArray(iRecCount, 4)).ToString("dd-MMM-yyyy"))
        pdfFormFields01.SetField("DUEDATE", DateValue(TaxArray(iRecCount, 5)).ToString("dd-MMM-yyyy"))

        ' A last-row column 6 that Val reads as greater than zero stamps VOID on page 1. Pages 2
        ' to 5 repeat the same test below.
        If Val(TaxArray(iRecCount, 6)) > 0 Then
            pdfFormFields01.SetField("VOID", "VOID")
        End If

        ' InStr gives the 1-based position of "Diesel" in row 0 column 0, or 0 when it is absent.
        ' Any match anywhere in the text picks the diesel boxes. Anything else, including empty
        ' text, picks gasoline.
        If InStr(TaxArray(0, 0), "Diesel") Then
            pdfFormFields01.SetField("DIESEL", "X")
            ' Both fuel types read kilometres and litres from row UBound-2 (columns 2 and 6) and
            ' kilometres per litre from row UBound-3 (column 4). Only the target field names
            ' differ.
            pdfFormFields01.SetField("DKILOMETERS", TaxArray(iRecCount - 2, 2))
            pdfFormFields01.SetField("DLITERS", TaxArray(iRecCount - 2, 6))
            pdfFormFields01.SetField("DKPL", TaxArray(iRecCount - 3, 4))
        Else
            pdfFormFields01.SetField("GASOLINE", "X")
            pdfFormFields01.SetField("GKILOMETERS", TaxArray(iRecCount - 2, 2))
            pdfFormFields01.SetField("GLITERS", TaxArray(iRecCount - 2, 6))
            pdfFormFields01.SetField("GKPL", TaxArray(iRecCount - 3, 4))
        End If

        ' Row UBound-2 column 9 is the tax due. It is also the base for the penalty and for the
        ' totals below.
        pdfFormFields01.SetField("TAXDUE", TaxArray(iRecCount - 2, 9))

        ' Penalty is 5% of the tax: 1234.56 gives 61.728, printed as 61.73. Tax of 800 gives 40,
        ' which is raised to the 50 minimum below.
        Penalty = TaxArray(iRecCount - 2, 9) * 0.05 ' Add $50.00 if it went past the due date.

        If Penalty < 50 Then
            Penalty = 50
        End If

        ' Late only from the day after the due date.
        If Today > DateValue(TaxArray(iRecCount, 5)) Then
            ' On Yes the penalty is written to the form and kept in the totals. On No it is
            ' zeroed, so the totals below don't include it.
            If MsgBox("It appears that you may be filing late. The penalty would be $ " & Math.Round(Penalty, 2) & ". Do you want to add this to the total of your return?", vbQuestion + vbYesNo) = vbYes Then
                pdfFormFields01.SetField("PENALTY", Format(Penalty, "0.00"))
            Else
                Penalty = 0
            End If
        Else
            Penalty = 0
        End If

        ' Interest is row UBound-2 column 10. The subtotal, the total and the payment add tax,
        ' interest and any penalty kept, then round to cents. Tax 1234.56, interest 12.34 and
        ' penalty 61.728 give 1308.628, shown as "1308.63".
        pdfFormFields01.SetField("INTEREST", TaxArray(iRecCount - 2, 10))
        pdfFormFields01.SetField("SUBTOTALTPI", Format(Math.Round(Val(TaxArray(iRecCount - 2, 9)) + Val(TaxArray(iRecCount - 2, 10)) + Penalty, 2), "0.00"))
        pdfFormFields01.SetField("TOTALDUECREDIT", Format(Math.Round(Val(TaxArray(iRecCount - 2, 9)) + Val(TaxArray(iRecCount - 2, 10)) + Penalty, 2), "0.00"))
        ' PAYMENT is filled only for a positive total. A zero or credit total leaves it blank,
        ' while the subtotal and total still show the figure.
        If Math.Round(Val(TaxArray(iRecCount - 2, 9)) + Val(TaxArray(iRecCount - 2, 10)) + Penalty, 2) > 0 Then
            pdfFormFields01.SetField("PAYMENT", Format(Math.Round(Val(TaxArray(iRecCount - 2, 9)) + Val(TaxArray(iRecCount - 2, 10)) + Penalty, 2), "0.00"))
        End If
        ' The last ten characters of the IFTA id pass through Val, which keeps only leading
        ' digits, and are padded to fourteen digits. "AB1234567890" gives "1234567890", then
        ' "00001234567890". Letters at the front of those ten characters give 0.
        pdfFormFields01.SetField("IFTAIDBOTTOM", Format(Val(Right(TaxArray(0, 6), 10)), "00000000000000"))
        ' The period end date is printed as eight digits: year, month, day.
        pdfFormFields01.SetField("DATEBOTTOM", DateValue(TaxArray(iRecCount, 4)).ToString("yyyyMMdd"))

        ' Page 1 is flattened and closed here, so its file is complete before the merge reads it.
        pdfStamper01.FormFlattening = True
        pdfStamper01.Close()


        'ON Page 2
        sPDFTemplate02 = destinationFolder & "\Forms\ONP2F.pdf"
        ' Page 2 holds the first 18 jurisdiction rows, so it is always part of the merged output.
        sPDFOut02 = destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario2.pdf"
        pdfReader02 = New iTextSharp.text.pdf.PdfReader(sPDFTemplate02)
        pdfStamper02 = New iTextSharp.text.pdf.PdfStamper(pdfReader02, New FileStream(sPDFOut02, FileMode.Create))
        pdfFormFields02 = pdfStamper02.AcroFields
        If Val(TaxArray(iRecCount, 6)) > 0 Then
            pdfFormFields02.SetField("VOID", "VOID")
        End If


        'Fill Fields Page 2 (Main)
        For icardNumberIndex = 2 To UBound(TaxArray)
            sRowName = TaxArray(icardNumberIndex, 0)
            ' The first row whose column 0 ends with "Totals" fills the sum section of the page
            ' the list has reached (a full page keeps its own totals), then ends the loop. It must
            ' therefore follow all jurisdiction rows.
            If Not sRowName.EndsWith("Totals") Then
                ' Indexes 2 to 19 fill page 2. Each later page takes the next 18 indexes through
                ' its own offset: 20 to 37, 38 to 55 and 56 to 73.
                If icardNumberIndex - 1 < 19 Then
                    pdfFormFields02.SetField("FT" & icardNumberIndex - 1, "D")
                    pdfFormFields02.SetField("JUR" & icardNumberIndex - 1, Right(TaxArray(icardNumberIndex, 0), 2))
                    ' A row whose column 2 equals the string "SURCHARGE" gets the surcharge box
                    ' ticked. Column 2 is still written to KMTOT below, so that text shows in the
                    ' kilometre cell of such a row.
                    If Not Object.Equals(TaxArray(icardNumberIndex, 2), "SURCHARGE") Then
                        pdfFormFields02.SetField("SRCH" & icardNumberIndex - 1, "")
                    Else
                        pdfFormFields02.SetField("SRCH" & icardNumberIndex - 1, "X")
                    End If

                    ' Columns 2, 3, 5, 6 and 7 go to total distance, taxable distance, taxable
                    ' litres, tax-paid litres and net litres. Column 4 is not placed on these
                    ' pages.
                    pdfFormFields02.SetField("KMTOT" & icardNumberIndex - 1, TaxArray(icardNumberIndex, 2))
                    pdfFormFields02.SetField("KMTAX" & icardNumberIndex - 1, TaxArray(icardNumberIndex, 3))
                    pdfFormFields02.SetField("LITTAX" & icardNumberIndex - 1, TaxArray(icardNumberIndex, 5))
                    pdfFormFields02.SetField("LITPAID" & icardNumberIndex - 1, TaxArray(icardNumberIndex, 6))
                    pdfFormFields02.SetField("NETLIT" & icardNumberIndex - 1, TaxArray(icardNumberIndex, 7))
                    ' A rate longer than two characters is shown as four decimals with the leading
                    ' "0." cut off, e.g. 0.143 becomes "0.1430", then "1430". A shorter rate is shown
                    ' as it stands.
                    If Len(TaxArray(icardNumberIndex, 8)) > 2 Then
                        sTaxRate02 = Format(Val(TaxArray(icardNumberIndex, 8)), "0.0000")
                        sTaxRate02 = Right(sTaxRate02, Len(sTaxRate02) - 2)
                    Else
                        sTaxRate02 = TaxArray(icardNumberIndex, 8)
                    End If
                    pdfFormFields02.SetField("TR" & icardNumberIndex - 1, sTaxRate02)

                    ' Columns 9 to 11 are the row's tax, interest and total due, written as given.
                    pdfFormFields02.SetField("TAXDUE" & icardNumberIndex - 1, TaxArray(icardNumberIndex, 9))
                    pdfFormFields02.SetField("INTDUE" & icardNumberIndex - 1, TaxArray(icardNumberIndex, 10))
                    pdfFormFields02.SetField("TOTALDUE" & icardNumberIndex - 1, TaxArray(icardNumberIndex, 11))
                Else
                    'Fill Fields Page 3
                    If icardNumberIndex - 1 < 37 Then
                        ' Page 3 gets its VOID stamp only when a row lands on it; a page with no
                        ' rows stays unmarked.
                        If Val(TaxArray(iRecCount, 6)) > 0 Then
                            pdfFormFields03.SetField("VOID", "VOID")
                        End If
                        ' The offset -18 turns index 20 into slot 1. It also stays in PlusFlag
                        ' after the loop as a sign that page 3 was used, which decides how many
                        ' files are merged.
                        PlusFlag = -18
                        pdfFormFields03.SetField("FT" & icardNumberIndex + PlusFlag - 1, "D")
                        pdfFormFields03.SetField("JUR" & icardNumberIndex + PlusFlag - 1, Right(TaxArray(icardNumberIndex, 0), 2))

                        If Not Object.Equals(TaxArray(icardNumberIndex, 2), "SURCHARGE") Then
                            pdfFormFields03.SetField("SRCH" & icardNumberIndex + PlusFlag - 1, "")
                        Else
                            pdfFormFields03.SetField("SRCH" & icardNumberIndex + PlusFlag - 1, "X")
                        End If

                        pdfFormFields03.SetField("KMTOT" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 2))
                        pdfFormFields03.SetField("KMTAX" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 3))
                        pdfFormFields03.SetField("LITTAX" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 5))
                        pdfFormFields03.SetField("LITPAID" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 6))
                        pdfFormFields03.SetField("NETLIT" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 7))
                        If Len(TaxArray(icardNumberIndex, 8)) > 2 Then
                            sTaxRate03 = Format(Val(TaxArray(icardNumberIndex, 8)), "0.0000")
                            sTaxRate03 = Right(sTaxRate03, Len(sTaxRate03) - 2)
                        Else
                            sTaxRate03 = TaxArray(icardNumberIndex, 8)
                        End If

                        pdfFormFields03.SetField("TR" & icardNumberIndex + PlusFlag - 1, sTaxRate03)
                        pdfFormFields03.SetField("TAXDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 9))
                        pdfFormFields03.SetField("INTDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 10))
                        pdfFormFields03.SetField("TOTALDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 11))

                    Else

                        'Fill Fields Page 4
                        If icardNumberIndex - 1 < 55 Then
                            If Val(TaxArray(iRecCount, 6)) > 0 Then
                                pdfFormFields04.SetField("VOID", "VOID")
                            End If
                            ' Offset -36 maps indexes 38 to 55 onto slots 1 to 18 and marks page 4
                            ' as used.
                            PlusFlag = -36
                            pdfFormFields04.SetField("FT" & icardNumberIndex + PlusFlag - 1, "D")
                            pdfFormFields04.SetField("JUR" & icardNumberIndex + PlusFlag - 1, Right(TaxArray(icardNumberIndex, 0), 2))
                            If Not Object.Equals(TaxArray(icardNumberIndex, 2), "SURCHARGE") Then
                                pdfFormFields04.SetField("SRCH" & icardNumberIndex + PlusFlag - 1, "")
                            Else
                                pdfFormFields04.SetField("SRCH" & icardNumberIndex + PlusFlag - 1, "X")
                            End If

                            pdfFormFields04.SetField("KMTOT" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 2))
                            pdfFormFields04.SetField("KMTAX" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 3))
                            pdfFormFields04.SetField("LITTAX" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 5))
                            pdfFormFields04.SetField("LITPAID" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 6))
                            pdfFormFields04.SetField("NETLIT" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 7))
                            If Len(TaxArray(icardNumberIndex, 8)) > 2 Then
                                sTaxRate04 = Format(Val(TaxArray(icardNumberIndex, 8)), "0.0000")
                                sTaxRate04 = Right(sTaxRate04, Len(sTaxRate04) - 2)
                            Else
                                sTaxRate04 = TaxArray(icardNumberIndex, 8)
                            End If
                            pdfFormFields04.SetField("TR" & icardNumberIndex + PlusFlag - 1, sTaxRate04)

                            pdfFormFields04.SetField("TAXDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 9))
                            pdfFormFields04.SetField("INTDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 10))
                            pdfFormFields04.SetField("TOTALDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 11))

                        Else
                            'Fill Fields Page 5
                            If icardNumberIndex - 1 < 73 Then
                                If Val(TaxArray(iRecCount, 6)) > 0 Then
                                    pdfFormFields05.SetField("VOID", "VOID")
                                End If
                                ' Offset -54 maps indexes 56 to 73 onto slots 1 to 18 and marks
                                ' page 5 as used.
                                PlusFlag = -54
                                pdfFormFields05.SetField("FT" & icardNumberIndex + PlusFlag - 1, "D")
                                pdfFormFields05.SetField("JUR" & icardNumberIndex + PlusFlag - 1, Right(TaxArray(icardNumberIndex, 0), 2))
                                If Not Object.Equals(TaxArray(icardNumberIndex, 2), "SURCHARGE") Then
                                    pdfFormFields05.SetField("SRCH" & icardNumberIndex + PlusFlag - 1, "")
                                Else
                                    pdfFormFields05.SetField("SRCH" & icardNumberIndex + PlusFlag - 1, "X")
                                End If

                                pdfFormFields05.SetField("KMTOT" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 2))
                                pdfFormFields05.SetField("KMTAX" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 3))
                                pdfFormFields05.SetField("LITTAX" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 5))
                                pdfFormFields05.SetField("LITPAID" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 6))
                                pdfFormFields05.SetField("NETLIT" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 7))
                                If Len(TaxArray(icardNumberIndex, 8)) > 2 Then
                                    sTaxRate05 = Format(Val(TaxArray(icardNumberIndex, 8)), "0.0000")
                                    sTaxRate05 = Right(sTaxRate05, Len(sTaxRate05) - 2)
                                Else
                                    sTaxRate05 = TaxArray(icardNumberIndex, 8)
                                End If
                                pdfFormFields05.SetField("TR" & icardNumberIndex + PlusFlag - 1, sTaxRate05)
                                pdfFormFields05.SetField("TAXDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 9))
                                pdfFormFields05.SetField("INTDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 10))
                                pdfFormFields05.SetField("TOTALDUE" & icardNumberIndex + PlusFlag - 1, TaxArray(icardNumberIndex, 11))

                            End If
                        End If
                    End If
                End If
            Else
                'Add totals for Sum Section
                If icardNumberIndex - 1 < 20 Then
                    ' A totals row at index 20 or lower goes to page 2. With 18 jurisdiction rows
                    ' (2 to 19), the totals sit at 20, and index-1 is 19, which is below 20, so
                    ' page 2 keeps them.
                    pdfFormFields02.SetField("SKMTOT", TaxArray(icardNumberIndex, 2))
                    pdfFormFields02.SetField("SKMTAX", TaxArray(icardNumberIndex, 3))
                    pdfFormFields02.SetField("SLITTAX", TaxArray(icardNumberIndex, 5))
                    pdfFormFields02.SetField("SLITPAID", TaxArray(icardNumberIndex, 6))
                    pdfFormFields02.SetField("SNETLIT", TaxArray(icardNumberIndex, 7))
                    pdfFormFields02.SetField("STAXDUE", TaxArray(icardNumberIndex, 9))
                    pdfFormFields02.SetField("SINTDUE", TaxArray(icardNumberIndex, 10))
                    pdfFormFields02.SetField("STOTALDUE", TaxArray(icardNumberIndex, 11))
                    ' Leaving the loop here means rows after the totals row, such as the summary
                    ' rows read for page 1, are never placed as jurisdiction lines.
                    Exit For
                End If
                ' Totals at indexes 21 to 38 go to page 3, the page that holds rows 20 to 37.
                If icardNumberIndex - 1 < 38 Then
                    pdfFormFields03.SetField("SKMTOT", TaxArray(icardNumberIndex, 2))
                    pdfFormFields03.SetField("SKMTAX", TaxArray(icardNumberIndex, 3))
                    pdfFormFields03.SetField("SLITTAX", TaxArray(icardNumberIndex, 5))
                    pdfFormFields03.SetField("SLITPAID", TaxArray(icardNumberIndex, 6))
                    pdfFormFields03.SetField("SNETLIT", TaxArray(icardNumberIndex, 7))
                    pdfFormFields03.SetField("STAXDUE", TaxArray(icardNumberIndex, 9))
                    pdfFormFields03.SetField("SINTDUE", TaxArray(icardNumberIndex, 10))
                    pdfFormFields03.SetField("STOTALDUE", TaxArray(icardNumberIndex, 11))
                    Exit For
                End If
                ' Totals at indexes 39 to 56 go to page 4.
                If icardNumberIndex - 1 < 56 Then
                    pdfFormFields04.SetField("SKMTOT", TaxArray(icardNumberIndex, 2))
                    pdfFormFields04.SetField("SKMTAX", TaxArray(icardNumberIndex, 3))
                    pdfFormFields04.SetField("SLITTAX", TaxArray(icardNumberIndex, 5))
                    pdfFormFields04.SetField("SLITPAID", TaxArray(icardNumberIndex, 6))
                    pdfFormFields04.SetField("SNETLIT", TaxArray(icardNumberIndex, 7))
                    pdfFormFields04.SetField("STAXDUE", TaxArray(icardNumberIndex, 9))
                    pdfFormFields04.SetField("SINTDUE", TaxArray(icardNumberIndex, 10))
                    pdfFormFields04.SetField("STOTALDUE", TaxArray(icardNumberIndex, 11))
                    Exit For
                End If
                ' Any later totals row goes to page 5.
                pdfFormFields05.SetField("SKMTOT", TaxArray(icardNumberIndex, 2))
                pdfFormFields05.SetField("SKMTAX", TaxArray(icardNumberIndex, 3))
                pdfFormFields05.SetField("SLITTAX", TaxArray(icardNumberIndex, 5))
                pdfFormFields05.SetField("SLITPAID", TaxArray(icardNumberIndex, 6))
                pdfFormFields05.SetField("SNETLIT", TaxArray(icardNumberIndex, 7))
                pdfFormFields05.SetField("STAXDUE", TaxArray(icardNumberIndex, 9))
                pdfFormFields05.SetField("SINTDUE", TaxArray(icardNumberIndex, 10))
                pdfFormFields05.SetField("STOTALDUE", TaxArray(icardNumberIndex, 11))
                Exit For
            End If
        Next

        'Close out the PDF.

        'Page 2
        pdfStamper02.FormFlattening = True
        ' All four continuation files are written even when they are empty, but only the ones in
        ' use are merged below.
        pdfStamper02.Close()
        'Page 3
        pdfStamper03.FormFlattening = True
        pdfStamper03.Close()
        'Page 4
        pdfStamper04.FormFlattening = True
        pdfStamper04.Close()
        'Page 5
        pdfStamper05.FormFlattening = True
        pdfStamper05.Close()

        'MULTIPLE PDF's 
        Dim sInputPDFList() As String
        ' The merged file uses the same folder and prefix, with no page number.
        Dim sOutputPDF As String
        ' Opens the merged PDF after it is written.
        Dim Process1 As Process

        '  specify the output path and filename
        sOutputPDF = destinationFolder & "\" & TaxArray(UBound(TaxArray), 1) & "\" & TaxArray(UBound(TaxArray), 2) & "\" & TaxArray(UBound(TaxArray), 1) & "_" & TaxArray(UBound(TaxArray), 2) & "_Ontario.pdf"

        'List the path and filenames - total files
        ReDim sInputPDFList(1)
        '  List the path and filenames - 2 file
        sInputPDFList(0) = sPDFOut01
        sInputPDFList(1) = sPDFOut02
        ' PlusFlag keeps the offset of the last continuation page that got a row: 0, -18, -36 or
        ' -54. These give 2, 3, 4 or 5 files. With 25 jurisdiction rows (indexes 2 to 26),
        ' PlusFlag ends at -18, so pages 1, 2 and 3 are merged.
        If PlusFlag < -36 Then
            ReDim sInputPDFList(4)
            '  List the path and filenames - 5 file
            sInputPDFList(0) = sPDFOut01
            sInputPDFList(1) = sPDFOut02
            sInputPDFList(2) = sPDFOut03
            sInputPDFList(3) = sPDFOut04
            sInputPDFList(4) = sPDFOut05
        ElseIf PlusFlag < -18 Then
            ReDim sInputPDFList(3)
            '  List the path and filenames - 4 file
            sInputPDFList(0) = sPDFOut01
            sInputPDFList(1) = sPDFOut02
            sInputPDFList(2) = sPDFOut03
            sInputPDFList(3) = sPDFOut04
        Else
            If PlusFlag < 0 Then
                ReDim sInputPDFList(2)
                '  List the path and filenames - 3 file
                sInputPDFList(0) = sPDFOut01
                sInputPDFList(1) = sPDFOut02
                sInputPDFList(2) = sPDFOut03
            End If
        End If

        ' Files are merged in list order, so page 1 always comes first.
        BuildMultiPagePDF(sInputPDFList, sOutputPDF)

        'Display PDF in new window - multi files
        Process1 = New Process
        ' The "open" verb passes the file to the shell, which opens it in the default PDF viewer.
        ' This depends on UseShellExecute being true, the .NET Framework default.
        With Process1
            .StartInfo.Verb = "open"
            .StartInfo.FileName = sOutputPDF
            .StartInfo.WindowStyle = ProcessWindowStyle.Normal
            .Start()
        End With

    End Sub
    ''' <summary>
    ''' Copies every page of each file in fileArray, in order, into one PDF at outPutPDF, keeping
    ''' each page's size and rotation. Both arguments are Object, so Length and indexing are
    ''' resolved at run time. Any exception is passed on to the caller.
    ''' </summary>
    Private Sub BuildMultiPagePDF(ByVal fileArray As Object, _
    ByVal outPutPDF As Object)

        ' One reader is live at a time; it is replaced as each input file is reached.
        Dim reader As iTextSharp.text.pdf.PdfReader = Nothing
        ' numberOfPages is the page count of the current reader; currentPage is the last page
        ' copied from it, counted from 1.
        Dim numberOfPages As Integer = 0
        Dim currentPage As Integer = 0
        Dim PDFDoc As iTextSharp.text.Document = Nothing
        Dim pdfCopier As iTextSharp.text.pdf.PdfCopy = Nothing
        Dim importedPage As iTextSharp.text.pdf.PdfImportedPage = Nothing

        'Holds next available index in fileArray
        Dim fileArrayIndex As Integer = 0

        ' The Catch below only rethrows, so a merge failure leaves this method as an exception.
        Try

            ' The only caller shown always passes two to five paths, so the empty-list branch is
            ' not reached from it.
            If fileArray.Length > 0 Then

                'Grab first file and init reader, document, and copier
                reader = New iTextSharp.text.pdf.PdfReader(fileArray(fileArrayIndex).ToString)
                ' The output document starts with the size and rotation of the first input's page
                ' 1. Each copied page then sets its own size before NewPage.
                PDFDoc = New iTextSharp.text.Document(reader.GetPageSizeWithRotation(1))
                ' PdfCopy ties the output stream to PDFDoc; pages are added through the copier,
                ' not by drawing on the document.
                pdfCopier = New iTextSharp.text.pdf.PdfCopy(PDFDoc, New FileStream(outPutPDF, _
                    FileMode.OpenOrCreate, FileAccess.Write))

                'Set the number of pages for the first PDF
                numberOfPages = reader.NumberOfPages

                'Loop through the files list
                Do While fileArrayIndex < fileArray.Length

                    'If the PDFDoc was closed then open it for new input
                    PDFDoc.Open()

                    'Loop thought each page in the current PDF
                    Do While currentPage < numberOfPages

                        'Incr counter
                        currentPage += 1

                        'Set the size of the page that was just read
                        PDFDoc.SetPageSize(reader.GetPageSizeWithRotation(currentPage))

                        'Create a new page on the output document
                        PDFDoc.NewPage()

                        'Import the page to be copied from the current PDF to the output PDF
                        importedPage = pdfCopier.GetImportedPage(reader, currentPage)

                        'Add the imported page the output PDF
                        pdfCopier.AddPage(importedPage)

                    Loop

                    'Incr file counter
                    fileArrayIndex += 1

                    'Grab the file that needs to be pulled in next
                    If fileArrayIndex < fileArray.Length Then

                        'Grab the next file and set the numberOfPages
                        reader = New iTextSharp.text.pdf.PdfReader(fileArray(fileArrayIndex).ToString)
                        ' For each further file the reader and page count are swapped and
                        ' currentPage goes back to 0. The inner loop adds 1 before each copy, so
                        ' it walks pages 1 to numberOfPages.
                        numberOfPages = reader.NumberOfPages

                        'Reset current page to 0 for new PDF
                        currentPage = 0

                    End If

                Loop

                ' Closing the document ends the copier's output and finishes the merged file. It
                ' runs only once, after every input's pages have been added.
                PDFDoc.Close()

            Else

                ' An empty list shows an error box and returns without creating an output file.
                MessageBox.Show("The input file array is empty.  Processing terminated.", _
                    "INVALID FILE LIST", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Error)

            End If

        Catch ex As Exception
            ' A failed merge goes to the caller, which would otherwise open a stale or missing file.
            Throw
        End Try


    End Sub
    ''' <summary>
    ''' Reads a fixed template, collects every AcroField name one per line, and shows them in
    ''' textBox1. These are the names the SetField calls in this class refer to.
    ''' </summary>
    Sub ListFieldNamesFormONIFTA()
        Dim sPDFTemplate As String = "C:\Users\Pribetia\Documents\My Fuel Tax Forms\ON Page 2a.pdf"
        ' Appends the template path to Text each time, so repeated calls add more suffixes.
        Text += " - " & sPDFTemplate
        ' Create a reader object.
        Dim pdf As New iTextSharp.text.pdf.PdfReader(sPDFTemplate)
        ' Create a StringBuilder object.
        Dim sb As New StringBuilder()
        ' Fields maps each field name to its item.
        Dim fieldEntry As KeyValuePair(Of String, iTextSharp.text.pdf.AcroFields.Item)
        'Iterate through all fields.
        For Each fieldEntry In pdf.AcroFields.Fields
            'List the field name.
            sb.Append(fieldEntry.Key + System.Environment.NewLine)
        Next
        ' The box is replaced with the full list, and the caret goes to the start so the first
        ' names show first.
        textBox1.Text = sb.ToString()
        textBox1.SelectionStart = 0

    End Sub

    ''' <summary>
    ''' Same listing as above for the other template. Its field names match the form the
    ''' single-field method fills.
    ''' </summary>
    Sub ListFieldNamesf2290()
        Dim sPDFTemplate As String = "C:\Users\Pribetia\Desktop\f2290.pdf"
        ' Appends this template's path to Text in the same way.
        Text += " - " & sPDFTemplate
        ' Create a reader object.
        Dim pdf As New iTextSharp.text.pdf.PdfReader(sPDFTemplate)
        ' Create a StringBuilder object.
        Dim sb As New StringBuilder()
        ' Fields maps each field name to its item.
        Dim fieldEntry As KeyValuePair(Of String, iTextSharp.text.pdf.AcroFields.Item)
        'Iterate through all fields.
        For Each fieldEntry In pdf.AcroFields.Fields
            'List the field name.
            sb.Append(fieldEntry.Key + System.Environment.NewLine)
        Next
        ' Replaces the box's contents with this template's names and moves the caret to the start.
        textBox1.Text = sb.ToString()
        textBox1.SelectionStart = 0
    End Sub

    ''' <summary>
    ''' Each instance gets its own TextBox. Both listing methods write into it, and the field is
    ''' public so the box can be reached from outside.
    ''' </summary>
    Public textBox1 As New TextBox

#End Region

End Class
