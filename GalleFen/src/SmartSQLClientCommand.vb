Imports System.Windows.Forms
Imports System.Globalization

Public Class SmartSQLClientCommand

    Private FDtMaster As DataTable
    Public Property DtMaster() As DataTable
        Get
            Return FDtMaster
        End Get
        Set(ByVal value As DataTable)
            FDtMaster = value
        End Set
    End Property

    Private FDtParameter As DataTable
    Private FSQL As String


    ''' <summary>
    ''' Assigning SQL clears every row of DtParameter and parses the new text again, so values set
    ''' earlier through SetParameter are lost; assign SQL first and then set the values. Parsing
    ''' uses the current StartChar and EndChar, so changing either one only takes effect on the next
    ''' assignment to SQL.
    ''' </summary>
    Public Property SQL() As String

        Get
            Return FSQL
        End Get
        Set(ByVal value As String)
            FSQL = value

            'clear all parameter 
            DtParameter.Rows.Clear()
            ParseParameters(SQL, StartChar, EndChar)

        End Set
    End Property


    ''' <summary>
    ''' Working copy that Replace rewrites in place; GenerateScript seeds it with the input text and
    ''' returns it once every row has been processed.
    ''' </summary>
    Private FGeneratedScript As String

    Private Property GeneratedScript() As String
        Get
            Return FGeneratedScript
        End Get
        Set(ByVal value As String)
            FGeneratedScript = value
        End Set
    End Property


    ''' <summary>
    ''' Holds one row per parameter marker found in SQL, in script order, with columns
    ''' ParameterName, Type (the single character after EndChar) and Value (text ready to splice
    ''' into the script); a name that appears twice in the script gives two rows.
    ''' </summary>
    Public Property DtParameter() As DataTable
        Get
            Return FDtParameter
        End Get
        Set(ByVal value As DataTable)
            FDtParameter = value
        End Set
    End Property

    Private FStartChar As Char
    Private FEndChar As Char


    ''' <summary>
    ''' Default start char is '@'
    ''' '''in the constructor set the start char 
    ''' </summary>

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



    ''' <summary>
    ''' Parse the sql script for parameters 
    ''' </summary>
    Public Sub New(ByVal sSql As String)
        ' These defaults and the table must exist before SQL is assigned below, because the SQL
        ' setter parses with these characters and clears the table's rows.
        FStartChar = "@"
        FEndChar = "#"
        FDtParameter = New DataTable("sqlParameter")
        With FDtParameter
            .Columns.Add("ParameterName", GetType(String))
            .Columns.Add("Type", GetType(Char))
            .Columns.Add("Value", GetType(String))

        End With
        SQL = sSql

    End Sub

    ''' <summary>
    ''' Initialize parameters 
    ''' </summary>
    Private Sub ParseParameters(ByVal SqlString As String, ByVal startChar As Char, ByVal endChar As Char)
        Dim Ichar, posSt, posEnd, scriptLength, i As Integer
        Dim parameterName As String = ""
        Dim parameterType As Char

        scriptLength = SqlString.Length

        Try
            For Ichar = 0 To scriptLength - 1

                If SqlString.Substring(Ichar, 1) = startChar Then 'start parsing 
                    posSt = Ichar
                    posEnd = -1

                    ' If another start char comes before any end char, the candidate is dropped;
                    ' the outer loop then reaches that second start char and tries again from
                    ' there, so @Ex@Date#d yields only Date.
                    For i = Ichar + 1 To scriptLength - 1
                        If SqlString.Substring(i, 1) = startChar Then 'previous parameter name is invalid '@ExDate@
                            Exit For
                        ElseIf SqlString.Substring(i, 1) = endChar Then ' End Char was found, stop parsing for this paramter
                            posEnd = i
                            parameterType = SqlString.Substring(i + 1, 1)
                            Exit For
                        End If

                    Next i
                    If (posEnd <> -1) Then
                        parameterName = SqlString.Substring(posSt + 1, (posEnd - posSt - 1))
                        SetParameterName(parameterName, parameterType)
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub
    ''' <summary>
    ''' Value is left unset, and Replace reads it as an empty string, so the marker stays in the
    ''' script until SetParameter gives it a value.
    ''' </summary>
    Private Sub SetParameterName(ByVal parameterName As String, ByVal parameterType As Char)
        Try
            Dim dr As DataRow
            dr = DtParameter.NewRow()
            dr.Item("ParameterName") = parameterName
            dr.Item("Type") = parameterType

            DtParameter.Rows.Add(dr)
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the first marker in GeneratedScript whose name equals ParameterName and whose row
    ''' has a non-empty value, then stops. GenerateScript calls it once per row, so a name occurring
    ''' twice is handled by its two rows on two calls. Positions come from sqlStr, a snapshot taken
    ''' on entry, and stay valid because each call makes only one edit.
    ''' </summary>
    Private Sub Replace(ByVal ParameterName As String)
        Dim Ichar, posSt, posEnd, scriptLength, i As Integer
        Dim sqlStr As String = GeneratedScript
        Dim foundParameterName As String = ""
        Dim parameterType As Char
        scriptLength = sqlStr.Length

        Try


            For Ichar = 0 To scriptLength - 1

                If sqlStr.Substring(Ichar, 1) = StartChar Then 'start parsing 
                    posSt = Ichar
                    posEnd = -1

                    For i = Ichar + 1 To scriptLength - 1
                        If sqlStr.Substring(i, 1) = StartChar Then 'previous parameter name is invalid '@ExDate@
                            Exit For
                        ElseIf sqlStr.Substring(i, 1) = EndChar Then ' End Char was found, stop parsing for this paramter
                            posEnd = i
                            parameterType = sqlStr.Substring(i + 1, 1)
                            Exit For
                        End If

                    Next i
                    If (posEnd <> -1) Then
                        foundParameterName = sqlStr.Substring(posSt + 1, (posEnd - posSt - 1))

                        ' Select returns every row with this name; only the first row's value is
                        ' used, which is the row SetParameter writes to.
                        Dim sFindCriteria As String = String.Format("ParameterName='{0}'", ParameterName)
                        Dim DtParameterRows() As DataRow = DtParameter.Select(sFindCriteria)

                        ' A marker with a different name, or whose parameter has no value yet, is
                        ' skipped with Continue For and left as written.
                        If (Not DtParameterRows(0)("Value").ToString() = "") And DtParameterRows(0)("ParameterName").ToString = foundParameterName Then
                            ' The value is inserted just after the type character before anything
                            ' is removed, so the marker offsets still apply: with x=@Id#n and
                            ' value 5, Insert at 7 gives x=@Id#n5, then Remove(2, 5) drops @Id#n
                            ' and leaves x=5.
                            GeneratedScript = GeneratedScript.Insert(posEnd + 2, DtParameterRows(0)("Value"))
                            GeneratedScript = GeneratedScript.Remove(posSt, posEnd - posSt + 2)
                        Else
                            Continue For
                        End If

                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Rethrown after showing, so GenerateScript also sees the failure.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Set parameter value based on its datatype
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As String)
        Try
            Dim sFindCriteria As String = String.Format("ParameterName='{0}'", ParamName)
            Dim DtParameterRows() As DataRow = DtParameter.Select(sFindCriteria)

            If DtParameterRows.Length > 0 Then
                Dim sParamValue As String = ParamValue.Replace("'", "''")
                'string
                Select Case DtParameterRows(0)("Type").ToString
                    Case "s", "S"
                        DtParameterRows(0)("value") = String.Format("'{0}'", sParamValue)
                        'number
                    Case "n", "N"
                        ' The parse only validates the text with invariant culture, so the decimal
                        ' separator is a dot; its result is discarded and the text is stored
                        ' unquoted as given. Text that is not a number throws, which is shown and
                        ' rethrown.
                        Decimal.Parse(sParamValue, NumberStyles.Float, CultureInfo.InvariantCulture)
                        DtParameterRows(0)("value") = sParamValue
                        'date
                    Case "d", "D"
                        Dim date1 As Date = Nothing
                        ' Date.Parse follows the current culture, so which inputs are accepted
                        ' depends on machine settings; the result is written quoted as yyyy-MM-dd
                        ' for d, or as yyyy-MM-dd HH:mm:ss for t.
                        date1 = Date.Parse(sParamValue)
                        DtParameterRows(0)("value") = String.Format("'{0}'", date1.ToString("yyyy-MM-dd"))
                        'datetime
                    Case "t", "T"
                        Dim date1 As Date = Nothing
                        date1 = Date.Parse(sParamValue)
                        DtParameterRows(0)("value") = String.Format("'{0}'", date1.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' Any other type character is treated like a string and quoted.
                    Case Else
                        DtParameterRows(0)("value") = String.Format("'{0}'", sParamValue)
                End Select

            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), _
                "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If


        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' For type s or an unknown type the date is quoted in its default ToString form, which follows
    ''' the current culture; type n rejects it with an ArgumentException that is shown and rethrown.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Date)
        Try
            Dim sFindCriteria As String = String.Format("ParameterName='{0}'", ParamName)
            Dim DtParameterRows() As DataRow = DtParameter.Select(sFindCriteria)

            If DtParameterRows.Length > 0 Then
                'string
                Select Case DtParameterRows(0)("Type").ToString
                    Case "s", "S"
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue)
                        'number
                    Case "n", "N"
                        Throw New ArgumentException(String.Format("Parameter {0} does not take a date value", ParamName))
                        'date
                    Case "d", "D"
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd"))
                        'datetime
                    Case "t", "T"
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd HH:mm:ss"))
                    Case Else
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue)
                End Select

            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), _
                "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If


        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Type n stores the number unquoted; d and t reject it with an ArgumentException; s and any
    ''' other type quote it.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Integer)
        Try
            Dim sFindCriteria As String = String.Format("ParameterName='{0}'", ParamName)
            Dim DtParameterRows() As DataRow = DtParameter.Select(sFindCriteria)

            If DtParameterRows.Length > 0 Then
                'string
                Select Case DtParameterRows(0)("Type").ToString
                    Case "s", "S"
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue)
                        'number
                    Case "n", "N"
                        DtParameterRows(0)("value") = ParamValue
                        'date
                    Case "d", "D"
                        Throw New ArgumentException(String.Format("Parameter {0} does not take a numeric value", ParamName))
                        'datetime
                    Case "t", "T"
                        Throw New ArgumentException(String.Format("Parameter {0} does not take a numeric value", ParamName))
                    Case Else
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue)
                End Select

            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), _
                "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If


        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Type n formats with invariant culture, so 1.5 stays 1.5 whatever the locale. Unlike the
    ''' other overloads, the catch here only shows the message and does not rethrow.
    ''' </summary>
    Public Sub SetParameter(ByVal ParamName As String, ByVal ParamValue As Double)
        Try
            Dim sFindCriteria As String = String.Format("ParameterName='{0}'", ParamName)
            Dim DtParameterRows() As DataRow = DtParameter.Select(sFindCriteria)

            If DtParameterRows.Length > 0 Then
                'string
                Select Case DtParameterRows(0)("Type").ToString
                    Case "s", "S"
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue)
                        'number
                    Case "n", "N"
                        DtParameterRows(0)("value") = ParamValue.ToString(CultureInfo.InvariantCulture)
                        'date
                    Case "d", "D"
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd"))
                        'datetime
                    Case "t", "T"
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue.ToString("yyyy-MM-dd HH:mm:ss"))
                    Case Else
                        DtParameterRows(0)("value") = String.Format("'{0}'", ParamValue)
                End Select

            Else
                MessageBox.Show(String.Format("Parameter {0} is not exists in the command ", ParamName), _
                "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If


        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the text passed in, while the rows come from parsing SQL; rows are processed in
    ''' table order. Markers without values stay in the output as written. An exception from Replace
    ''' is shown there, shown again here and rethrown.
    ''' </summary>
    Public Function GenerateScript(ByVal sqlstr As String) As String
        GeneratedScript = sqlstr

        Try
            For Each dr As DataRow In DtParameter.Rows
                Replace(dr("ParameterName"))
            Next
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Command Error ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw
        End Try

        Return GeneratedScript
    End Function

    ''' <summary>
    ''' Failures from generating or running the script are shown and swallowed, so the caller cannot
    ''' detect them; GenerateScript may show its own message box first.
    ''' </summary>
    Public Sub ExecuteNonQueryCommand()
        Try
            SmartSQLClient.Instance.ExecuteNonQuery(GenerateScript(SQL))
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Error ExecuteNonQueryCommand", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' On failure the message goes into strErrorMessage instead of a message box; it is left
    ''' untouched on success, so the caller should clear it beforehand. Message boxes raised inside
    ''' GenerateScript can still appear.
    ''' </summary>
    Public Sub ExecuteNonQueryCommand(ByRef strErrorMessage As String)
        Try
            SmartSQLClient.Instance.ExecuteNonQuery(GenerateScript(SQL))
        Catch ex As Exception
            strErrorMessage = "Exception with message: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when generation or execution fails, after showing the message.
    ''' </summary>
    Public Function ExecuteDataTable() As DataTable
        Dim dt As DataTable = Nothing
        Try
            dt = SmartSQLClient.Instance.ExecuteDataTable(GenerateScript(SQL))
        Catch ex As Exception
            MessageBox.Show("Exception with message: " & ex.Message, _
            "Error ExecuteDataTable", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' On failure the message is added to eRsc and Nothing is returned.
    ''' </summary>
    Public Function ExecuteDataTable(ByRef eRsc As EldeNixErrMsgList) As DataTable
        Dim dt As DataTable = Nothing
        Try
            dt = SmartSQLClient.Instance.ExecuteDataTable(GenerateScript(SQL))
        Catch ex As Exception
            eRsc.Add("ExecuteDataTable Exception with message: " & ex.Message)
        End Try
        Return dt
    End Function

End Class
