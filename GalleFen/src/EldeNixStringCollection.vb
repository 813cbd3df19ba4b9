Imports System.Collections.Specialized

''' <summary>
''' Text joins entries with a bare line feed, and its setter splits on the same character.
''' </summary>
Public Class EldeNixStringCollection
    Inherits System.Collections.Specialized.StringCollection

    Public Property Text() As String
        Get
            If Me.Count = 0 Then
                Return String.Empty
            Else
                Dim sb As New System.Text.StringBuilder(10)
                sb.Append(Me(0))
                For i As Integer = 1 To Me.Count - 1
                    sb.Append(ControlChars.Lf)
                    sb.Append(Me(i))
                Next
                Return sb.ToString()
            End If
        End Get
        Set(ByVal value As String)
            MyBase.Clear()
            ' Only Lf splits, so CRLF text leaves a carriage return on every entry but the last,
            ' and an empty string yields one empty entry rather than none.
            MyBase.AddRange(value.Split(ControlChars.Lf))
        End Set
    End Property

    Public Sub Assign(ByVal src As StringCollection)
        MyBase.Clear()
        If src.Count > 0 Then
            Dim a(src.Count - 1) As String
            src.CopyTo(a, 0)
            MyBase.AddRange(a)
        End If
    End Sub

    Public Function ToArray() As String()
        ' With Count 0, a(-1) gives an empty array, not Nothing.
        Dim a(Me.Count - 1) As String
        If Me.Count > 0 Then
            CopyTo(a, 0)
        End If
        Return a
    End Function
End Class
