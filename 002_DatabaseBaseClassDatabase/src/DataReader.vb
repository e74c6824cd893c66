''' <summary>
''' Wraps an IDbCommand and the IDataReader it produces so that callers can read typed column
''' values, with a database null becoming a default that the caller chooses. Execute closes any
''' earlier reader, runs the command and returns this same object, so calls can be chained. Read and
''' NextResult move the one shared reader that every column-reading method then inspects. Most typed
''' readers check that the reader is open, test the current value for DBNull, and convert it with
''' the current culture; they write any failure to the trace and rethrow it as a DataException. The
''' expected order is construct, Execute, Read, the Read* calls for each row, and then Close or
''' Dispose; Dispose releases the reader but never the command.
''' </summary>
Public Class DataReader
    Implements IDisposable

    ''' <summary>
    ''' Only the command is stored here; m_reader stays Nothing until Execute runs, so calling Read
    ''' or any Read* method first fails with a null reference (most Read* methods rethrow it as a
    ''' DataException).
    ''' </summary>
    Public Sub New(ByVal command As IDbCommand)
        m_command = command
    End Sub

    ''' <summary>
    ''' The finalizer passes False, so Dispose only sets the disposed flag and does not touch the
    ''' reader. The Finally block makes the base finalizer run even if that call throws.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    Public Function Execute() As DataReader
        ' Closing the previous reader first means a second Execute on the same object doesn't
        ' leave the earlier result set open on the connection.
        Call Close()
        ' The old reference is overwritten here; it was closed above but not disposed.
        Me.m_reader = m_command.ExecuteReader
        ' Returning Me allows chaining, as in Execute().Read().
        Return Me
    End Function

    Public Function Read() As Boolean
        ' This must return True before any column is read; it returns False once the current
        ' result set has no more rows.
        Return m_reader.Read
    End Function

    Public Function NextResult() As Boolean

        ' Moves to the next result set of a batch. Read must then be called again before columns
        ' of the new set can be read.
        Return Me.m_reader.NextResult

    End Function

    Public Function IsDBNull(ByVal columnName As String) As Boolean

        ' Unlike the Read* methods, this has no open check and no Try, so an unknown column name
        ' or a closed reader raises the provider's exception unwrapped.
        If TypeOf Me.m_reader.Item(columnName) Is DBNull Then
            Return True
        Else
            Return False
        End If

    End Function


#Region "String"

    Public Function ReadBoolean(ByVal columnName As String) As Boolean
        ' A null column reads as False here, the same as a stored False; call IsDBNull to tell the
        ' two apart.
        Return ReadBoolean(columnName, False)
    End Function

    Public Function ReadBoolean(ByVal columnName As String, ByVal defaultValue As Boolean) As Boolean

        ' Starting from the default means a DBNull value skips the conversion below and the
        ' default is returned.
        Dim returnValue As Boolean = defaultValue

        Try

            ' The closed check throws inside the Try, so the Catch below rewraps it; callers
            ' always get a DataException with this text appended.
            If Not Me.m_reader.IsClosed Then

                If Not Me.m_reader.Item(columnName) Is DBNull.Value Then

                    ' Convert.ToBoolean treats any nonzero number as True and parses the strings
                    ' "True"/"False" without regard to case. A stored 0 gives False, and 1 or -1
                    ' gives True.
                    returnValue = Convert.ToBoolean(Me.m_reader.Item(columnName), _
                                    Globalization.CultureInfo.CurrentCulture)

                End If

            Else

                Throw New Exception("Datareader Not Open")

            End If

        Catch exp As Exception

            System.Diagnostics.Trace.WriteLine(exp.ToString())
            ' Only the original message is carried over, with no inner exception. The full stack
            ' trace survives only in the trace output written on the line above.
            Throw New DataException("DBCommand.Reader.ReadString Exception: " _
           & exp.Message())

        End Try

        Return returnValue

    End Function


    Public Function ReadString(ByVal columnName As String) As String
        ' A null column comes back as an empty string.
        Return ReadString(columnName, String.Empty)
    End Function


    ''' <summary>
    ''' Reads by zero-based column position instead of by name; a null value gives an empty string.
    ''' </summary>
    Public Function ReadString(ByVal columnIndex As Integer) As String
        Return ReadString(columnIndex, String.Empty)
    End Function

    Public Function ReadString(ByVal columnName As String, ByVal defaultValue As String) As String

        Dim returnValue As String = defaultValue

        Try

            If Not Me.m_reader.IsClosed Then

                If Not Me.m_reader.Item(columnName) Is DBNull.Value Then

                    ' Numbers are formatted with the current culture. For example, a decimal 1.5
                    ' becomes "1,5" under a culture that uses a comma as its decimal separator.
                    returnValue = Convert.ToString(Me.m_reader.Item(columnName), _
                                    Globalization.CultureInfo.CurrentCulture)

                End If

            Else

                Throw New Exception("Datareader Not Open")

            End If

        Catch exp As Exception

            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DBCommand.Reader.ReadString Exception: " _
           & exp.Message())

        End Try

        Return returnValue

    End Function

    Public Function ReadString(ByVal columnIndex As Integer, ByVal defaultValue As String) As String

        Dim returnValue As String = defaultValue

        Try

            If Not Me.m_reader.IsClosed Then

                ' A position outside the column count raises IndexOutOfRangeException inside the
                ' Try, which is rethrown as a DataException.
                If Not Me.m_reader.Item(columnIndex) Is DBNull.Value Then

                    returnValue = Convert.ToString(Me.m_reader.Item(columnIndex), _
                                    Globalization.CultureInfo.CurrentCulture)

                End If

            Else

                Throw New Exception("Datareader Not Open")

            End If

        Catch exp As Exception

            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DBCommand.Reader.ReadString Exception: " _
           & exp.Message())

        End Try

        Return returnValue

    End Function

#End Region


#Region "Int32"

    Public Function ReadInt32(ByVal columnName As String) As Integer
        ' The default for a null column is -1, so a stored -1 and a null look the same unless the
        ' caller passes another default or checks IsDBNull.
        Return ReadInt32(columnName, -1)
    End Function

    Public Function ReadInt32(ByVal columnIndex As Integer) As Integer
        Return ReadInt32(columnIndex, -1)
    End Function

    Public Function ReadInt32(ByVal columnName As String, ByVal defaultValue As Integer) As Integer

        Dim returnValue As Integer = defaultValue

        Try

            If Me.m_reader.IsClosed Then
                ' This DataException is also caught by the Catch below and wrapped a second time,
                ' so its message appears after the "DataReader.ReadInt Exception: " prefix.
                Throw New DataException("Datareader Not Open")
            End If

            If Not Me.m_reader.Item(columnName) Is DBNull.Value Then

                ' Convert.ToInt32 rounds decimals and doubles to the nearest even integer, so 2.5
                ' gives 2 and 3.5 gives 4. A value beyond the Int32 range, such as 3000000000 from
                ' a bigint column, raises OverflowException, which is rewrapped.
                returnValue = Convert.ToInt32(Me.m_reader.Item(columnName), _
                                Globalization.CultureInfo.CurrentCulture)

            End If

        Catch exp As Exception

            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DataReader.ReadInt Exception: " _
      & exp.Message())

        End Try

        Return returnValue

    End Function


    Public Function ReadInt32(ByVal columnIndex As Integer, ByVal defaultValue As Integer) As Integer

        Dim returnValue As Integer = defaultValue

        Try

            If Me.m_reader.IsClosed Then
                Throw New DataException("Datareader Not Open")
            End If

            ' Same rules as the by-name overload, but the column is chosen by zero-based position.
            If Not Me.m_reader.Item(columnIndex) Is DBNull.Value Then

                returnValue = Convert.ToInt32(Me.m_reader.Item(columnIndex), _
                                Globalization.CultureInfo.CurrentCulture)

            End If

        Catch exp As Exception

            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DataReader.ReadInt Exception: " _
      & exp.Message())

        End Try

        Return returnValue

    End Function

#End Region


#Region "Int64"

    Public Function ReadInt64(ByVal columnName As String) As Long
        ' A null column reads as -1 unless another default is passed.
        Return ReadInt64(columnName, -1)
    End Function


    Public Function ReadInt64(ByVal columnName As String, ByVal defaultValue As Long) As Long

        Dim returnValue As Long = defaultValue

        Try

            If Me.m_reader.IsClosed Then
                Throw New DataException("Datareader Not Open")
            End If

            If Not Me.m_reader.Item(columnName) Is DBNull.Value Then

                ' String values are parsed with the current culture, so "42" becomes 42, while
                ' text that is not numeric raises FormatException, which is rewrapped.
                returnValue = Convert.ToInt64(Me.m_reader.Item(columnName), _
                                Globalization.CultureInfo.CurrentCulture)

            End If

        Catch exp As Exception

            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DataReader.ReadInt Exception: " _
      & exp.Message())

        End Try

        Return returnValue

    End Function


#End Region

    Public Function ReadDecimal(ByVal columnName As String) As Decimal
        ' A null column reads as 0, the same as a stored zero.
        Return ReadDecimal(columnName, 0)

    End Function


    Public Function ReadDecimal(ByVal columnName As String, ByVal defaultValue As Decimal) As Decimal

        Dim returnValue As Decimal = defaultValue

        Try

            If Me.m_reader.IsClosed Then
                Throw New DataException("Datareader Not Open")
            End If

            If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                ' Integers, doubles and numeric strings all go through Convert.ToDecimal; a double
                ' too large for Decimal raises OverflowException, which is rewrapped.
                returnValue = Convert.ToDecimal(Me.m_reader.Item(columnName), _
                                Globalization.CultureInfo.CurrentCulture)
            End If

        Catch exp As Exception

            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DataReader.ReadDecimal Exception: " _
      & exp.Message())

        End Try

        Return returnValue

    End Function


    Public Function ReadDateTime(ByVal columnName As String) As DateTime
        ' DateTime.MinValue acts as the marker for a null column in this overload.
        Return ReadDateTime(columnName, DateTime.MinValue)
    End Function

    Public Function ReadDateTime(ByVal columnName As String, ByVal defaultValue As DateTime) As DateTime

        Dim returnValue As DateTime = defaultValue

        Try
            If Not Me.m_reader.IsClosed Then

                If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                    ' Native DateTime values pass through unchanged, while string values are
                    ' parsed with the current culture, so the order of day and month in text
                    ' depends on the thread's culture.
                    returnValue = Convert.ToDateTime(Me.m_reader.Item(columnName), _
                                    Globalization.CultureInfo.CurrentCulture)
                End If

            Else
                ' Whatever exception type is thrown here, the Catch turns it into a DataException.
                Throw New ApplicationException("Datareader Not Open")
            End If

        Catch exp As Exception

            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DataReader.ReadDateTime Exception: " _
                                    & exp.Message())

        End Try

        Return returnValue

    End Function


    Public Function ReadBytes(ByVal columnName As String) As Byte()
        ' Null columns come back as Nothing, so callers must check before using the array.
        Return ReadBytes(columnName, Nothing)
    End Function

    Public Function ReadBytes(ByVal columnName As String, ByVal defaultValue As Byte()) As Byte()

        Dim returnValue As Byte() = defaultValue

        Try
            If Not Me.m_reader.IsClosed Then

                If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                    ' CType does a cast, not a conversion: the array held by the reader is
                    ' returned as it is, and a column of any other type raises
                    ' InvalidCastException, which is rewrapped.
                    returnValue = CType(Me.m_reader.Item(columnName), Byte())
                End If

            Else

                Throw New ApplicationException("Datareader Not Open")

            End If

        Catch exp As Exception
            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DataReader.ReadBytes Exception: " _
                                     & exp.Message())
        End Try

        Return returnValue

    End Function


    Public Function ReadEnum(ByVal columnName As String, _
                             ByVal enumType As Type, _
                             ByVal defaultValue As [Enum]) As [Enum]

        ' There is no Try in this method, so the exceptions it raises (this one, a bad column
        ' name, or a failed parse) reach the caller unwrapped, not as DataException.
        If Me.m_reader.IsClosed() Then
            Throw New ApplicationException("DataReader not open")
        End If

        If Me.m_reader.Item(columnName) Is DBNull.Value Then

            Return defaultValue

        Else
            ' Going through ReadString turns a numeric column into its digits. Enum.Parse accepts
            ' both member names and numbers, so a stored 2 gives the member whose value is 2.
            Dim readString As String = Me.ReadString(columnName, String.Empty)

            ' Empty text is treated like a null and yields the default rather than a parse error.
            If readString.Length = 0 Then

                Return defaultValue

            Else

                ' Exceptions will automatically be thrown for parse errors
                Return CType([Enum].Parse(enumType, readString), [Enum])

            End If
        End If

    End Function


    Public Function ReadDateInt(ByVal columnName As String) As DateTime
        Return ReadDateInt(columnName, DateTime.MinValue)
    End Function


    Public Function ReadDateInt(ByVal columnName As String, ByVal defaultValue As DateTime) As DateTime

        Dim returnValue As DateTime = defaultValue

        Try
            If Not Me.m_reader.IsClosed Then

                If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                    ' The column holds a date packed as the integer year*10000 + month*100 + day.
                    Dim dateInt As Integer = Convert.ToInt32(Me.m_reader.Item(columnName), _
                                                             Globalization.CultureInfo.CurrentCulture)
                    ' Integer division splits the digits. For example, 10101 gives year
                    ' 10101\10000 = 1, month (10101\100) Mod 100 = 101 Mod 100 = 1, and day 10101
                    ' Mod 100 = 1, so the result is 1/1/1. A value of 0 gives year 0, which makes
                    ' the DateTime constructor throw ArgumentOutOfRangeException, and that is
                    ' rewrapped.
                    returnValue = New DateTime(dateInt \ 10000, (dateInt \ 100) Mod 100, dateInt Mod 100)
                End If

            Else

                Throw New ApplicationException("Datareader Not Open")

            End If

        Catch exp As Exception
            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DataReader.ReadDateInt Exception: " _
                                    & exp.Message())
        End Try

        Return returnValue

    End Function


    Public Function ReadColumn(ByVal columnName As String) As Object
        ' The returned object is boxed according to the runtime type of the value, so callers must
        ' cast the result themselves.
        Dim returnValue As Object = Nothing

        Try
            If Me.m_reader.IsClosed Then
                Throw New DataException("Datareader Not Open")
            End If

            ' This is the type of the current value, not the column's declared type; a null value
            ' arrives as DBNull and falls into the DBNull case.
            Dim columnType As Type = Me.m_reader.Item(columnName).GetType()

            ' Select Case on a Type compares types exactly, so Int16, Int64, Boolean, Single, Guid
            ' or Byte() values all reach Case Else and throw.
            Select Case columnType

                Case GetType(String)

                    If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                        returnValue = Convert.ToString(Me.m_reader.Item(columnName), _
                                            Globalization.CultureInfo.CurrentUICulture)
                    End If

                Case GetType(Int32)
                    returnValue = 0
                    If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                        returnValue = Convert.ToInt32(Me.m_reader.Item(columnName), _
                                            Globalization.CultureInfo.CurrentCulture)
                    End If

                Case GetType(UInt32)
                    returnValue = CType(0, UInt32)
                    If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                        returnValue = Convert.ToUInt32(Me.m_reader.Item(columnName), _
                                            Globalization.CultureInfo.CurrentCulture)
                    End If

                Case GetType(DateTime)
                    returnValue = New DateTime()
                    If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                        returnValue = Convert.ToDateTime(Me.m_reader.Item(columnName), _
                                            Globalization.CultureInfo.CurrentCulture)
                    Else
                        returnValue = DateTime.MinValue
                    End If

                Case GetType(Decimal)
                    returnValue = 0
                    If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                        returnValue = Convert.ToDecimal(Me.m_reader.Item(columnName), _
                                            Globalization.CultureInfo.CurrentCulture)
                    End If

                Case GetType(Double)
                    returnValue = CType(0, Double)
                    If Not Me.m_reader.Item(columnName) Is DBNull.Value Then
                        returnValue = Convert.ToDouble(Me.m_reader.Item(columnName), _
                                            Globalization.CultureInfo.CurrentCulture)
                    End If

                Case GetType(DBNull)
                    ' A null column gives Nothing, whatever the column's declared type.
                    returnValue = Nothing

                Case Else
                    ' The type name and column name in this message end up in the DataException
                    ' that the Catch below throws.
                    Throw New ApplicationException( _
                       String.Format(Globalization.CultureInfo.CurrentUICulture, _
                                     "Unhandled database type ({0}) for column '{1}' in unknown query", _
                             columnType.ToString(), _
                             columnName))

            End Select


        Catch exp As Exception
            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DBCommand.Reader.ReadDateTime Exception: " _
                                    & exp.Message())
        End Try

        Return returnValue

    End Function


    Public Function ReadColumnByIndex(ByVal columnIndex As Integer) As Object
        Dim returnValue As Object = Nothing

        Try
            If Me.m_reader.IsClosed Then
                Throw New DataException("Datareader Not Open")
            End If

            ' Same exact-type dispatch as ReadColumn; here the error message shows the column
            ' position instead of a name.
            Dim columnType As Type = Me.m_reader.Item(columnIndex).GetType()

            Select Case columnType

                Case GetType(String)

                    If Not Me.m_reader.Item(columnIndex) Is DBNull.Value Then
                        returnValue = Convert.ToString(Me.m_reader.Item(columnIndex), _
                                            Globalization.CultureInfo.CurrentUICulture)
                    End If

                Case GetType(Int32)
                    returnValue = 0
                    If Not Me.m_reader.Item(columnIndex) Is DBNull.Value Then
                        returnValue = Convert.ToInt32(Me.m_reader.Item(columnIndex), _
                                            Globalization.CultureInfo.CurrentCulture)
                    End If

                Case GetType(UInt32)
                    returnValue = CType(0, UInt32)
                    If Not Me.m_reader.Item(columnIndex) Is DBNull.Value Then
                        returnValue = Convert.ToUInt32(Me.m_reader.Item(columnIndex), _
                                            Globalization.CultureInfo.CurrentCulture)
                    End If

                Case GetType(DateTime)
                    returnValue = New DateTime()
                    If Not Me.m_reader.Item(columnIndex) Is DBNull.Value Then
                        returnValue = Convert.ToDateTime(Me.m_reader.Item(columnIndex), _
                                            Globalization.CultureInfo.CurrentCulture)
                    Else
                        returnValue = DateTime.MinValue
                    End If

                Case GetType(Decimal)
                    returnValue = 0
                    If Not Me.m_reader.Item(columnIndex) Is DBNull.Value Then
                        returnValue = Convert.ToDecimal(Me.m_reader.Item(columnIndex), _
                                            Globalization.CultureInfo.CurrentCulture)
                    End If

                Case GetType(Double)
                    returnValue = CType(0, Double)
                    If Not Me.m_reader.Item(columnIndex) Is DBNull.Value Then
                        returnValue = Convert.ToDouble(Me.m_reader.Item(columnIndex), _
                                            Globalization.CultureInfo.CurrentCulture)
                    End If

                Case GetType(DBNull)
                    returnValue = Nothing

                Case Else
                    Throw New ApplicationException( _
                       String.Format(Globalization.CultureInfo.CurrentUICulture, _
                                     "Unhandled database type ({0}) for column '{1}' in unknown query", _
                             columnType.ToString(), _
                             columnIndex))

            End Select


        Catch exp As Exception
            System.Diagnostics.Trace.WriteLine(exp.ToString())
            Throw New DataException("DBCommand.Reader.ReadDateTime Exception: " _
                                    & exp.Message())
        End Try

        Return returnValue

    End Function

#Region "implements IDisposable"
    Public Sub Close()
        ' Guarding against Nothing makes Close harmless before Execute and after Dispose, and the
        ' IsClosed test skips a second Close.
        If (Me.m_reader IsNot Nothing) AndAlso Not Me.m_reader.IsClosed Then
            Me.m_reader.Close()
        End If
    End Sub

    ''' <summary>Dispose of the database connection.</summary>
    ''' <remarks>This method is not overridable.
    ''' Do not make this method overridable in a derived class.</remarks>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        ' Passing True lets Dispose(Boolean) release the reader, which is a managed resource.
        Dispose(True)

        ' This object will be cleaned up by the Dispose method. 
        ' Therefore, you should call GC.SupressFinalize to 
        ' take this object off the finalization queue 
        ' and prevent finalization code for this object 
        ' from executing a second time.
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>Dispose of all resources associated with the connection.
    ''' </summary>
    ''' <param name="disposeManagedResources">If true, disposing 
    ''' of managed resources such as Finalization method, otherwise
    ''' dispose those resources only held by this object instance.
    ''' </param>
    ''' <remarks>This method is overridable and may be be overridden in a 
    ''' derived class.  invoke the Dispose method of this base class 
    ''' from the derived class to ensure proper disposal of the 
    ''' database connection object.</remarks>
    Protected Overridable Sub Dispose(ByVal disposeManagedResources As Boolean)

        ' The flag makes repeated Dispose calls, and a later finalizer run, do nothing.
        If Not m_disposed Then

            ' If called from Dispose
            If disposeManagedResources Then

                ' Dispose of managed resources owned by this object
                If Me.m_reader IsNot Nothing Then
                    ' Only the reader is disposed. m_command, and whatever connection it holds,
                    ' stays with the caller.
                    Me.m_reader.Dispose()
                    ' Clearing the reference lets a later Close skip the reader. Read* calls after
                    ' this hit Nothing and fail with a null reference (most rethrow it as a
                    ' DataException).
                    Me.m_reader = Nothing
                End If

            End If

            ' The flag is set on both the Dispose and the finalizer paths.
            m_disposed = True

        End If

    End Sub

#End Region

    Public ReadOnly Property Reader() As IDataReader
        Get
            ' Returns the live reader, which is Nothing before Execute or after Dispose; closing
            ' it through this property makes every later Read* call report that the reader is not
            ' open.
            Return Me.m_reader
        End Get
    End Property

    Public ReadOnly Property Command() As IDbCommand
        Get
            Return Me.m_command
        End Get
    End Property

    ''' <summary>
    ''' Set once by the constructor; every Execute call runs this same command again.
    ''' </summary>
    Private m_command As IDbCommand
    ''' <summary>
    ''' The current reader: Execute replaces it and Dispose clears it.
    ''' </summary>
    Private m_reader As IDataReader
    ''' <summary>
    ''' Guards Dispose(Boolean) so that its work runs at most once.
    ''' </summary>
    Private m_disposed As Boolean = False

End Class
