Imports System.Windows.Forms

Public Class SmartCommand
    Private FDtMaster As DataTable
    Private FDtParameter As DataTable
    Private FSQL As String
    Private FGeneratedScript As String

    ''' <summary>
    ''' The delimiters are read only when SQL is assigned. The constructor already parses with these
    ''' defaults, so changing StartChar or EndChar has no effect until SQL is assigned again.
    ''' </summary>
    Private FStartChar As Char = "@"c
    Private FEndChar As Char = "#"c

    Public Property DtMaster() As DataTable
        Get
            Return FDtMaster
        End Get
        Set(ByVal value As DataTable)
            FDtMaster = value
        End Set
    End Property

    Public Property SQL() As String
        Get
            Return FSQL
        End Get
        Set(ByVal value As String)
            FSQL = value

            ' Clearing the rows first means any values set earlier are lost whenever SQL is
            ' reassigned. DtParameter must already exist here, which is why the constructor builds
            ' it before assigning SQL.
            DtParameter.Rows.Clear()
            ParseParameters(SQL, StartChar, EndChar)
        End Set
    End Property

    ''' <summary>
    ''' This is the working copy that Replace edits in place; GenerateScript seeds it and returns
    ''' it.
    ''' </summary>
    Private Property GeneratedScript() As String
        Get
            Return FGeneratedScript
        End Get
        Set(ByVal value As String)
            FGeneratedScript = value
        End Set
    End Property

    Public Property DtParameter() As DataTable
        Get
            Return FDtParameter
        End Get
        Set(ByVal value As DataTable)
            FDtParameter = value
        End Set
    End Property

    Public Property StartChar() As Char
        Get
            Return FStartChar
        End Get
        Set(ByVal value As Char)
            FStartChar = value
        End Set
    End Property

    Public Property EndChar() As Char
        Get
            Return FEndChar
        End Get
        Set(ByVal value As Char)
            FEndChar = value
        End Set
    End Property

    Public Sub New(ByVal sSql As String)
        ' ParameterName holds the placeholder text, Type holds the single letter after the end
        ' char, and Value holds the ready-made SQL literal written by SetParameter. Value stays
        ' null until SetParameter writes it.
        DtParameter = New DataTable("sqlParameter")
        With DtParameter
            .Columns.Add("ParameterName", GetType(String))
            .Columns.Add("Type", GetType(Char))
            .Columns.Add("Value", GetType(String))
        End With
        SQL = sSql
    End Sub

    Private Sub ParseParameters(ByVal SqlString As String, ByVal startChar As Char, ByVal endChar As Char)
        Dim i As Integer
        Dim idxStart As Integer
        Dim idxEnd As Integer
        Dim IdxSeek As Integer
        Dim paramName As String = ""
        Dim stringLen As Integer

        Dim paramType As Char

        stringLen = SqlString.Length

        Try

            For i = 0 To stringLen - 1

                If SqlString.Substring(i, 1) = startChar Then
                    idxStart = i
                    idxEnd = -1
                    For IdxSeek = i + 1 To stringLen - 1
                        If SqlString.Substring(IdxSeek, 1) = startChar Then
                            GoTo EndFind
                        ElseIf SqlString.Substring(IdxSeek, 1) = endChar Then

                            idxEnd = IdxSeek
                            ' If the end char is the last character of the text, this Substring
                            ' throws. The catch below then shows a message and parsing stops,
                            ' keeping the rows added so far.
                            paramType = CChar(SqlString.Substring(IdxSeek + 1, 1))
                            GoTo EndFind
                        End If

                    Next IdxSeek
EndFind:
                    If idxEnd <> -1 Then
                        ' Example: in "id=@CustId#n", idxStart is 3 and idxEnd is 10, so the name
                        ' is the six characters "CustId" and the type is "n".
                        paramName = SqlString.Substring(idxStart + 1, idxEnd - (idxStart + 1))
                        SetParameterName(paramName, paramType)
                    End If
                End If

            Next i


        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the row with Value left null, which Replace treats as not yet set.
    ''' </summary>
    Private Sub SetParameterName(ByVal parameterName As String, ByVal parameterType As Char)
        Try

            Dim drv As DataRow = DtParameter.NewRow
            drv("ParameterName") = parameterName
            drv("Type") = parameterType

            DtParameter.Rows.Add(drv)


        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces at most one placeholder per call: the first one in GeneratedScript whose name
    ''' equals ParameterName, provided that parameter has a non-empty Value. Placeholders for other
    ''' names are found but skipped, and a placeholder with no value stays in the text unchanged.
    ''' </summary>
    Private Sub Replace(ByVal ParameterName As String)
        Dim i As Integer
        Dim idxStart As Integer
        Dim idxEnd As Integer
        Dim IdxSeek As Integer
        Dim paramName As String = ""
        Dim stringLen As Integer

        Dim paramType As Char
        Dim FmtCriteria As String
        Dim drParamValue As DataRow()

        Dim GenCommand As String
        GenCommand = GeneratedScript
        stringLen = GenCommand.Length

        Try
            For i = 0 To stringLen - 1
                If GenCommand.Substring(i, 1) = StartChar Then
                    idxStart = i
                    idxEnd = -1
                    For IdxSeek = i + 1 To stringLen - 1
                        If GenCommand.Substring(IdxSeek, 1) = StartChar Then
                            GoTo EndFind
                        ElseIf GenCommand.Substring(IdxSeek, 1) = EndChar Then
                            idxEnd = IdxSeek
                            paramType = CChar(GenCommand.Substring(IdxSeek + 1, 1))
                            GoTo EndFind
                        End If
                    Next IdxSeek
EndFind:
                    If idxEnd <> -1 Then
                        paramName = GenCommand.Substring(idxStart + 1, idxEnd - (idxStart + 1))
                        ' The filter picks the rows for the requested name that hold a value. Only
                        ' the first such row is used, and that is the row SetParameter writes to.
                        FmtCriteria = String.Format("ParameterName='{0}' And Value Is Not Null", ParameterName)

                        drParamValue = DtParameter.Select(FmtCriteria)
                        If drParamValue.Length > 0 Then
                            ' Both checks are needed: the row must hold a non-empty literal and
                            ' must belong to the placeholder just found. Otherwise the scan moves
                            ' on to the next start char.
                            If drParamValue(0)("Value").ToString <> "" And drParamValue(0)("ParameterName").ToString = paramName Then
                                'complete replace
                                GeneratedScript = GeneratedScript.Insert(idxEnd + 1 + 1, CStr(drParamValue(0)("Value")))
                                GeneratedScript = GeneratedScript.Remove(idxStart, idxEnd - idxStart + 1 + 1)
                                ' Leaving right after one edit is required because stringLen and
                                ' the indexes describe the text as it was before the edit.
                                GoTo ReplaceExit
                            End If
                        End If

                    End If
                End If
            Next i
ReplaceExit:

        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub
    ''' <summary>
    ''' Converts text to a SQL literal according to the placeholder's type letter and stores it in
    ''' the first row with that name. Nothing becomes NULL, and single quotes are doubled before
    ''' quoting, so "O'Brien" is stored as 'O''Brien'. Unknown names and conversion errors are
    ''' reported by MessageBox.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As String)
        Dim FmtCriteria As String
        Dim drParamValue As DataRow()
        Dim sParamValue As String
        Dim dNumber As Double
        Dim bIsNull As Boolean = ParamValue Is Nothing
        Try
            If ParamValue Is Nothing Then
                ParamValue = "NULL"
            End If
            FmtCriteria = String.Format("ParameterName='{0}'", ParamName)

            drParamValue = DtParameter.Select(FmtCriteria)
            If drParamValue.Length > 0 Then
                sParamValue = ParamValue.Replace("'", "''")
                'build selection condition
                Dim sParameterType As String = drParamValue(0)("Type").ToString
                Select Case sParameterType
                    Case "s", "S"
                        If bIsNull Then
                            drParamValue(0)("value") = "NULL"
                        Else
                            drParamValue(0)("value") = String.Format("'{0}'", sParamValue)
                        End If
                    Case "n", "N"
                        ' For numeric placeholders, empty text gives NULL. Text that parses as an
                        ' invariant-culture number, or the NULL already substituted for Nothing,
                        ' is stored bare, so "3.5" stays 3.5. Anything else, such as "3,5", is
                        ' quoted.
                        If sParamValue = String.Empty Then
                            drParamValue(0)("value") = "NULL"
                        ElseIf Double.TryParse(sParamValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dNumber) OrElse sParamValue = "NULL" Then
                            drParamValue(0)("value") = sParamValue
                        Else
                            drParamValue(0)("value") = String.Format("'{0}'", sParamValue)
                        End If

                    Case "d", "D"
                        If sParamValue = String.Empty OrElse bIsNull Then
                            drParamValue(0)("value") = "NULL"
                        Else
                            Dim dtDate As DateTime = New DateTime()

                            ' Clearing the value first means that if DateTime.Parse throws, the
                            ' row has no value, so Replace leaves the placeholder in place instead
                            ' of using an old value. Input is parsed with the current culture, but
                            ' the output format is fixed as yyyy-MM-dd.
                            drParamValue(0)("value") = DBNull.Value
                            dtDate = DateTime.Parse(sParamValue)
                            drParamValue(0)("value") = String.Format("'{0}'", dtDate.ToString("yyyy-MM-dd"))
                        End If
                    Case "t", "T"
                        If sParamValue = String.Empty OrElse bIsNull Then
                            drParamValue(0)("value") = "NULL"
                        Else
                            Dim dtDate As DateTime = New DateTime()

                            ' Same as the date case, except the stored literal also keeps a
                            ' 24-hour time part.
                            drParamValue(0)("value") = DBNull.Value
                            dtDate = DateTime.Parse(sParamValue)
                            drParamValue(0)("value") = String.Format("'{0}'", dtDate.ToString("yyyy-MM-dd HH:mm:ss"))
                        End If
                    Case Else
                        drParamValue(0)("value") = String.Format("'{0}'", sParamValue)
                End Select

            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try


    End Sub
    ''' <summary>
    ''' Date overload: numeric placeholders get their value cleared and an InvalidCastException,
    ''' which the catch below turns into a message. String and unknown types use the Date's default
    ''' text form, which depends on the current culture.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Date)
        Dim FmtCriteria As String
        Dim drParamValue As DataRow()

        Try

            FmtCriteria = String.Format("ParameterName='{0}'", ParamName)

            drParamValue = DtParameter.Select(FmtCriteria)
            If drParamValue.Length > 0 Then
                'build selection condition
                Dim sParameterType As String = drParamValue(0)("Type").ToString
                Select Case sParameterType
                    Case "s", "S"
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue)
                    Case "n", "N"
                        drParamValue(0)("value") = DBNull.Value
                        Throw New InvalidCastException(String.Format("Parameter {0} expects a numeric value", ParamName))

                    Case "d", "D"
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd"))
                    Case "t", "T"
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd HH:mm:ss"))
                    Case Else
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue)
                End Select

            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Integer overload: numeric placeholders store the number as unquoted text. Date and time
    ''' placeholders have their value cleared and raise an error, which the catch below shows.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Integer)
        Dim FmtCriteria As String
        Dim drParamValue As DataRow()

        Try

            FmtCriteria = String.Format("ParameterName='{0}'", ParamName)

            drParamValue = DtParameter.Select(FmtCriteria)
            If drParamValue.Length > 0 Then
                'build selection condition
                Dim sParameterType As String = drParamValue(0)("Type").ToString
                Select Case sParameterType
                    Case "s", "S"
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue)
                    Case "n", "N"
                        drParamValue(0)("value") = ParamValue

                    Case "d", "D"
                        drParamValue(0)("value") = DBNull.Value
                        Throw New InvalidCastException(String.Format("Parameter {0} expects a date value", ParamName))
                    Case "t", "T"
                        drParamValue(0)("value") = DBNull.Value
                        Throw New InvalidCastException(String.Format("Parameter {0} expects a date value", ParamName))
                    Case Else
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue)
                End Select

            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub
    ''' <summary>
    ''' Double overload: numeric placeholders are written with the invariant culture so the decimal
    ''' separator is always a point, and 2.5 stays 2.5. String and unknown types use the current
    ''' culture inside quotes.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Double)
        Dim FmtCriteria As String
        Dim drParamValue As DataRow()

        Try

            FmtCriteria = String.Format("ParameterName='{0}'", ParamName)

            drParamValue = DtParameter.Select(FmtCriteria)
            If drParamValue.Length > 0 Then
                'build selection condition
                Dim sParameterType As String = drParamValue(0)("Type").ToString
                Select Case sParameterType
                    Case "s", "S"
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue)
                    Case "n", "N"
                        drParamValue(0)("value") = ParamValue.ToString(Globalization.CultureInfo.InvariantCulture)

                    Case "d", "D"
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd"))
                    Case "t", "T"
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd HH:mm:ss"))
                    Case Else
                        drParamValue(0)("value") = String.Format("'{0}'", ParamValue)
                End Select

            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub
    ''' <summary>
    ''' Starts from the given text rather than from SQL and calls Replace once per parameter row. A
    ''' name used N times has N rows, so Replace runs N times for it and each call takes the next
    ''' remaining occurrence; every copy therefore gets the same value. Parameter values are left
    ''' unchanged, so the script can be regenerated.
    ''' </summary>
    Public Function GenerateScript(ByVal sqlstr As String) As String
        Dim drParam As DataRow
        GeneratedScript = sqlstr
        Try
            For Each drParam In DtParameter.Rows
                Replace(CStr(drParam("ParameterName")))
            Next

        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
        Return GeneratedScript
    End Function

    ''' <summary>
    ''' Returns the count from DBExecuteSQL. If an exception reaches this catch, the message goes
    ''' into eRsc and the function ends without a Return, so the result is 0.
    ''' </summary>
    Public Function ExecuteNonQueryCommand(ByRef eRsc As EldeNixErrMsgList) As Integer
        Try
            Return SmartConnectionLib.Instance.DBExecuteSQL(GenerateScript(SQL), eRsc)
        Catch ex As Exception
            eRsc.Add("ExecuteNonQueryCommand Exception with message: " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns Nothing only when an exception reaches this catch. Errors inside DBGetTableFromSQL
    ''' are recorded in eRsc there, and an empty table is returned instead.
    ''' </summary>
    Public Function ExecuteDataTable(ByRef eRsc As EldeNixErrMsgList) As DataTable
        Try
            Return SmartConnectionLib.Instance.DBGetTableFromSQL("result", GenerateScript(SQL), eRsc, -1)
        Catch ex As Exception
            eRsc.Add("ExecuteDataTable Exception with message: " & ex.Message)
        End Try
        Return Nothing
    End Function
End Class
