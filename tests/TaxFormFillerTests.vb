''' <summary>
''' TaxFormFiller's f2290 and field-name calls on their fixed Windows paths. Under Mono with
''' MONO_IOMAP=all such a path is relative to the working directory: File.Exists looks for the
''' literal name and opening maps '\' to '/', so the input is put at both.
''' </summary>
Public Class TaxFormFillerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own random temp folder as
    ''' the working directory.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly OldDirectory As String = Environment.CurrentDirectory
    Private ReadOnly Filler As New PrintToPDF.TaxFormFiller

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = OldDirectory
        ' Restores the working directory, then deletes everything the test placed.
        Directory.Delete(Folder, True)
    End Sub

    Private Sub PlaceAt(windowsPath As String, source As String)
        ' The '/' form of the path under Folder, for example "C:\a\b.pdf" becomes
        ' Folder/C:/a/b.pdf, which is the name that opening the file resolves to.
        Dim mapped = Path.Combine(Folder, windowsPath.Replace("\", "/"))
        Directory.CreateDirectory(Path.GetDirectoryName(mapped))
        File.Copy(source, mapped)
        ' Mono maps '\' in every name it creates, so the literal name is made by cp.
        Process.Start("cp", String.Format("""{0}"" ""{1}""", source, windowsPath)).WaitForExit()
    End Sub

    Private Shared Function Beside(name As String) As String
        ' Returns a file from the test assembly's folder.
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(TaxFormFillerTests).Assembly.CodeBase).LocalPath), name)
    End Function

    <Fact>
    Public Sub FillFormf2290WritesTheFlattenedForm()
        PlaceAt("C:\Users\Pribetia\Desktop\f2290.pdf", Beside(Path.Combine("data", "f2290.pdf")))
        ' The mapped location where FillFormf2290 writes. Its folder is created first.
        Dim output = Path.Combine(Folder, "C:/Users/Pribetia/Documents/PDF Creator/PDF Generator_VB latest/Final_f2290.pdf")
        Directory.CreateDirectory(Path.GetDirectoryName(output))
        Filler.FillFormf2290("AcmeHaul")
        Dim reader As New iTextSharp.text.pdf.PdfReader(output)
        ' No AcroFields left shows the form was flattened, and the extracted text must contain
        ' "one".
        Assert.Empty(reader.AcroFields.Fields)
        Dim pdftotext = Process.Start(New ProcessStartInfo("pdftotext", """" & output & """ -") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.Contains("one", pdftotext.StandardOutput.ReadToEnd())
    End Sub

    <Fact>
    Public Sub ListFieldNamesFormONIFTAShowsThePageTwoFields()
        Dim form = "C:\Users\Pribetia\Documents\My Fuel Tax Forms\ON Page 2a.pdf"
        PlaceAt(form, Beside(Path.Combine("Forms", "ONP2F.pdf")))
        Filler.ListFieldNamesFormONIFTA()
        ' One field name per line, with empty lines dropped.
        Dim names = Filler.textBox1.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Contains("JUR1", names)
        Assert.Contains("STOTALDUE", names)
        ' The window title must end with the listed form's path.
        Assert.EndsWith(form, Filler.Text)
    End Sub

    <Fact>
    Public Sub ListFieldNamesf2290ShowsTheFieldsWithTheCaretAtTheStart()
        PlaceAt("C:\Users\Pribetia\Desktop\f2290.pdf", Beside(Path.Combine("data", "f2290.pdf")))
        Filler.ListFieldNamesf2290()
        Dim names = Filler.textBox1.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' The names are sorted ordinally, so the check does not depend on the order in which they
        ' were listed.
        Assert.Equal({"f1_09(0)", "f1_10(0)", "topmostSubform[0].Page2[0].TaxCompTableBody[0].Row15[0].Cell7[0]"}, names.OrderBy(Function(n) n, StringComparer.Ordinal))
        Assert.Equal(0, Filler.textBox1.SelectionStart)
    End Sub
End Class
