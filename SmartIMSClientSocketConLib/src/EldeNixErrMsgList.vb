' Collects validation messages as strings, then reports them through the ThrowIfHasError
' overloads. Each Add... check tests one value, appends a fixed message when the value fails, and
' returns True on failure, so callers can run many checks and then decide once. The throwing
' overloads store the exception they throw in a shared field, read back through ExceptObject.
' EldeNixException is the exception type thrown by the message-box overload.
Imports System.Windows.Forms

Public Class EldeNixErrMsgList
    Inherits EldeNixStringCollection

    ''' <summary>
    ''' Holds the exception most recently thrown by a ThrowIfHasError overload; these methods never
    ''' clear it, so it keeps the last value until the setter replaces it.
    ''' </summary>
    Private FExceptObject As Exception = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shows every message in a modal error box and keeps a EldeNixException with the same text in
    ''' ExceptObject, then throws it.
    ''' </summary>
    Public Sub ThrowIfHasError()
        If Count > 0 Then
            FExceptObject = New EldeNixException(Text)
            MessageBox.Show(Text, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw FExceptObject
        End If
    End Sub

    ''' <summary>
    ''' Throws a plain Exception built from the joined messages, with no message box, only when
    ''' errors exist and bThrowIt is True; otherwise it returns whether any messages were collected.
    ''' </summary>
    Public Function ThrowIfHasError(ByVal bThrowIt As Boolean) As Boolean
        Dim bHasError As Boolean = Count > 0
        If bHasError AndAlso bThrowIt Then
            FExceptObject = New Exception(Text)
            Throw FExceptObject
        End If
        Return bHasError
    End Function

    ' Added on 27.10.2004
    Public Sub ThrowIfHasError(ByVal e As Exception)
        If Count > 0 Then
            FExceptObject = e
            Throw e
        End If
    End Sub

    ' Added on 27.10.2004
    Public Function ThrowIfHasError(ByVal e As Exception, ByVal bThrowIt As Boolean) As Boolean
        Dim bHasError As Boolean = Count > 0
        If bHasError AndAlso bThrowIt Then
            FExceptObject = e
            Throw e
        End If
        Return bHasError
    End Function

    Public Property ExceptObject() As Exception
        Get
            Return FExceptObject
        End Get
        Set(ByVal Value As Exception)
            FExceptObject = Value
        End Set
    End Property

    'Added on 18.11.2010
    '<summary>add error message using string.Format to format the string</summary>
    Public Sub AddFmt(ByVal sFmt As String, ByVal ParamArray args As Object())
        Add(String.Format(sFmt, args))
    End Sub

    ''' <summary>
    ''' Convert.ToString turns DBNull into an empty string, and whitespace is trimmed, so DBNull and
    ''' "   " both fail here.
    ''' </summary>
    Public Function AddNotEmpty(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bHasError As Boolean = (o Is Nothing) OrElse Convert.ToString(o).Trim = String.Empty
        If bHasError Then
            Add(String.Format("{0} required for entry.", sName))
        End If
        Return bHasError
    End Function

    Public Function AddDateIsLessThanOrEqualTo(ByVal DateBefore As Object, ByVal DateAfter As Object) As Boolean
        ' DBNull on either side sets bHasError, skips the comparison and adds no message.
        Dim bDateBeforeIsNull As Boolean = DateBefore Is DBNull.Value
        Dim bDateAfterIsNull As Boolean = DateAfter Is DBNull.Value
        Dim bHasError As Boolean = bDateBeforeIsNull Or bDateAfterIsNull
        If Not bHasError Then
            ' The late-bound comparison fails when both dates are equal as well as when the later
            ' date comes first.
            bHasError = DateAfter <= DateBefore
            If bHasError Then
                Add("Expiry Date cannot equals to or earlier than the News Date.")
            End If
            Return bHasError
        End If
    End Function

    Public Function AddNotYn(ByVal o As Object, ByVal sName As String) As Boolean
        ' The test is case-sensitive after trimming, so " Y " passes but "y" fails.
        Dim bHasError As Boolean = (o Is Nothing) OrElse (Convert.ToString(o).Trim <> "Y" AndAlso Convert.ToString(o).Trim <> "N")
        If bHasError Then
            Add(String.Format("{0} only valid for Y/N.", sName))
        End If
        Return bHasError
    End Function

    Public Function AddNotQuote(ByVal o As Object, ByVal sName As String) As Boolean
        ' A Nothing value fails this check too, not only text that contains an apostrophe.
        Dim bHasError As Boolean = (o Is Nothing) OrElse (Convert.ToString(o).Trim.Contains("'"))
        If bHasError Then
            Add(String.Format("{0} Does Not Allow Single Quote ['].", sName))
        End If
        Return bHasError
    End Function

    ''' <summary>
    ''' Starts as failed and clears the flag on the first match; e.g. "A" matches the entry
    ''' "A--Active" because only the text before "--" is compared after trimming.
    ''' </summary>
    Public Function AddNotInList(ByVal o As Object, ByVal sName As String, ByVal ParamArray aValues As String()) As Boolean
        Dim bHasError As Boolean = o Is Nothing
        Dim sValue As String, sItemValue As String

        If Not bHasError Then
            bHasError = True
            sValue = Convert.ToString(o).Trim
            Dim i As Integer = 0
            While (i < aValues.Length)
                sItemValue = aValues(i)
                Dim j As Integer = sItemValue.IndexOf("--")
                If j >= 0 Then
                    sItemValue = sItemValue.Substring(0, j)
                End If
                If sValue.Equals(sItemValue.Trim) Then
                    bHasError = False
                    Exit While
                End If
                ' Advances i by one.
                System.Math.Max(System.Threading.Interlocked.Increment(i), i - 1)
            End While

        End If

        ' The error lists every allowed entry, including any "--" description, below the message
        ' and a blank line.
        If bHasError Then
            Add(String.Format("{0} not in the list", sName))
            Add("")
            For i As Integer = 0 To aValues.Length - 1
                Add("  " & aValues(i))
            Next
        End If

        Return bHasError
    End Function

    Public Function AddNotInList(ByVal o As Object, ByVal sName As String, ByVal sValues As String) As Boolean
        ' Each entry in sValues is separated by a semicolon, e.g. "Y--Yes;N--No".
        Return AddNotInList(o, sName, sValues.Split(";"c))
    End Function

    Public Function AddInvalidId(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bHasError As Boolean = (o Is Nothing) OrElse Convert.ToString(o).Trim = String.Empty
        If bHasError Then
            Add(String.Format("{0} invalid ID.", sName))
        End If
        Return bHasError
    End Function

    Public Function AddNotNegative(ByVal o As Object, ByVal sName As String) As Boolean
        ' Convert.ToDecimal raises an exception for non-numeric text rather than adding a message.
        Dim bHasError As Boolean = (o Is Nothing) OrElse Convert.ToDecimal(o) < 0
        If bHasError Then
            Add(String.Format("{0} cannot be negative.", sName))
        End If
        Return bHasError
    End Function

    Public Function AddNotPositive(ByVal o As Object, ByVal sName As String) As Boolean
        ' Fails on zero as well as on negative values, so only values above zero pass.
        Dim bHasError As Boolean = (o Is Nothing) OrElse Convert.ToDecimal(o) <= 0
        If bHasError Then
            Add(String.Format("{0} cannot be positive.", sName))
        End If
        Return bHasError
    End Function

    ' Added checking of whole number
    Public Function AddNotWholeNumber(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bHasError As Boolean = (o Is Nothing)
        If Not bHasError Then
            Dim value As Decimal = Convert.ToDecimal(o)
            ' The fractional part decides the result; e.g. 3.50 leaves 0.50 and fails, while 4.00
            ' leaves 0 and passes.
            bHasError = (value - Decimal.Truncate(value)) <> 0
        End If
        If bHasError Then
            Add(String.Format("{0} must be whole number.", sName))
        End If
        Return bHasError
    End Function

    Public Function AddNotInRange(ByVal o As Object, ByVal lowValue As Decimal, ByVal highValue As Decimal, _
         ByVal bLowInclusive As Boolean, ByVal bHighInclusive As Boolean, ByVal sName As String) As Boolean
        Dim bHasError As Boolean = (o Is Nothing)
        If Not bHasError Then
            Dim value As Decimal = Convert.ToDecimal(o)
            ' Each bound uses one of two tests depending on its flag; e.g. with low 0, high 10 and
            ' both exclusive, 0 and 10 fail while 5 passes.
            bHasError = (bLowInclusive AndAlso value < lowValue) OrElse (bHighInclusive AndAlso value > highValue) OrElse _
                (Not bLowInclusive AndAlso value <= lowValue) OrElse (Not bHighInclusive AndAlso value >= highValue)
        End If
        If bHasError Then
            ' The message shows the operators the value must satisfy, e.g. ">= 0 and <= 10" when
            ' both bounds are inclusive.
            Dim sLow As String = CType(IIf(bLowInclusive, ">=", ">"), String)
            Dim sHigh As String = CType(IIf(bHighInclusive, "<=", "<"), String)
            Add(String.Format("{0} must within the range of {1} {2} and {3} {4}", _
                sName, sLow, lowValue, sHigh, highValue))
        End If
        Return bHasError
    End Function

    Public Function AddNotInRange(ByVal o As Object, ByVal lowValue As Decimal, ByVal highValue As Decimal, _
         ByVal sName As String) As Boolean
        ' Both bounds are inclusive by default.
        Return AddNotInRange(o, lowValue, highValue, True, True, sName)
    End Function

    Public Function AddNotInRange(ByVal o As Object, ByVal lowValue As Decimal, ByVal highValue As Decimal, _
         ByVal bInclusive As Boolean, ByVal sName As String) As Boolean
        Return AddNotInRange(o, lowValue, highValue, bInclusive, bInclusive, sName)
    End Function

    Public Function AddDateNotInBound(ByVal o As Object, ByVal sName As String) As Boolean
        ' Only DBNull counts as missing; Nothing is not tested.
        Dim bHasError As Boolean = (o Is DBNull.Value)
        If bHasError Then
            Add(String.Format("{0} required for entry.", sName))
        End If
        Return bHasError
    End Function

    Public Function AddDateNotBom(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bHasError As Boolean = o Is Nothing OrElse Convert.ToDateTime(o).Day <> 1
        If bHasError Then
            Add(String.Format("{0} not beginning of the month.", sName))

        End If
        Return bHasError
    End Function
    Public Function AddDateNotEom(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bHasError As Boolean = o Is Nothing
        If Not bHasError Then
            Dim dt As DateTime = Convert.ToDateTime(o)
            ' Compares against the month's own length, so the 29th of February passes in a leap
            ' year and fails otherwise.
            bHasError = dt.Day <> Date.DaysInMonth(dt.Year, dt.Month)
        End If
        If bHasError Then
            Add(String.Format("{0} not enf of the month", sName))
        End If
        Return bHasError
    End Function
    Public Function AddDateNotBoy(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bHasError As Boolean = o Is Nothing
        If Not bHasError Then
            Dim dt As DateTime = Convert.ToDateTime(o)
            ' Both day 1 and month 1 are required; any time of day is ignored.
            bHasError = dt.Day <> 1 OrElse dt.Month <> 1
        End If
        If bHasError Then
            Add(String.Format("{0} not beginning of year", sName))
        End If
        Return bHasError
    End Function

    Public Function AddDateNotEoy(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bHasError As Boolean = o Is Nothing
        If Not bHasError Then
            Dim dt As DateTime = Convert.ToDateTime(o)
            ' Passes only on the 31st of December.
            bHasError = dt.Day <> 31 OrElse dt.Month <> 12
        End If
        If bHasError Then
            Add(String.Format("{0} not end of year", sName))
        End If
        Return bHasError
    End Function

End Class


<Serializable()> _
Public Class EldeNixException
    Inherits Exception

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub


    Public Sub New()
        MyBase.New()
    End Sub


    Public Sub New(ByVal sMessage As String, ByVal e As Exception)
        MyBase.New(sMessage, e)
    End Sub


    ''' <summary>
    ''' Used when the exception is deserialized, so the type can cross serialization boundaries
    ''' along with the Serializable attribute.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub


    ''' <summary>
    ''' Formats the message with String.Format before building the exception, matching AddFmt on the
    ''' list.
    ''' </summary>
    Public Shared Function CreateFmt(ByVal sFmt As String, ByVal ParamArray args As Object()) As EldeNixException
        Return New EldeNixException(String.Format(sFmt, args))
    End Function


End Class
