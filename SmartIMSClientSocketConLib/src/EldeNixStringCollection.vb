' Extends StringCollection with a Text view that joins or splits entries on line feeds, plus
' copying to and from plain string arrays.
Imports System.Collections.Specialized
Imports System.Text

Public Class EldeNixStringCollection
    Inherits System.Collections.Specialized.StringCollection

    Public Property Text() As String
        Get
            If Me.Count = 0 Then
                Return String.Empty
            Else
                ' Line feeds go only between entries, so "a" and "b" give "a\nb" with no trailing
                ' separator.
                Dim sb As New StringBuilder(10)
                sb.Append(Item(0))
                For i As Integer = 1 To Me.Count - 1
                    sb.Append(ControlChars.Lf)
                    sb.Append(Item(i))
                Next
                Return sb.ToString
            End If
        End Get
        Set(ByVal Value As String)
            Me.Clear()
            ' Split on the bare line feed only, the same separator that Get uses, so an entry
            ' that holds spaces stays whole.
            Me.AddRange(Value.Split(ControlChars.Lf))

        End Set


    End Property

    Public Sub Assign(ByVal src As StringCollection)
        Me.Clear()
        ' An empty source leaves this collection cleared.
        If src.Count > 0 Then
            Dim dst(src.Count - 1) As String
            src.CopyTo(dst, 0)
            Me.AddRange(dst)
        End If
    End Sub

    Public Function ToArray() As String()
        ' With Count 0 this declares a(-1), an empty array, so CopyTo is skipped.
        Dim a(Count - 1) As String
        If Count > 0 Then CopyTo(a, 0)
        Return a

    End Function


    End Class
