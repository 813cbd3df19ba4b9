Imports System.Runtime.Serialization

''' <summary>
''' Application exception that can be serialized. It adds a format helper to the standard
''' constructor set.
''' </summary>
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
    ''' Used when the exception is deserialized, restoring the message and inner exception.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Example: CreateFmt("Missing {0}", "key") gives the message "Missing key".
    ''' </summary>
    Public Shared Function CreateFmt(ByVal sFmt As String, ByVal ParamArray args As Object()) As EldeNixException
        Return New EldeNixException(String.Format(sFmt, args))
    End Function
End Class
