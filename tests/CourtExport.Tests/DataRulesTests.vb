Imports System.Globalization
Imports Court.Export.Data
Imports Database_Base_Class.Database
Imports Xunit

''' <summary>What DataReader gives for NULL and for values, how it fails, and how report dates are stored.</summary>
<Collection("InProcess")>
Public Class DataRulesTests
    Private ReadOnly _db As SharedDatabase

    Public Sub New(db As SharedDatabase)
        _db = db
    End Sub

    ''' <summary>
    ''' Big is 3000000000, above Int32.MaxValue (2147483647), so the Int32 read of it must fail;
    ''' Missing is NULL in every read, and Word and Answer are text that cannot pass as a number or
    ''' a Boolean.
    ''' </summary>
    Private Const RowSql As String = "SELECT NULL AS Missing, 'x' AS Word, 3000000000 AS Big, 'yes' AS Answer"

    <Fact>
    Public Sub NullReadsAsEachTypesDefault()
        Using core As New DataModuleCore(_db.ConnectionString), command = core.NewSqlCommand(RowSql), reader = command.ExecuteReader()
            Assert.True(reader.Read())
            ' NULL does not throw: each typed read returns its own default (-1 for integers, ""
            ' for text, 0 for decimal, Date.MinValue, False, Nothing for bytes and for
            ' ReadColumn), or the default passed in, as with 7 here.
            Assert.Equal(-1, reader.ReadInt32("Missing"))
            Assert.Equal(-1L, reader.ReadInt64("Missing"))
            Assert.Equal("", reader.ReadString("Missing"))
            Assert.Equal(0D, reader.ReadDecimal("Missing"))
            Assert.Equal(Date.MinValue, reader.ReadDateTime("Missing"))
            Assert.False(reader.ReadBoolean("Missing"))
            Assert.Null(reader.ReadBytes("Missing"))
            Assert.Null(reader.ReadColumn("Missing"))
            Assert.Equal(DayOfWeek.Friday, reader.ReadEnum("Missing", GetType(DayOfWeek), DayOfWeek.Friday))
            Assert.Equal(7, reader.ReadInt32("Missing", 7))
            ' A default given to a read of a non-NULL value is ignored, so "x" comes back rather
            ' than "default".
            Assert.Equal("x", reader.ReadString("Word", "default"))
        End Using
    End Sub

    <Fact>
    Public Sub BadReadsFailAsDataException()
        Using core As New DataModuleCore(_db.ConnectionString), command = core.NewSqlCommand(RowSql), reader = command.ExecuteReader()
            Assert.True(reader.Read())
            ' Each failure surfaces as DataException: an overflowing number, text read as Boolean,
            ' or a column name absent from the result.
            Assert.Throws(Of DataException)(Function() reader.ReadInt32("Big"))
            Assert.Throws(Of DataException)(Function() reader.ReadBoolean("Answer"))
            Assert.Throws(Of DataException)(Function() reader.ReadString("NoSuchColumn"))
            Assert.Contains("Unhandled database type", Assert.Throws(Of DataException)(Function() reader.ReadColumn("Big")).Message)
            ' After Close, every read fails with "Datareader Not Open", whatever the column, so
            ' ReadDateTime on Word throws before any type check is reached.
            reader.Close()
            Assert.Contains("Datareader Not Open", Assert.Throws(Of DataException)(Function() reader.ReadString("Word")).Message)
            Assert.Throws(Of DataException)(Function() reader.ReadDateTime("Word"))
        End Using
    End Sub

    <Fact>
    Public Sub DateIntegersAndDecimalsReadWhole()
        Using core As New DataModuleCore(_db.ConnectionString), command = core.NewSqlCommand("SELECT 20240304 AS Day, 1234567.89 AS Amount"), reader = command.ExecuteReader()
            Assert.True(reader.Read())
            ' ReadDateInt takes the digits as yyyyMMdd, so 20240304 becomes 4 March 2024.
            Assert.Equal(#3/4/2024#, reader.ReadDateInt("Day"))
            Assert.Equal(1234567.89D, reader.ReadColumn("Amount"))
            ' ReadColumnByIndex(1) reaches Amount by position and must give the same whole decimal
            ' as the read by name.
            Assert.Equal(1234567.89D, reader.ReadColumnByIndex(1))
        End Using
    End Sub

    <Fact>
    Public Sub ExportReportDatesKeepTheirDayUnderADayFirstCulture()
        Dim culture = CultureInfo.CurrentCulture
        ' Under en-GB, 3/4/2024 would be read as 3 April if the date passed through
        ' culture-formatted text; the stored value has to stay 2024-03-04.
        CultureInfo.CurrentCulture = New CultureInfo("en-GB")
        Try
            Dim id = New dExportReport(_db.ConnectionString).AddExportReport(Date.Today, "CultureRule", "COMPLETE", #3/4/2024#, #3/8/2024#, -1, Date.Now)
            ' Rows formats dates as yyyy-MM-dd HH:mm:ss, so the comparison does not depend on the
            ' culture set above.
            Assert.Equal({"2024-03-04 00:00:00|2024-03-08 00:00:00"}, _db.Rows("SELECT ExportStartDate, ExportEndDate FROM tblExportReport WHERE ExportReportID = @p0", id).Select(Function(r) r(0) & "|" & r(1)))
        Finally
            ' Restored in Finally so the tests that run after this one in the shared collection do
            ' not inherit en-GB.
            CultureInfo.CurrentCulture = culture
        End Try
    End Sub
End Class
