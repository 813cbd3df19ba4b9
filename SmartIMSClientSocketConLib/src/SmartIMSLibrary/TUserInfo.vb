' Defines a remotable record that pairs a user ID with a session ID, both carried as Unicode wide
' strings. It also has the activator the RemObjects SDK uses to create an empty instance before
' ReadComplex fills it. Reading and writing choose their field order from the serializer's
' RecordStrictOrder setting.
Imports System
Imports RemObjects.SDK
Imports RemObjects.SDK.Types
Imports System.Reflection


Namespace SmartIMSLibrary
#Region "TypesInBlueprint"
#Region "TUserInfo complex class serialization code (TUserInfo.vb)"
' Code for complex type TUserInfo

<System.Reflection.Obfuscation(Exclude := True)> _
<Remotable(ActivatorClass:=GetType(TUserInfo_Activator))> _
Public Class TUserInfo
   Inherits ComplexType
   
   Private __UserID As String
   Private __SessionID As String
   
   <StreamAs(StreamingFormat.Unicode)> _
   Public Overridable Property UserID As String
      Get
         Return __UserID
      End Get
      Set(value As String)
         __UserID = value
         TriggerPropertyChanged("UserID")
      End Set
   End Property
   
   <StreamAs(StreamingFormat.Unicode)> _
   Public Overridable Property SessionID As String
      Get
         Return __SessionID
      End Get
      Set(value As String)
         __SessionID = value
         TriggerPropertyChanged("SessionID")
      End Set
   End Property
   
   ''' <summary>
   ''' In strict order UserID is read before SessionID; otherwise SessionID comes first. Each branch
   ''' mirrors the same branch of WriteComplex, and both methods must keep matching orders for a
   ''' round trip to restore the same values.
   ''' </summary>
   Public Overrides Sub ReadComplex(aSerializer As Serializer)
      If aSerializer.RecordStrictOrder Then
         UserID = aSerializer.ReadWideString("UserID")
         SessionID = aSerializer.ReadWideString("SessionID")
      Else
         SessionID = aSerializer.ReadWideString("SessionID")
         UserID = aSerializer.ReadWideString("UserID")
      End If
   End Sub
   
   ''' <summary>
   ''' Uses WriteWideString to match the Unicode StreamAs attributes on both properties.
   ''' </summary>
   Public Overrides Sub WriteComplex(aSerializer As Serializer)
      If aSerializer.RecordStrictOrder Then
         aSerializer.WriteWideString("UserID", UserID)
         aSerializer.WriteWideString("SessionID", SessionID)
      Else
         aSerializer.WriteWideString("SessionID", SessionID)
         aSerializer.WriteWideString("UserID", UserID)
      End If
   End Sub
   
End Class

<System.Reflection.Obfuscation(Exclude := True, ApplyToMembers := False)> _
<ActivatorAttribute> _
Public Class TUserInfo_Activator
   Inherits TypeActivator
   
   ''' <summary>
   ''' The framework reaches this through the ActivatorClass named in the Remotable attribute.
   ''' </summary>
   Public Overrides Function CreateInstance() As Object
      Return New TUserInfo()
   End Function
   
End Class

#End Region  ' Code for complex type TUserInfo
#End Region  ' TypesInBlueprint 
End Namespace
