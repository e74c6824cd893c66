Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Court.Export.Business
Imports Xunit

''' <summary>How bExportCCIS lays out fields and names files, and which report types a code exports.</summary>
<Collection("InProcess")>
Public Class RecordRulesTests
    Private ReadOnly _db As SharedDatabase

    Public Sub New(db As SharedDatabase)
        _db = db
    End Sub

    ''' <summary>Opens FormatField, which the record writers use for every field.</summary>
    Private Class FieldExport
        Inherits bExportCCIS

        Public Sub New()
            ' Only FormatField is exercised here, so the code and folder given to the base
            ' constructor play no part.
            MyBase.New("CCIS", "cv", "", Date.Today, Date.Today)
        End Sub

        Public Function Field(item As Object, width As Integer, Optional direction As String = "", Optional padding As String = " ", Optional format As String = "") As String
            Return FormatField(item, width, direction, padding, format)
        End Function
    End Class

    <Fact>
    Public Sub FormatFieldPadsOnTheSideAskedCutsLongerValuesAndFormatsMoneyAndDates_NullBecomesPadding()
        Dim culture = CultureInfo.CurrentCulture
        ' The invariant culture fixes the group and decimal separators that the money format
        ' produces.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Dim export As New FieldExport()
            ' With no direction the value is padded on the left, "R" pads on the right, and a
            ' longer value keeps its first characters, as "ABCDEFG" at width 3 gives "ABC".
            Assert.Equal("   AB", export.Field("AB", 5))
            Assert.Equal("AB   ", export.Field("AB", 5, "R"))
            Assert.Equal("07", export.Field(7, 2, "L", "0"))
            Assert.Equal("ABC", export.Field("ABCDEFG", 3))
            Assert.Equal("$1,234,567.50".PadLeft(19), export.Field(1234567.5D, 19, "L", " ", "$###,###,###,##0.00"))
            Assert.Equal("03/04/2024", export.Field(#3/4/2024 10:30:00 AM#, 10, "", " ", "MM/dd/yyyy"))
            ' DBNull becomes width copies of the padding character.
            Assert.Equal("    ", export.Field(DBNull.Value, 4))
        Finally
            CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub FileNameIsCodeRunDateCreationDigitTypeAndCounty()
        ' The digit counts today's CCIS runs; past 9 it drops by 9.
        _db.Execute("DELETE FROM tblExportReport WHERE ExportType = 'CCIS3.0_'")
        Dim export As New bExportCCIS("CCIS3.0_", "cv", "out/", Date.Today, Date.Today)
        Dim today = Date.Today.ToString("yyyyMMdd")
        export.FormatFileName("CCIS3.0_11001", "cv")
        Assert.Equal({"cv" & today & "id011001.99", "out/cv" & today & "id011001.99"}, {export.sFileName, export.sFileNameFullPath})

        For i = 1 To 12
            _db.Execute("INSERT INTO tblExportReport (ExportRunDate, ExportType, FormatType) VALUES (@p0, 'CCIS3.0_', 'COMPLETE')", Date.Today)
        Next
        export.FormatFileName("CCIS3.0_11024", "ob")
        Assert.Equal("ob" & today & "id311024.99", export.sFileName)
    End Sub

    <Fact>
    Public Sub EachReportCodeExportsItsOwnReportTypes()
        Dim folder = Path.Combine(_db.Folder, "codes") & Path.DirectorySeparatorChar
        ' Report codes are given in one "|"-separated string and the files land in the given
        ' folder.
        Dim export As New bExportCCIS("CCIS", "ob|tr|xx", folder, Date.Today, Date.Today) With {.SkipAuditLoad = True}
        export.ExportData()

        ' The regex takes the code letters and the two digits after "110" from each name, so
        ' ob20240304id011001.99 gives "ob" and "01".
        Dim written = Directory.GetFiles(folder, "*.99").Select(Function(f) Regex.Match(Path.GetFileName(f), "^([a-z]+)\d{8}id\d110(\d\d)\.99$")).ToList()
        Dim types = Function(code As String) String.Join(" ", written.Where(Function(m) m.Groups(1).Value = code).Select(Function(m) m.Groups(2).Value).OrderBy(Function(t) t))
        Assert.Equal("01 02 03 04 05 06 07 08 10 11 12 14 16 20 21 24", types("ob"))
        Assert.Equal("01 02 03 04 05 06 07 08 10 16 20 21 24", types("tr"))
        ' 16 ob files plus 13 tr files make 29, so the code "xx" wrote no file.
        Assert.Equal(29, written.Count)
    End Sub
End Class
