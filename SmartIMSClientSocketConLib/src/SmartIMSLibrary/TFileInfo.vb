' Defines a remotable record of a file's name, size and type name. It carries the serialization
' code the RemObjects SDK calls to move the record across the wire. It also has an activator the
' framework uses to create an empty instance before reading into it. Each setter raises a
' property-change notification through the ComplexType base.
Imports System
Imports RemObjects.SDK
Imports RemObjects.SDK.Types
Imports System.Reflection


Namespace SmartIMSLibrary
#Region "TypesInBlueprint"
#Region "TFileInfo complex class serialization code (TFileInfo.vb)"
' Code for complex type TFileInfo

<System.Reflection.Obfuscation(Exclude := True)> _
<Remotable(ActivatorClass:=GetType(TFileInfo_Activator))> _
Public Class TFileInfo
   Inherits ComplexType
   
   ''' <summary>
   ''' The public properties over these fields are Overridable, so a subclass can intercept access;
   ''' serialization still goes through the properties.
   ''' </summary>
   Private __FileName As String
   Private __Size As Integer
   Private __TypeName As String
   
   <StreamAs(StreamingFormat.ANSI)> _
   Public Overridable Property FileName As String
      Get
         Return __FileName
      End Get
      Set(value As String)
         __FileName = value
         TriggerPropertyChanged("FileName")
      End Set
   End Property
   
   ''' <summary>
   ''' Size is a 32-bit Integer written with WriteInt32, so values above 2,147,483,647 cannot be
   ''' carried.
   ''' </summary>
   Public Overridable Property Size As Integer
      Get
         Return __Size
      End Get
      Set(value As Integer)
         __Size = value
         TriggerPropertyChanged("Size")
      End Set
   End Property
   
   <StreamAs(StreamingFormat.ANSI)> _
   Public Overridable Property TypeName As String
      Get
         Return __TypeName
      End Get
      Set(value As String)
         __TypeName = value
         TriggerPropertyChanged("TypeName")
      End Set
   End Property
   
   ''' <summary>
   ''' Both branches read FileName, Size and TypeName in the same order as WriteComplex, so the
   ''' result does not depend on RecordStrictOrder; assigning through the properties raises one
   ''' change notification per field.
   ''' </summary>
   Public Overrides Sub ReadComplex(aSerializer As Serializer)
      If aSerializer.RecordStrictOrder Then
         FileName = aSerializer.ReadAnsiString("FileName")
         Size = aSerializer.ReadInt32("Size")
         TypeName = aSerializer.ReadAnsiString("TypeName")
      Else
         FileName = aSerializer.ReadAnsiString("FileName")
         Size = aSerializer.ReadInt32("Size")
         TypeName = aSerializer.ReadAnsiString("TypeName")
      End If
   End Sub
   
   ''' <summary>
   ''' Writes ANSI strings to match the StreamAs attributes, in the order ReadComplex expects.
   ''' </summary>
   Public Overrides Sub WriteComplex(aSerializer As Serializer)
      If aSerializer.RecordStrictOrder Then
         aSerializer.WriteAnsiString("FileName", FileName)
         aSerializer.WriteInt32("Size", Size)
         aSerializer.WriteAnsiString("TypeName", TypeName)
      Else
         aSerializer.WriteAnsiString("FileName", FileName)
         aSerializer.WriteInt32("Size", Size)
         aSerializer.WriteAnsiString("TypeName", TypeName)
      End If
   End Sub
   
End Class

<ActivatorAttribute> _
<System.Reflection.Obfuscation(Exclude := True, ApplyToMembers := False)>  _
Public Class TFileInfo_Activator
   Inherits TypeActivator
   
   ''' <summary>
   ''' Returns an empty object whose fields ReadComplex fills afterwards.
   ''' </summary>
   Public Overrides Function CreateInstance() As Object
      Return New TFileInfo()
   End Function
   
End Class

#End Region  ' Code for complex type TFileInfo
#End Region  ' TypesInBlueprint 
End Namespace
