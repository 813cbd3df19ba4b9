Imports System.Windows.Forms

''' <summary>
''' Collects validation messages in the order they are added; any entry counts as an error, so every
''' ThrowIfHasError overload tests only Count &gt; 0, and each Add function returns True exactly
''' when it added a message.
''' </summary>
Public Class EldeNixErrMsgList
    Inherits EldeNixStringCollection

    ''' <summary>
    ''' Holds the exception last built or thrown by ThrowIfHasError, or one assigned through
    ''' ExceptObject; it stays Nothing until then, and an empty list never changes it.
    ''' </summary>
    Private FExceptObject As System.Exception = Nothing

    ''' <summary>
    ''' The modal error box comes first, so the throw happens only after the user closes it; the
    ''' EldeNixException thrown carries the same joined Text and is kept in ExceptObject.
    ''' </summary>
    Public Sub ThrowIfHasError()
        If Me.Count > 0 Then
            FExceptObject = New EldeNixException(Me.Text)
            MessageBox.Show(Me.Text, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw FExceptObject
        End If
    End Sub

    ''' <summary>
    ''' Unlike the parameterless overload, no message box is shown and a plain Exception is thrown;
    ''' with bThrowIt False it only reports, so 2 entries return True and nothing is thrown.
    ''' </summary>
    Public Function ThrowIfHasError(ByVal bThrowIt As Boolean) As Boolean
        Dim bResult As Boolean = (Me.Count > 0)
        If bResult AndAlso bThrowIt Then
            FExceptObject = New Exception(Me.Text)
            Throw FExceptObject
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Throws the caller's exception unchanged, so the collected messages reach the catcher only if
    ''' e already holds them.
    ''' </summary>
    Public Sub ThrowIfHasError(ByVal e As Exception)
        If Me.Count > 0 Then
            FExceptObject = e
            Throw e
        End If
    End Sub

    Public Function ThrowIfHasError(ByVal e As Exception, ByVal bThrowIt As Boolean) As Boolean
        Dim bResult As Boolean = (Me.Count > 0)
        If bResult AndAlso bThrowIt Then
            FExceptObject = e
            Throw e
        End If
        Return bResult
    End Function

    Public Property ExceptObject() As Exception
        Get
            Return FExceptObject
        End Get
        Set(ByVal value As Exception)
            FExceptObject = value
        End Set
    End Property
    ''' <summary>
    ''' String.Format throws FormatException when sFmt names an index beyond args, and then nothing
    ''' is added.
    ''' </summary>
    Public Sub AddFmt(ByVal sFmt As String, ByVal ParamArray args As Object())
        MyBase.Add(String.Format(sFmt, args))
    End Sub

    Public Function AddNotEmpty(ByVal o As Object, ByVal sName As String) As Boolean
        ' Convert.ToString turns DBNull into an empty string, so DBNull and whitespace-only text
        ' count as missing, like Nothing; the message comes from the ErrorAddNotEmpty resource
        ' with sName as {0}.
        Dim bResult As Boolean = (o Is Nothing OrElse Convert.ToString(o).Trim() = String.Empty)
        If bResult Then
            Me.Add(String.Format(My.Resources.ErrorAddNotEmpty, sName))
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' If either value is DBNull, the check is skipped and False is returned with nothing added.
    ''' </summary>
    Public Function AddDateIsLessThanOrEqualTo(ByVal DateBefore As Object, ByVal DateAfter As Object) As Boolean
        Dim bResult As Boolean
        Dim bIsNullNews As Boolean = DateBefore Is DBNull.Value
        Dim bIsNullExpiry As Boolean = DateAfter Is DBNull.Value
        If bIsNullNews OrElse bIsNullExpiry Then
            'do nth
        Else
            ' The Objects are compared late-bound, so for two dates equality already counts as an
            ' error: the same day in both returns True, and the message text is fixed whatever
            ' fields are passed.
            bResult = DateAfter <= DateBefore
            If bResult Then
                Me.Add("Expiry Date cannot equals to or earlier than the News Date.")
            End If
        End If

        Return bResult
    End Function
    Public Function AddNotYn(ByVal o As Object, ByVal sName As String) As Boolean
        ' The comparison is case-sensitive after trimming, so " Y " passes and "y" fails.
        Dim bResult As Boolean = (o Is Nothing OrElse (Convert.ToString(o).Trim() <> "Y" AndAlso Convert.ToString(o).Trim() <> "N"))
        If bResult Then
            Me.Add(String.Format("{0} only valid for Y/N.", sName))
        End If
        Return bResult
    End Function
    Public Function AddNotQuote(ByVal o As Object, ByVal sName As String) As Boolean
        ' Nothing fails too, and a quote anywhere fails, since Trim removes only outer whitespace.
        Dim bResult As Boolean = (o Is Nothing OrElse Convert.ToString(o).Trim().Contains("'"))
        If bResult Then
            Me.Add(String.Format("{0} Does Not Allow Single Quote ['].", sName))
        End If
        Return bResult
    End Function


    ''' <summary>
    ''' Entries may carry a description after "--", so "A--Active" accepts "A" or "A " but not "a";
    ''' both sides are trimmed before the case-sensitive match.
    ''' </summary>
    Public Function AddNotInList(ByVal o As Object, ByVal sName As String, ByVal ParamArray aValues As [String]()) As Boolean
        Dim bResult As Boolean = (o Is Nothing)
        If Not bResult Then
            bResult = True
            Dim sValue As String = Convert.ToString(o).Trim()
            Dim i As Integer = 0
            Do While i < aValues.Length
                Dim sItemValue As String = aValues(i)
                Dim j As Integer = sItemValue.IndexOf("--")
                If j >= 0 Then
                    sItemValue = sItemValue.Substring(0, j)
                End If
                If sValue.Equals(sItemValue.Trim()) Then
                    bResult = False
                    Exit Do
                End If
                ' Only the Increment matters here: it advances i by one and the Max result is
                ' discarded.
                Math.Max(System.Threading.Interlocked.Increment(i), i - 1)
            Loop
        End If
        If bResult Then
            Me.Add(String.Format("{0} not in the list", sName))
            ' A blank line follows the heading, then every entry is listed in full, description
            ' included, indented two spaces.
            Me.Add("")
            For j As Integer = 0 To aValues.Length - 1
                Me.Add("  " + aValues(j))
            Next
        End If
        Return bResult
    End Function
    Public Function AddNotInList(ByVal o As Object, ByVal sName As String, ByVal sValues As String) As Boolean
        ' Entries are separated by semicolons, as in "A--Active;I--Inactive"; an empty sValues
        ' splits into one empty entry, so a blank value then passes.
        Return Me.AddNotInList(o, sName, sValues.Split(";"c))
    End Function
    Public Function AddInvalidId(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bResult As Boolean = (o Is Nothing OrElse Convert.ToString(o).Trim() = String.Empty)
        If bResult Then
            Me.Add(String.Format("{0} invalid ID.", sName))
        End If
        Return bResult
    End Function
    Public Function AddNotNegative(ByVal o As Object, ByVal sName As String) As Boolean
        ' Convert.ToDecimal throws on DBNull or non-numeric text, so pass a number, numeric text
        ' or Nothing; zero passes here.
        Dim bResult As Boolean = (o Is Nothing OrElse Convert.ToDecimal(o) < 0)
        If bResult Then
            Me.Add(String.Format("{0} cannot be negative.", sName))
        End If
        Return bResult
    End Function

    Public Function AddNotPositive(ByVal o As Object, ByVal sName As String) As Boolean
        ' Zero and negative values add the message; only values above zero pass.
        Dim bResult As Boolean = (o Is Nothing OrElse Convert.ToDecimal(o) <= 0)
        If bResult Then
            Me.Add(String.Format("{0} cannot be positive.", sName))
        End If
        Return bResult
    End Function

    Public Function AddNotWholeNumber(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bResult As Boolean = (o Is Nothing)
        Dim d As Decimal
        If Not bResult Then
            d = Convert.ToDecimal(o)
            ' The fraction keeps its sign: 2.5 leaves 0.5 and -2.5 leaves -0.5, so both fail,
            ' while 3.0 passes.
            bResult = (d - Decimal.Truncate(d) <> 0)
        End If
        If bResult Then
            Me.Add(String.Format("{0} must be whole number.", sName))
        End If
        Return bResult
    End Function
    Public Function AddNotInRange(ByVal o As Object, ByVal lowValue As Decimal, ByVal highValue As Decimal, ByVal bLowInclusive As Boolean, ByVal bHighInclusive As Boolean, ByVal sName As String) As Boolean
        Dim bResult As Boolean = (o Is Nothing)
        If Not bResult Then
            Dim d As Decimal = Convert.ToDecimal(o)
            ' Each bound follows its own flag: with 0 and 10 exclusive, 0 and 10 fail and 5
            ' passes; with both inclusive, 0 and 10 pass and 10.01 fails.
            bResult = (bLowInclusive AndAlso d < lowValue) OrElse (bHighInclusive AndAlso d > highValue) OrElse (Not bLowInclusive AndAlso d <= lowValue) OrElse (Not bHighInclusive AndAlso d >= highValue)
        End If
        If bResult Then
            Dim sLow As String = CStr(IIf(bLowInclusive, ">=", ">"))
            Dim sHigh As String = CStr(IIf(bHighInclusive, "<=", "<"))
            ' The ErrorAddNotInRange resource gets the name, low operator and value, then high
            ' operator and value as {0} to {4}.
            Me.Add(String.Format(My.Resources.ErrorAddNotInRange, sName, sLow, lowValue, sHigh, highValue))
        End If
        Return bResult
    End Function
    Public Function AddNotInRange(ByVal o As Object, ByVal lowValue As Decimal, ByVal highValue As Decimal, ByVal sName As String) As Boolean
        Return Me.AddNotInRange(o, lowValue, highValue, True, True, sName)
    End Function
    Public Function AddNotInRange(ByVal o As Object, ByVal lowValue As Decimal, ByVal highValue As Decimal, ByVal bInclusive As Boolean, ByVal sName As String) As Boolean
        Return Me.AddNotInRange(o, lowValue, highValue, bInclusive, bInclusive, sName)
    End Function
    Public Function AddDateNotInBound(ByVal o As Object, ByVal sName As String) As Boolean
        ' Only DBNull is flagged; Nothing and any other value pass with no date check.
        Dim bResult As Boolean = (o Is DBNull.Value)
        If bResult Then
            Me.Add(String.Format("{0} required for entry.", sName))
        End If
        Return bResult
    End Function

    Public Function AddDateNotBom(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bResult As Boolean = (o Is Nothing OrElse Convert.ToDateTime(o).Day <> 1)
        If bResult Then
            Me.Add(String.Format("{0} not beginning of the month.", sName))
        End If
        Return bResult
    End Function
    Public Function AddDateNotEom(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bResult As Boolean = (o Is Nothing)
        Dim d As Date
        If Not bResult Then
            d = Convert.ToDateTime(o)
            ' DaysInMonth covers month length and leap years, so a leap-year February needs day 29
            ' and other Februaries day 28.
            bResult = (d.Day <> Date.DaysInMonth(d.Year, d.Month))
        End If
        If bResult Then
            Me.Add(String.Format("{0} not enf of the month", sName))
        End If
        Return bResult
    End Function

    Public Function AddDateNotBoy(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bResult As Boolean = (o Is Nothing)
        Dim d As Date
        If Not bResult Then
            d = Convert.ToDateTime(o)
            ' Only day and month are checked; year and time are ignored.
            bResult = (d.Day <> 1 OrElse d.Month <> 1)
        End If
        If bResult Then
            Me.Add(String.Format("{0} not beginning of year", sName))
        End If
        Return bResult
    End Function
    Public Function AddDateNotEoy(ByVal o As Object, ByVal sName As String) As Boolean
        Dim bResult As Boolean = (o Is Nothing)
        Dim d As Date
        If Not bResult Then
            d = Convert.ToDateTime(o)
            bResult = (d.Day <> 31 OrElse d.Month <> 12)
        End If
        If bResult Then
            Me.Add(String.Format("{0} not end of year", sName))
        End If
        Return bResult
    End Function

End Class
