''' <summary>
''' Builds typed parameters on one ADO.NET command supplied at construction, covering strings, byte
''' arrays, 32- and 64-bit integers, dates, booleans, decimals and untyped nulls. Each public method
''' fixes a direction (Input, Output, InputOutput or ReturnValue) and forwards to a worker for its
''' data type. The worker asks the command to create a parameter, sets its name, DbType and
''' direction, and appends it to the command's Parameters collection. It assigns a value only for
''' Input and InputOutput, so the collection's order follows the order of calls. Missing string,
''' binary and date values become DBNull, and a failure is rethrown with the parameter name in its
''' message.
''' </summary>
Public Class DataParameter

#Region "Code"

    ''' <summary>
    ''' The single command every method creates parameters from and appends them to; the constructor
    ''' sets it and nothing replaces it, so one instance serves one command.
    ''' </summary>
    Dim m_command As IDbCommand

    ''' <summary>
    ''' Only stores the reference; a Nothing command is not checked here and fails at the first
    ''' CreateParameter call, surfacing as that method's wrapped exception.
    ''' </summary>
    Public Sub New(ByVal command As IDbCommand)
        m_command = command
    End Sub

#Region "String"

    ''' <summary>
    ''' Input string with size 0, so the parameter's Size is 0; the value goes through the worker's
    ''' rule that Nothing or "" becomes DBNull.
    ''' </summary>
    Public Sub StringParameter(ByVal parameterName As String, ByVal parameter As String)
        StringParameter(parameterName, parameter, 0, ParameterDirection.Input)
    End Sub

    ''' <summary>
    ''' Same as the two-argument overload, but the given size is written to the parameter's Size.
    ''' </summary>
    Public Sub StringParameter(ByVal parameterName As String, ByVal parameter As String, ByVal parameterSize As Integer)
        StringParameter(parameterName, parameter, parameterSize, ParameterDirection.Input)
    End Sub

    ''' <summary>
    ''' Adds an Int32 parameter named "RETURN_VALUE" with ReturnValue direction; the 0 passed here
    ''' is never assigned, because the worker only sets values for Input and InputOutput.
    ''' </summary>
    Public Sub ReturnParameter()
        Int32Parameter("RETURN_VALUE", 0, ParameterDirection.ReturnValue)
    End Sub

    ''' <summary>
    ''' Nothing only fills the value argument; with ReturnValue direction the worker assigns no
    ''' value, so only name, type, size and direction are set.
    ''' </summary>
    Public Sub StringReturnParameter(ByVal parameterName As String, ByVal parameterSize As Integer)
        StringParameter(parameterName, Nothing, parameterSize, ParameterDirection.ReturnValue)
    End Sub

    ''' <summary>
    ''' Worker behind every string overload: it configures and adds the parameter first, then
    ''' assigns a value only when the direction sends data to the command.
    ''' </summary>
    Protected Sub StringParameter(ByVal parameterName As String, ByVal parameter As String, ByVal parameterSize As Integer, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.DbType = DbType.String
            ' Receives 0 when called through the two-argument Input overload.
            objPar.Size = parameterSize
            objPar.Direction = direction

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

            'If Parameter is Input or InOut, then set 
            'parameter value - If String is Nothing or
            'Empty, set it to DBNull
            If direction = ParameterDirection.Input OrElse direction = ParameterDirection.InputOutput Then
                ' VB treats Nothing as an empty string when comparing with <>, so for parameter =
                ' "" the test is False just as for Nothing, and both become DBNull; a single space
                ' is not empty and is assigned as is.
                If parameter <> Nothing Then
                    objPar.Value = parameter
                Else
                    objPar.Value = System.DBNull.Value
                End If
            End If

        Catch ex As System.Exception
            ' Any failure in CreateParameter, the property setters or Add is rethrown as
            ' ApplicationException; only the parameter name and the original message text are
            ' carried, not the original exception object.
            Throw New ApplicationException("DataCommand.NewParameter.StringParam Exception: " & ControlChars.Lf & "Unable to create new VarChar parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Output direction leaves the value unassigned; the size given is the only hint the parameter
    ''' carries about the text coming back.
    ''' </summary>
    Public Sub StringOutParameter(ByVal parameterName As String, ByVal parameterSize As Integer)
        StringParameter(parameterName, Nothing, parameterSize, ParameterDirection.Output)
    End Sub

    ''' <summary>
    ''' The supplied value follows the same rule as Input, so passing "" sends DBNull rather than an
    ''' empty string.
    ''' </summary>
    Public Sub StringInOutParameter(ByVal parameterName As String, ByVal parameter As String, ByVal parameterSize As Integer)
        StringParameter(parameterName, parameter, parameterSize, ParameterDirection.InputOutput)
    End Sub

    ''' <summary>
    ''' Passes Nothing, and since InputOutput does assign a value, the parameter starts out as
    ''' DBNull.
    ''' </summary>
    Public Sub StringInOutParameter(ByVal parameterName As String, ByVal parameterSize As Integer)
        StringParameter(parameterName, Nothing, parameterSize, ParameterDirection.InputOutput)
    End Sub

#End Region

#Region "Binary"

    ''' <summary>
    ''' Input byte array; a Nothing array is sent as DBNull by the worker.
    ''' </summary>
    Public Sub BinaryParameter(ByVal parameterName As String, ByVal parameter() As Byte)
        BinaryParameter(parameterName, parameter, ParameterDirection.Input)
    End Sub

    ''' <summary>
    ''' No value is assigned for Output, and unlike strings no Size is set for binary parameters.
    ''' </summary>
    Public Sub BinaryOutParameter(ByVal parameterName As String)
        BinaryParameter(parameterName, Nothing, ParameterDirection.Output)
    End Sub

    Public Sub BinaryInOutParameter(ByVal parameterName As String, ByVal parameter() As Byte)
        BinaryParameter(parameterName, parameter, ParameterDirection.InputOutput)
    End Sub

    ''' <summary>
    ''' Without an array the worker turns Nothing into DBNull, so the parameter starts out as
    ''' DBNull.
    ''' </summary>
    Public Sub BinaryInOutParameter(ByVal parameterName As String)
        BinaryParameter(parameterName, Nothing, ParameterDirection.InputOutput)
    End Sub

    ''' <summary>
    ''' Unlike the other type workers this one is Public, so callers can pass any direction
    ''' directly; it also assigns the value before adding the parameter rather than after.
    ''' </summary>
    Public Sub BinaryParameter(ByVal parameterName As String, ByVal parameter() As Byte, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.DbType = DbType.Binary
            objPar.Direction = direction

            'If parameter is Input or InputOutput
            'then assign value - if value is nothing,
            'assign it to DBNull
            If direction = ParameterDirection.Input OrElse direction = ParameterDirection.InputOutput Then
                ' Copying into an Object lets DBNull.Value, which is not a Byte array, replace
                ' Nothing; an array of length 0 is not Nothing and is assigned as is.
                Dim parameterValue As Object = parameter
                If parameterValue Is Nothing Then parameterValue = System.DBNull.Value
                objPar.Value = parameterValue
            End If

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

        Catch ex As System.Exception
            ' Rethrown as System.Exception carrying the parameter name and the original message
            ' text.
            Throw New System.Exception("DBCommand.NewParameter.BinaryParameter Exception: " & ControlChars.Lf & "Unable to create Int parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

#End Region

#Region "System.Int32"

    ''' <summary>
    ''' Input Int32; an Integer can never be Nothing, so a real number is always assigned.
    ''' </summary>
    Public Sub Int32Parameter(ByVal parameterName As String, ByVal parameter As Integer)
        Int32Parameter(parameterName, parameter, ParameterDirection.Input)
    End Sub

    ''' <summary>
    ''' Nothing passed for an Integer argument converts to 0, which is then ignored because
    ''' ReturnValue assigns no value.
    ''' </summary>
    Public Sub NewInt32ReturnParameter(ByVal parameterName As String)
        Int32Parameter(parameterName, Nothing, ParameterDirection.ReturnValue)
    End Sub

    Public Sub Int32OutParameter(ByVal parameterName As String)
        Int32Parameter(parameterName, Nothing, ParameterDirection.Output)
    End Sub

    Public Sub Int32InOutParameter(ByVal parameterName As String, ByVal parameter As Integer)
        Int32Parameter(parameterName, parameter, ParameterDirection.InputOutput)
    End Sub

    ''' <summary>
    ''' Here Nothing converts to 0 and InputOutput assigns it, so the parameter starts at 0. This
    ''' differs from the string, binary and DateTime no-value overloads, which start at DBNull.
    ''' </summary>
    Public Sub Int32InOutParameter(ByVal parameterName As String)
        Int32Parameter(parameterName, Nothing, ParameterDirection.InputOutput)
    End Sub

    ''' <summary>
    ''' Same create, configure, add, then assign sequence as the string worker, typed DbType.Int32
    ''' and with no Size.
    ''' </summary>
    Protected Sub Int32Parameter(ByVal parameterName As String, ByVal parameter As Integer, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.DbType = DbType.Int32
            objPar.Direction = direction

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

            'If Parameter is Input or InOut, then set 
            'parameter value
            If direction = ParameterDirection.Input OrElse direction = ParameterDirection.InputOutput Then
                objPar.Value = parameter
            End If

        Catch ex As System.Exception
            Throw New System.Exception("DBCommand.NewParameter.Int32Param Exception: " & ControlChars.Lf & "Unable to create Int parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

#End Region

#Region "Int64"

    ''' <summary>
    ''' Input Int64; the value is always a real number and is assigned as given.
    ''' </summary>
    Public Sub Int64Parameter(ByVal parameterName As String, ByVal parameter As System.Int64)
        Int64Parameter(parameterName, parameter, ParameterDirection.Input)
    End Sub

    Public Sub NewInt64ReturnParameter(ByVal parameterName As String)
        Int64Parameter(parameterName, Nothing, ParameterDirection.ReturnValue)
    End Sub

    Public Sub Int64OutParameter(ByVal parameterName As String)
        Int64Parameter(parameterName, Nothing, ParameterDirection.Output)
    End Sub

    ''' <summary>
    ''' The Int32 argument widens to Int64 without loss when forwarded; for example 2147483647
    ''' arrives as 2147483647.
    ''' </summary>
    Public Sub Int64InOutParameter(ByVal parameterName As String, ByVal parameter As System.Int32)
        Int64Parameter(parameterName, parameter, ParameterDirection.InputOutput)
    End Sub

    ''' <summary>
    ''' Nothing converts to 0L, and because InputOutput assigns values the parameter starts at 0
    ''' rather than DBNull.
    ''' </summary>
    Public Sub Int64InOutParameter(ByVal parameterName As String)
        Int64Parameter(parameterName, Nothing, ParameterDirection.InputOutput)
    End Sub

    ''' <summary>
    ''' Mirrors the Int32 worker with DbType.Int64; the value is only assigned for Input and
    ''' InputOutput.
    ''' </summary>
    Protected Sub Int64Parameter(ByVal parameterName As String, ByVal parameter As System.Int64, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.DbType = DbType.Int64
            objPar.Direction = direction

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

            'If Parameter is Input or InOut, then set 
            'parameter value
            If direction = ParameterDirection.Input OrElse direction = ParameterDirection.InputOutput Then
                objPar.Value = parameter
            End If

        Catch ex As System.Exception
            Throw New System.Exception("DBCommand.NewParameter.Int32Param Exception: " & ControlChars.Lf & "Unable to create Int parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

#End Region

#Region "Nothing"

    ''' <summary>
    ''' No DbType is set, so the type is whatever the provider's new parameter defaults to. DBNull
    ''' is assigned for every direction, including Output, unlike the typed workers.
    ''' </summary>
    Protected Sub NullParameter(ByVal parameterName As String, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.Value = System.DBNull.Value
            objPar.Direction = direction

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

        Catch ex As System.Exception
            Throw New System.Exception("DBCommand.NewParameter.NullParam Exception: " & ControlChars.Lf & "Unable to create null parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Input, Output and InputOutput wrappers over the untyped worker; each adds a parameter whose
    ''' value is DBNull.
    ''' </summary>
    Public Sub NullParameter(ByVal parameterName As String)
        NullParameter(parameterName, ParameterDirection.Input)
    End Sub

    Public Sub NullOutParameter(ByVal parameterName As String)
        NullParameter(parameterName, ParameterDirection.Output)
    End Sub

    Public Sub NullInOutParameter(ByVal parameterName As String)
        NullParameter(parameterName, ParameterDirection.InputOutput)
    End Sub

#End Region

#Region "System.DateTime"

    ''' <summary>
    ''' Input DateTime; DateTime is a value type, so the date given, even DateTime.MinValue, is
    ''' assigned as is.
    ''' </summary>
    Public Sub DateTimeParameter(ByVal parameterName As String, ByVal dtParameter As DateTime)
        DateTimeParameter(parameterName, dtParameter, ParameterDirection.Input)
    End Sub

    ''' <summary>
    ''' With no date the two-argument worker is chosen, which assigns DBNull for Input.
    ''' </summary>
    Public Sub DateTimeParameter(ByVal parameterName As String)
        DateTimeParameter(parameterName, ParameterDirection.Input)
    End Sub

    ''' <summary>
    ''' ReturnValue through the no-value worker: nothing is assigned, only name, type and direction.
    ''' </summary>
    Public Sub DateTimeReturnParameter(ByVal parameterName As String)
        DateTimeParameter(parameterName, ParameterDirection.ReturnValue)
    End Sub

    Public Sub DateTimeInOutParameter(ByVal parameterName As String, ByVal dtParameter As DateTime)
        DateTimeParameter(parameterName, dtParameter, ParameterDirection.InputOutput)
    End Sub

    ''' <summary>
    ''' InOut without a date starts as DBNull, because the no-value worker assigns DBNull for
    ''' InputOutput.
    ''' </summary>
    Public Sub DateTimeInOutParameter(ByVal parameterName As String)
        DateTimeParameter(parameterName, ParameterDirection.InputOutput)
    End Sub

    Public Sub DateTimeOutParameter(ByVal parameterName As String)
        DateTimeParameter(parameterName, ParameterDirection.Output)
    End Sub

    ''' <summary>
    ''' Worker for callers with a real date; overload resolution by argument count separates it from
    ''' the DBNull worker below.
    ''' </summary>
    Protected Sub DateTimeParameter(ByVal parameterName As String, ByVal dtParameter As DateTime, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.DbType = DbType.DateTime
            objPar.Direction = direction

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

            'Set parameter value
            If direction = ParameterDirection.Input OrElse direction = ParameterDirection.InputOutput Then
                objPar.Value = dtParameter
            End If

        Catch ex As System.Exception
            Throw New System.Exception("DBCommand.NewParameter.NewDateTimeParam Exception: " & ControlChars.Lf & "Unable to create DateTime parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Twin worker without a value: it assigns DBNull for Input and InputOutput and leaves Output
    ''' and ReturnValue unassigned.
    ''' </summary>
    Protected Sub DateTimeParameter(ByVal parameterName As String, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.DbType = DbType.DateTime
            objPar.Direction = direction

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

            'Set parameter value
            If direction = ParameterDirection.Input OrElse direction = ParameterDirection.InputOutput Then
                objPar.Value = DBNull.Value
            End If

        Catch ex As System.Exception
            Throw New System.Exception("DBCommand.NewParameter.NewDateTimeParam Exception: " & ControlChars.Lf & "Unable to create DateTime parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

#End Region

#Region "Bool"

    ''' <summary>
    ''' Input Boolean; the value is always True or False, never DBNull.
    ''' </summary>
    Public Sub BoolParameter(ByVal parameterName As String, ByVal parameterValue As Boolean)
        BoolParameter(parameterName, parameterValue, ParameterDirection.Input)
    End Sub

    Public Sub BoolReturnParameter(ByVal parameterName As String)
        ' True only fills the value argument; ReturnValue direction means the worker never assigns
        ' it.
        BoolParameter(parameterName, True, ParameterDirection.ReturnValue)
    End Sub

    ''' <summary>
    ''' Same add-then-assign sequence as the other typed workers, with DbType.Boolean.
    ''' </summary>
    Protected Sub BoolParameter(ByVal parameterName As String, ByVal parameterValue As Boolean, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.DbType = DbType.Boolean
            objPar.Direction = direction

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

            'If parameter is Input or InputOutput
            'then assign value
            If direction = ParameterDirection.Input OrElse direction = ParameterDirection.InputOutput Then
                objPar.Value = parameterValue
            End If

        Catch ex As System.Exception
            Throw New System.Exception("DBCommand.NewParameter.BoolParam Exception: " & ControlChars.Lf & "Unable to create new Bool parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' InOut Boolean; the given value is assigned because the direction is InputOutput.
    ''' </summary>
    Public Sub BoolInOutParameter(ByVal parameterName As String, ByVal parameterValue As Boolean)
        BoolParameter(parameterName, parameterValue, ParameterDirection.InputOutput)
    End Sub

#End Region

#Region "Decimal"
    ''' <summary>
    ''' Input decimal; only DbType.Decimal is set, with no precision or scale given to the
    ''' parameter.
    ''' </summary>
    Public Sub DecimalParameter(ByVal parameterName As String, ByVal parameterValue As Decimal)
        DecimalParameter(parameterName, parameterValue, ParameterDirection.Input)
    End Sub

    ''' <summary>
    ''' The 0 passed is not assigned, because the direction is ReturnValue.
    ''' </summary>
    Public Sub DecimalReturnParameter(ByVal parameterName As String)
        DecimalParameter(parameterName, 0, ParameterDirection.ReturnValue)
    End Sub

    ''' <summary>
    ''' Same add-then-assign sequence as the other typed workers, with DbType.Decimal.
    ''' </summary>
    Protected Sub DecimalParameter(ByVal parameterName As String, ByVal parameterValue As Decimal, ByVal direction As ParameterDirection)
        Try
            'Create New Parameter
            Dim objPar As IDbDataParameter
            objPar = m_command.CreateParameter()

            'Set Parameter Information
            objPar.ParameterName = parameterName
            objPar.DbType = DbType.Decimal
            objPar.Direction = direction

            'Add Parameter To Command Parameter Collection
            m_command.Parameters.Add(objPar)

            'If parameter is Input or InputOutput
            'then assign value
            If direction = ParameterDirection.Input OrElse direction = ParameterDirection.InputOutput Then
                objPar.Value = parameterValue
            End If

        Catch ex As System.Exception
            ' Rethrown as System.Exception with the parameter name and the original message text.
            Throw New System.Exception("DBCommand.NewParameter.BoolParam Exception: " & ControlChars.Lf & "Unable to create new Bool parameter: " & parameterName & ControlChars.Lf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' InOut decimal; the supplied value is assigned before execution.
    ''' </summary>
    Public Sub DecimalInOutParameter(ByVal parameterName As String, ByVal parameterValue As Decimal)
        DecimalParameter(parameterName, parameterValue, ParameterDirection.InputOutput)
    End Sub

#End Region

#End Region

End Class
