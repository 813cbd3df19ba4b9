' Carries licence, cover and service-provider details as a remotable record, and turns incoming
' chat event messages into calls on local event handlers. Every property setter on
' TGalsaroLicenseInfo stores its value and then raises a property-changed notification, so filling
' a record from the wire notifies listeners once per field. ReadComplex and WriteComplex choose
' one of two fixed field sequences from the serializer's RecordStrictOrder flag, and the two
' methods must keep identical sequences for a written record to read back.
' TGalsaroLicenseInfo_Activator supplies the blank instance that ReadComplex fills.
' HTTPChatEvents_EventSinkInvoker reads each event's parameters from the message by name, then
' calls the matching IHTTPChatEvents method on every registered handler in index order.
Imports RemObjects.SDK
Imports RemObjects.SDK.Types
Imports System.Reflection


Namespace SmartIMSLibrary

  ''' <summary>
  ''' Flat record whose values all come from whoever fills it; no property computes anything from
  ''' another, so flags such as ProductIsExpired or CoverDateIsValid can disagree with the dates
  ''' beside them. The Remotable attribute names the activator used to create instances during
  ''' deserialization.
  ''' </summary>
  <Obfuscation(Exclude:=True)>
  <Remotable(ActivatorClass:=GetType(TGalsaroLicenseInfo_Activator))>
  Public Class TGalsaroLicenseInfo
    Inherits ComplexType

    ''' <summary>
    ''' Every property below has the same shape: a private field with a double-underscore prefix, a
    ''' getter that returns it, and a setter that writes it and then calls TriggerPropertyChanged
    ''' with the property name as a string literal. The setter has no equality check, so assigning
    ''' the same value still raises a notification.
    ''' </summary>
    Private __ProductIsActive As Boolean
    ''' <summary>
    ''' The literal passed to TriggerPropertyChanged must match this property's name; renaming the
    ''' property without updating the literal makes listeners receive a name that no longer exists.
    ''' </summary>
    Public Overridable Property ProductIsActive As Boolean
      Get
        Return __ProductIsActive
      End Get
      Set(ByVal value As Boolean)
        __ProductIsActive = value
        TriggerPropertyChanged("ProductIsActive")
      End Set
    End Property
    Private __ProductRegisteredToCompanyName As String
    ''' <summary>
    ''' Streamed as UTF-8, and ReadComplex and WriteComplex also use the Utf8String calls for this
    ''' field, so the attribute and both serializer calls must change together if the encoding
    ''' changes.
    ''' </summary>
    <StreamAs(StreamingFormat.UTF8String)>
    Public Overridable Property ProductRegisteredToCompanyName As String
      Get
        Return __ProductRegisteredToCompanyName
      End Get
      Set(ByVal value As String)
        __ProductRegisteredToCompanyName = value
        TriggerPropertyChanged("ProductRegisteredToCompanyName")
      End Set
    End Property
    ''' <summary>
    ''' Also UTF-8, like the company name, unlike the serial key and licence type below, which use
    ''' ANSI.
    ''' </summary>
    Private __ProductRegisteredToCompanyROC As String
    <StreamAs(StreamingFormat.UTF8String)>
    Public Overridable Property ProductRegisteredToCompanyROC As String
      Get
        Return __ProductRegisteredToCompanyROC
      End Get
      Set(ByVal value As String)
        __ProductRegisteredToCompanyROC = value
        TriggerPropertyChanged("ProductRegisteredToCompanyROC")
      End Set
    End Property
    Private __ProductSerialKey As String
    ''' <summary>
    ''' Streamed as an ANSI string, so it can carry only characters that encoding can represent;
    ''' ReadComplex and WriteComplex use ReadAnsiString and WriteAnsiString to match.
    ''' </summary>
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property ProductSerialKey As String
      Get
        Return __ProductSerialKey
      End Get
      Set(ByVal value As String)
        __ProductSerialKey = value
        TriggerPropertyChanged("ProductSerialKey")
      End Set
    End Property
    ''' <summary>
    ''' An unset date keeps DateTime's default value (DateTime.MinValue) and WriteComplex still
    ''' writes it, so a receiver cannot tell "never set" from that value.
    ''' </summary>
    Private __ProductActivationDate As DateTime
    Public Overridable Property ProductActivationDate As DateTime
      Get
        Return __ProductActivationDate
      End Get
      Set(ByVal value As DateTime)
        __ProductActivationDate = value
        TriggerPropertyChanged("ProductActivationDate")
      End Set
    End Property
    Private __ProductExpiryDate As DateTime
    Public Overridable Property ProductExpiryDate As DateTime
      Get
        Return __ProductExpiryDate
      End Get
      Set(ByVal value As DateTime)
        __ProductExpiryDate = value
        TriggerPropertyChanged("ProductExpiryDate")
      End Set
    End Property
    ''' <summary>
    ''' Stored as received; nothing here compares ProductExpiryDate with the current time to set it.
    ''' </summary>
    Private __ProductIsExpired As Boolean
    Public Overridable Property ProductIsExpired As Boolean
      Get
        Return __ProductIsExpired
      End Get
      Set(ByVal value As Boolean)
        __ProductIsExpired = value
        TriggerPropertyChanged("ProductIsExpired")
      End Set
    End Property
    ''' <summary>
    ''' ANSI-streamed text; no set of allowed values is enforced here.
    ''' </summary>
    Private __ProductLicenseType As String
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property ProductLicenseType As String
      Get
        Return __ProductLicenseType
      End Get
      Set(ByVal value As String)
        __ProductLicenseType = value
        TriggerPropertyChanged("ProductLicenseType")
      End Set
    End Property
    Private __ProductCountryName As String
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property ProductCountryName As String
      Get
        Return __ProductCountryName
      End Get
      Set(ByVal value As String)
        __ProductCountryName = value
        TriggerPropertyChanged("ProductCountryName")
      End Set
    End Property
    ''' <summary>
    ''' The Set block comes before Get here, unlike the other properties; Visual Basic accepts the
    ''' accessors in either order and the behaviour is the same.
    ''' </summary>
    Private __ProductLicenseUserCount As Integer
    Public Overridable Property ProductLicenseUserCount As Integer
      Set(ByVal value As Integer)
        __ProductLicenseUserCount = value
        TriggerPropertyChanged("ProductLicenseUserCount")
      End Set
      Get
        Return __ProductLicenseUserCount
      End Get
    End Property

    ''' <summary>
    ''' The four Boolean permission flags default to False on a fresh instance from the activator
    ''' and are only changed by assignment or by ReadComplex.
    ''' </summary>
    Private __ProductAllow_Business_Intelligence As Boolean
    Public Overridable Property ProductAllow_Business_Intelligence As Boolean
      Get
        Return __ProductAllow_Business_Intelligence
      End Get
      Set(ByVal value As Boolean)
        __ProductAllow_Business_Intelligence = value
        TriggerPropertyChanged("ProductAllow_Business_Intelligence")
      End Set
    End Property

    Private __ProductAllow_Stock_Matrix As Boolean
    Public Overridable Property ProductAllow_Stock_Matrix As Boolean
      Get
        Return __ProductAllow_Stock_Matrix
      End Get
      Set(ByVal value As Boolean)
        __ProductAllow_Stock_Matrix = value
        TriggerPropertyChanged("ProductAllow_Stock_Matrix")
      End Set
    End Property

    Private __ProductAllow_Serial_Number As Boolean
    Public Overridable Property ProductAllow_Serial_Number As Boolean
      Get
        Return __ProductAllow_Serial_Number
      End Get
      Set(ByVal value As Boolean)
        __ProductAllow_Serial_Number = value
        TriggerPropertyChanged("ProductAllow_Serial_Number")
      End Set
    End Property

    ''' <summary>
    ''' The spelling "Subsisiary" is also the literal field name passed to the serializer and to
    ''' TriggerPropertyChanged, so a rename must update the property, the field, the notification
    ''' literal and both serializer methods together.
    ''' </summary>
    Private __ProductAllow_Subsisiary_Company As Boolean
    Public Overridable Property ProductAllow_Subsisiary_Company As Boolean
      Get
        Return __ProductAllow_Subsisiary_Company
      End Get
      Set(ByVal value As Boolean)
        __ProductAllow_Subsisiary_Company = value
        TriggerPropertyChanged("ProductAllow_Subsisiary_Company")
      End Set
    End Property

    ''' <summary>
    ''' ProductIsBlock, ProductBlockFromDate and ProductBlockMessage are independent values; nothing
    ''' here requires a message or a date when the flag is True.
    ''' </summary>
    Private __ProductIsBlock As Boolean
    Public Overridable Property ProductIsBlock As Boolean
      Get
        Return __ProductIsBlock
      End Get
      Set(ByVal value As Boolean)
        __ProductIsBlock = value
        TriggerPropertyChanged("ProductIsBlock")
      End Set
    End Property

    Private __ProductBlockFromDate As DateTime
    Public Overridable Property ProductBlockFromDate As DateTime
      Get
        Return __ProductBlockFromDate
      End Get
      Set(ByVal value As DateTime)
        __ProductBlockFromDate = value
        TriggerPropertyChanged("ProductBlockFromDate")
      End Set
    End Property

    ''' <summary>
    ''' UTF-8 streamed, so the message text can hold characters outside the ANSI range.
    ''' </summary>
    Private __ProductBlockMessage As String
    <StreamAs(StreamingFormat.UTF8String)>
    Public Overridable Property ProductBlockMessage As String
      Get
        Return __ProductBlockMessage
      End Get
      Set(ByVal value As String)
        __ProductBlockMessage = value
        TriggerPropertyChanged("ProductBlockMessage")
      End Set
    End Property

    ''' <summary>
    ''' The Cover fields form a second group alongside the Product fields; ReadComplex and
    ''' WriteComplex in strict mode handle them as one contiguous run after the block fields.
    ''' </summary>
    Private __CoverIsSubscribe As Boolean
    Public Overridable Property CoverIsSubscribe As Boolean
      Get
        Return __CoverIsSubscribe
      End Get
      Set(ByVal value As Boolean)
        __CoverIsSubscribe = value
        TriggerPropertyChanged("CoverIsSubscribe")
      End Set
    End Property

    Private __CoverSerialKey As String
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property CoverSerialKey As String
      Get
        Return __CoverSerialKey
      End Get
      Set(ByVal value As String)
        __CoverSerialKey = value
        TriggerPropertyChanged("CoverSerialKey")
      End Set
    End Property

    Private __CoverActivateDate As DateTime
    Public Overridable Property CoverActivateDate As DateTime
      Get
        Return __CoverActivateDate
      End Get
      Set(ByVal value As DateTime)
        __CoverActivateDate = value
        TriggerPropertyChanged("CoverActivateDate")
      End Set
    End Property

    Private __CoverExpiryDate As DateTime
    Public Overridable Property CoverExpiryDate As DateTime
      Get
        Return __CoverExpiryDate
      End Get
      Set(ByVal value As DateTime)
        __CoverExpiryDate = value
        TriggerPropertyChanged("CoverExpiryDate")
      End Set
    End Property

    ''' <summary>
    ''' Carried as a plain number; it is not derived here from CoverExpiryDate, so a receiver sees
    ''' whatever the sender computed.
    ''' </summary>
    Private __CoverDaysToExpire As Integer
    Public Overridable Property CoverDaysToExpire As Integer
      Get
        Return __CoverDaysToExpire
      End Get
      Set(ByVal value As Integer)
        __CoverDaysToExpire = value
        TriggerPropertyChanged("CoverDaysToExpire")
      End Set
    End Property

    ''' <summary>
    ''' Integer stored as sent, with no range check.
    ''' </summary>
    Private __CoverYearVersion As Integer
    Public Overridable Property CoverYearVersion As Integer
      Get
        Return __CoverYearVersion
      End Get
      Set(ByVal value As Integer)
        __CoverYearVersion = value
        TriggerPropertyChanged("CoverYearVersion")
      End Set
    End Property

    ''' <summary>
    ''' Of the service-provider strings, only ServiceProviderName and ServiceProviderContactPerson
    ''' are UTF-8; the telephone, fax, email and both website fields are ANSI.
    ''' </summary>
    Private __ServiceProviderName As String
    <StreamAs(StreamingFormat.UTF8String)>
    Public Overridable Property ServiceProviderName As String
      Get
        Return __ServiceProviderName
      End Get
      Set(ByVal value As String)
        __ServiceProviderName = value
        TriggerPropertyChanged("ServiceProviderName")
      End Set
    End Property

    Private __ServiceProviderContactPerson As String
    <StreamAs(StreamingFormat.UTF8String)>
    Public Overridable Property ServiceProviderContactPerson As String
      Get
        Return __ServiceProviderContactPerson
      End Get
      Set(ByVal value As String)
        __ServiceProviderContactPerson = value
        TriggerPropertyChanged("ServiceProviderContactPerson")
      End Set
    End Property

    Private __ServiceProviderTelephone As String
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property ServiceProviderTelephone As String
      Get
        Return __ServiceProviderTelephone
      End Get
      Set(ByVal value As String)
        __ServiceProviderTelephone = value
        TriggerPropertyChanged("ServiceProviderTelephone")
      End Set
    End Property

    Private __ServiceProviderFax As String
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property ServiceProviderFax As String
      Get
        Return __ServiceProviderFax
      End Get
      Set(ByVal value As String)
        __ServiceProviderFax = value
        TriggerPropertyChanged("ServiceProviderFax")
      End Set
    End Property

    Private __ServiceProviderEmail As String
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property ServiceProviderEmail As String
      Get
        Return __ServiceProviderEmail
      End Get
      Set(ByVal value As String)
        __ServiceProviderEmail = value
        TriggerPropertyChanged("ServiceProviderEmail")
      End Set
    End Property

    Private __ServiceProviderWebsite As String
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property ServiceProviderWebsite As String
      Get
        Return __ServiceProviderWebsite
      End Get
      Set(ByVal value As String)
        __ServiceProviderWebsite = value
        TriggerPropertyChanged("ServiceProviderWebsite")
      End Set
    End Property

    ''' <summary>
    ''' The name is used as it stands in the property, the field, the notification literal and both
    ''' serializer methods.
    ''' </summary>
    Private __ServiceProviderEldeNixWebsite As String
    <StreamAs(StreamingFormat.AnsiString)>
    Public Overridable Property ServiceProviderEldeNixWebsite As String
      Get
        Return __ServiceProviderEldeNixWebsite
      End Get
      Set(ByVal value As String)
        __ServiceProviderEldeNixWebsite = value
        TriggerPropertyChanged("ServiceProviderEldeNixWebsite")
      End Set
    End Property

    ''' <summary>
    ''' Stored flag with no link in this class to CoverActivateDate or CoverExpiryDate.
    ''' </summary>
    Private __CoverDateIsValid As Boolean
    Public Overridable Property CoverDateIsValid As Boolean
      Get
        Return __CoverDateIsValid
      End Get
      Set(ByVal value As Boolean)
        __CoverDateIsValid = value
        TriggerPropertyChanged("CoverDateIsValid")
      End Set
    End Property

    ''' <summary>
    ''' Separate from ProductExpiryDate and CoverExpiryDate; no code here keeps the three dates
    ''' consistent.
    ''' </summary>
    Private __LicenseExpiryDate As DateTime
    Public Overridable Property LicenseExpiryDate As DateTime
      Get
        Return __LicenseExpiryDate
      End Get
      Set(ByVal value As DateTime)
        __LicenseExpiryDate = value
        TriggerPropertyChanged("LicenseExpiryDate")
      End Set
    End Property

    ''' <summary>
    ''' The nine counts that follow are named by a prefix (STD, PRO, ENT) combined with a suffix
    ''' (Accounting, Inventory, Full); each is an independent Integer defaulting to 0, and none is
    ''' summed into ProductLicenseUserCount.
    ''' </summary>
    Private __LicenseSTDAccountingUserCount As Integer
    Public Overridable Property LicenseSTDAccountingUserCount As Integer
      Get
        Return __LicenseSTDAccountingUserCount
      End Get
      Set(ByVal value As Integer)
        __LicenseSTDAccountingUserCount = value
        TriggerPropertyChanged("LicenseSTDAccountingUserCount")
      End Set
    End Property

    Private __LicenseSTDInventoryUserCount As Integer
    Public Overridable Property LicenseSTDInventoryUserCount As Integer
      Get
        Return __LicenseSTDInventoryUserCount
      End Get
      Set(ByVal value As Integer)
        __LicenseSTDInventoryUserCount = value
        TriggerPropertyChanged("LicenseSTDInventoryUserCount")
      End Set
    End Property

    Private __LicenseSTDFullUserCount As Integer
    Public Overridable Property LicenseSTDFullUserCount As Integer
      Get
        Return __LicenseSTDFullUserCount
      End Get
      Set(ByVal value As Integer)
        __LicenseSTDFullUserCount = value
        TriggerPropertyChanged("LicenseSTDFullUserCount")
      End Set
    End Property

    Private __LicensePROAccountingUserCount As Integer
    Public Overridable Property LicensePROAccountingUserCount As Integer
      Get
        Return __LicensePROAccountingUserCount
      End Get
      Set(ByVal value As Integer)
        __LicensePROAccountingUserCount = value
        TriggerPropertyChanged("LicensePROAccountingUserCount")
      End Set
    End Property

    Private __LicensePROInventoryUserCount As Integer
    Public Overridable Property LicensePROInventoryUserCount As Integer
      Get
        Return __LicensePROInventoryUserCount
      End Get
      Set(ByVal value As Integer)
        __LicensePROInventoryUserCount = value
        TriggerPropertyChanged("LicensePROInventoryUserCount")
      End Set
    End Property

    Private __LicensePROFullUserCount As Integer
    Public Overridable Property LicensePROFullUserCount As Integer
      Get
        Return __LicensePROFullUserCount
      End Get
      Set(ByVal value As Integer)
        __LicensePROFullUserCount = value
        TriggerPropertyChanged("LicensePROFullUserCount")
      End Set
    End Property

    Private __LicenseENTAccountingUserCount As Integer
    Public Overridable Property LicenseENTAccountingUserCount As Integer
      Get
        Return __LicenseENTAccountingUserCount
      End Get
      Set(ByVal value As Integer)
        __LicenseENTAccountingUserCount = value
        TriggerPropertyChanged("LicenseENTAccountingUserCount")
      End Set
    End Property

    Private __LicenseENTInventoryUserCount As Integer
    Public Overridable Property LicenseENTInventoryUserCount As Integer
      Get
        Return __LicenseENTInventoryUserCount
      End Get
      Set(ByVal value As Integer)
        __LicenseENTInventoryUserCount = value
        TriggerPropertyChanged("LicenseENTInventoryUserCount")
      End Set
    End Property

    Private __LicenseENTFullUserCount As Integer
    Public Overridable Property LicenseENTFullUserCount As Integer
      Get
        Return __LicenseENTFullUserCount
      End Get
      Set(ByVal value As Integer)
        __LicenseENTFullUserCount = value
        TriggerPropertyChanged("LicenseENTFullUserCount")
      End Set
    End Property

    ''' <summary>
    ''' Fills this instance from the serializer by assigning through the property setters, so each
    ''' of the 43 fields also raises its property-changed notification. The branch taken must match
    ''' the one WriteComplex took when the data was written.
    ''' </summary>
    Public Overrides Sub ReadComplex(ByVal aSerializer As Serializer)
      ' Strict order reads fields in the sequence the properties are declared in: product fields,
      ' block fields, cover fields, service-provider fields, then CoverDateIsValid,
      ' LicenseExpiryDate and the nine licence counts.
      If aSerializer.RecordStrictOrder = True Then
        ' The first field read in strict order is ProductIsActive, a Boolean; in the other branch
        ' the first is CoverActivateDate, a DateTime. When data is read by position, the two
        ' sequences cannot be mixed between writer and reader.
        ProductIsActive = aSerializer.ReadBoolean("ProductIsActive")
        ProductRegisteredToCompanyName = aSerializer.ReadUtf8String("ProductRegisteredToCompanyName")
        ProductRegisteredToCompanyROC = aSerializer.ReadUtf8String("ProductRegisteredToCompanyROC")
        ProductSerialKey = aSerializer.ReadAnsiString("ProductSerialKey")
        ProductActivationDate = aSerializer.ReadDateTime("ProductActivationDate")
        ProductExpiryDate = aSerializer.ReadDateTime("ProductExpiryDate")
        ProductIsExpired = aSerializer.ReadBoolean("ProductIsExpired")
        ProductLicenseType = aSerializer.ReadAnsiString("ProductLicenseType")
        ProductCountryName = aSerializer.ReadAnsiString("ProductCountryName")
        ProductLicenseUserCount = aSerializer.ReadInt32("ProductLicenseUserCount")
        ProductAllow_Business_Intelligence = aSerializer.ReadBoolean("ProductAllow_Business_Intelligence")
        ProductAllow_Stock_Matrix = aSerializer.ReadBoolean("ProductAllow_Stock_Matrix")
        ProductAllow_Serial_Number = aSerializer.ReadBoolean("ProductAllow_Serial_Number")
        ProductAllow_Subsisiary_Company = aSerializer.ReadBoolean("ProductAllow_Subsisiary_Company")

        ' The three block fields come after the four permission flags in strict order; moving them
        ' in one method only would shift every later field by three positions when data is read by
        ' position.
        ProductIsBlock = aSerializer.ReadBoolean("ProductIsBlock")
        ProductBlockFromDate = aSerializer.ReadDateTime("ProductBlockFromDate")
        ProductBlockMessage = aSerializer.ReadUtf8String("ProductBlockMessage")

        CoverIsSubscribe = aSerializer.ReadBoolean("CoverIsSubscribe")
        CoverSerialKey = aSerializer.ReadAnsiString("CoverSerialKey")
        CoverActivateDate = aSerializer.ReadDateTime("CoverActivateDate")
        CoverExpiryDate = aSerializer.ReadDateTime("CoverExpiryDate")
        CoverDaysToExpire = aSerializer.ReadInt32("CoverDaysToExpire")
        CoverYearVersion = aSerializer.ReadInt32("CoverYearVersion")

        ServiceProviderName = aSerializer.ReadUtf8String("ServiceProviderName")
        ServiceProviderContactPerson = aSerializer.ReadUtf8String("ServiceProviderContactPerson")
        ServiceProviderTelephone = aSerializer.ReadAnsiString("ServiceProviderTelephone")
        ServiceProviderFax = aSerializer.ReadAnsiString("ServiceProviderFax")
        ServiceProviderEmail = aSerializer.ReadAnsiString("ServiceProviderEmail")
        ServiceProviderWebsite = aSerializer.ReadAnsiString("ServiceProviderWebsite")
        ServiceProviderEldeNixWebsite = aSerializer.ReadAnsiString("ServiceProviderEldeNixWebsite")

        ' CoverDateIsValid sits here in strict order, apart from the other cover fields, because
        ' it follows the declaration order of the properties.
        CoverDateIsValid = aSerializer.ReadBoolean("CoverDateIsValid")
        LicenseExpiryDate = aSerializer.ReadDateTime("LicenseExpiryDate")
        LicenseSTDAccountingUserCount = aSerializer.ReadInt32("LicenseSTDAccountingUserCount")
        LicenseSTDInventoryUserCount = aSerializer.ReadInt32("LicenseSTDInventoryUserCount")
        LicenseSTDFullUserCount = aSerializer.ReadInt32("LicenseSTDFullUserCount")
        LicensePROAccountingUserCount = aSerializer.ReadInt32("LicensePROAccountingUserCount")
        LicensePROInventoryUserCount = aSerializer.ReadInt32("LicensePROInventoryUserCount")
        LicensePROFullUserCount = aSerializer.ReadInt32("LicensePROFullUserCount")
        LicenseENTAccountingUserCount = aSerializer.ReadInt32("LicenseENTAccountingUserCount")
        LicenseENTInventoryUserCount = aSerializer.ReadInt32("LicenseENTInventoryUserCount")
        LicenseENTFullUserCount = aSerializer.ReadInt32("LicenseENTFullUserCount")

      Else
        ' The non-strict sequence is sorted by field name with ordinal comparison, which is why
        ' LicenseENT... comes before LicenseExpiryDate (uppercase N sorts before lowercase x).
        CoverActivateDate = aSerializer.ReadDateTime("CoverActivateDate")

        CoverDateIsValid = aSerializer.ReadBoolean("CoverDateIsValid")
        CoverDaysToExpire = aSerializer.ReadInt32("CoverDaysToExpire")
        CoverExpiryDate = aSerializer.ReadDateTime("CoverExpiryDate")
        CoverIsSubscribe = aSerializer.ReadBoolean("CoverIsSubscribe")
        CoverSerialKey = aSerializer.ReadAnsiString("CoverSerialKey")
        CoverYearVersion = aSerializer.ReadInt32("CoverYearVersion")
        LicenseENTAccountingUserCount = aSerializer.ReadInt32("LicenseENTAccountingUserCount")
        LicenseENTFullUserCount = aSerializer.ReadInt32("LicenseENTFullUserCount")
        LicenseENTInventoryUserCount = aSerializer.ReadInt32("LicenseENTInventoryUserCount")
        LicenseExpiryDate = aSerializer.ReadDateTime("LicenseExpiryDate")
        LicensePROAccountingUserCount = aSerializer.ReadInt32("LicensePROAccountingUserCount")
        LicensePROFullUserCount = aSerializer.ReadInt32("LicensePROFullUserCount")
        LicensePROInventoryUserCount = aSerializer.ReadInt32("LicensePROInventoryUserCount")
        LicenseSTDAccountingUserCount = aSerializer.ReadInt32("LicenseSTDAccountingUserCount")
        LicenseSTDFullUserCount = aSerializer.ReadInt32("LicenseSTDFullUserCount")
        LicenseSTDInventoryUserCount = aSerializer.ReadInt32("LicenseSTDInventoryUserCount")
        ProductActivationDate = aSerializer.ReadDateTime("ProductActivationDate")

        ' The permission flags are read here in name order (Business_Intelligence, Serial_Number,
        ' Stock_Matrix, Subsisiary_Company), which differs from their strict-order sequence
        ' (Stock_Matrix before Serial_Number).
        ProductAllow_Business_Intelligence = aSerializer.ReadBoolean("ProductAllow_Business_Intelligence")
        ProductAllow_Serial_Number = aSerializer.ReadBoolean("ProductAllow_Serial_Number")
        ProductAllow_Stock_Matrix = aSerializer.ReadBoolean("ProductAllow_Stock_Matrix")
        ProductAllow_Subsisiary_Company = aSerializer.ReadBoolean("ProductAllow_Subsisiary_Company")
        ProductBlockFromDate = aSerializer.ReadDateTime("ProductBlockFromDate")
        ProductBlockMessage = aSerializer.ReadUtf8String("ProductBlockMessage")
        ProductCountryName = aSerializer.ReadAnsiString("ProductCountryName")
        ProductExpiryDate = aSerializer.ReadDateTime("ProductExpiryDate")
        ProductIsActive = aSerializer.ReadBoolean("ProductIsActive")
        ProductIsBlock = aSerializer.ReadBoolean("ProductIsBlock")
        ProductIsExpired = aSerializer.ReadBoolean("ProductIsExpired")
        ProductLicenseType = aSerializer.ReadAnsiString("ProductLicenseType")
        ProductLicenseUserCount = aSerializer.ReadInt32("ProductLicenseUserCount")
        ProductRegisteredToCompanyName = aSerializer.ReadUtf8String("ProductRegisteredToCompanyName")
        ProductRegisteredToCompanyROC = aSerializer.ReadUtf8String("ProductRegisteredToCompanyROC")
        ProductSerialKey = aSerializer.ReadAnsiString("ProductSerialKey")
        ServiceProviderContactPerson = aSerializer.ReadUtf8String("ServiceProviderContactPerson")
        ServiceProviderEmail = aSerializer.ReadAnsiString("ServiceProviderEmail")
        ServiceProviderFax = aSerializer.ReadAnsiString("ServiceProviderFax")
        ServiceProviderName = aSerializer.ReadUtf8String("ServiceProviderName")
        ' This field does not follow the name sort: it is read between ServiceProviderName and
        ' ServiceProviderTelephone. WriteComplex uses the same position, so any peer reading or
        ' writing this branch must use this exact sequence.
        ServiceProviderEldeNixWebsite = aSerializer.ReadAnsiString("ServiceProviderEldeNixWebsite")
        ServiceProviderTelephone = aSerializer.ReadAnsiString("ServiceProviderTelephone")
        ServiceProviderWebsite = aSerializer.ReadAnsiString("ServiceProviderWebsite")

      End If
    End Sub


    ''' <summary>
    ''' Writes every field from its property getter using the same type-specific call and field name
    ''' that ReadComplex uses, so a record written in one branch reads back fully in the matching
    ''' branch. Getters have no side effects, so writing raises no notifications.
    ''' </summary>
    Public Overrides Sub WriteComplex(ByVal aSerializer As Serializer)

      ' Mirrors ReadComplex: in strict mode fields go out in property declaration order, in the
      ' other mode in the name-sorted sequence. Adding a field means adding it to all four lists
      ' at matching positions.
      If aSerializer.RecordStrictOrder = True Then
        aSerializer.WriteBoolean("ProductIsActive", ProductIsActive)
        aSerializer.WriteUtf8String("ProductRegisteredToCompanyName", ProductRegisteredToCompanyName)
        aSerializer.WriteUtf8String("ProductRegisteredToCompanyROC", ProductRegisteredToCompanyROC)
        aSerializer.WriteAnsiString("ProductSerialKey", ProductSerialKey)
        aSerializer.WriteDateTime("ProductActivationDate", ProductActivationDate)
        aSerializer.WriteDateTime("ProductExpiryDate", ProductExpiryDate)
        aSerializer.WriteBoolean("ProductIsExpired", ProductIsExpired)
        aSerializer.WriteAnsiString("ProductLicenseType", ProductLicenseType)
        aSerializer.WriteAnsiString("ProductCountryName", ProductCountryName)
        aSerializer.WriteInt32("ProductLicenseUserCount", ProductLicenseUserCount)
        aSerializer.WriteBoolean("ProductAllow_Business_Intelligence", ProductAllow_Business_Intelligence)
        aSerializer.WriteBoolean("ProductAllow_Stock_Matrix", ProductAllow_Stock_Matrix)
        aSerializer.WriteBoolean("ProductAllow_Serial_Number", ProductAllow_Serial_Number)
        aSerializer.WriteBoolean("ProductAllow_Subsisiary_Company", ProductAllow_Subsisiary_Company)

        ' Block fields follow the permission flags, matching the read order in ReadComplex's
        ' strict branch.
        aSerializer.WriteBoolean("ProductIsBlock", ProductIsBlock)
        aSerializer.WriteDateTime("ProductBlockFromDate", ProductBlockFromDate)
        aSerializer.WriteUtf8String("ProductBlockMessage", ProductBlockMessage)

        aSerializer.WriteBoolean("CoverIsSubscribe", CoverIsSubscribe)
        aSerializer.WriteAnsiString("CoverSerialKey", CoverSerialKey)
        aSerializer.WriteDateTime("CoverActivateDate", CoverActivateDate)
        aSerializer.WriteDateTime("CoverExpiryDate", CoverExpiryDate)
        aSerializer.WriteInt32("CoverDaysToExpire", CoverDaysToExpire)
        aSerializer.WriteInt32("CoverYearVersion", CoverYearVersion)

        aSerializer.WriteUtf8String("ServiceProviderName", ServiceProviderName)
        aSerializer.WriteUtf8String("ServiceProviderContactPerson", ServiceProviderContactPerson)
        aSerializer.WriteAnsiString("ServiceProviderTelephone", ServiceProviderTelephone)
        aSerializer.WriteAnsiString("ServiceProviderFax", ServiceProviderFax)
        aSerializer.WriteAnsiString("ServiceProviderEmail", ServiceProviderEmail)
        aSerializer.WriteAnsiString("ServiceProviderWebsite", ServiceProviderWebsite)
        aSerializer.WriteAnsiString("ServiceProviderEldeNixWebsite", ServiceProviderEldeNixWebsite)

        ' The last group in strict order: CoverDateIsValid, LicenseExpiryDate, then the counts
        ' STD, PRO, ENT, each ordered Accounting, Inventory, Full.
        aSerializer.WriteBoolean("CoverDateIsValid", CoverDateIsValid)
        aSerializer.WriteDateTime("LicenseExpiryDate", LicenseExpiryDate)
        aSerializer.WriteInt32("LicenseSTDAccountingUserCount", LicenseSTDAccountingUserCount)
        aSerializer.WriteInt32("LicenseSTDInventoryUserCount", LicenseSTDInventoryUserCount)
        aSerializer.WriteInt32("LicenseSTDFullUserCount", LicenseSTDFullUserCount)
        aSerializer.WriteInt32("LicensePROAccountingUserCount", LicensePROAccountingUserCount)
        aSerializer.WriteInt32("LicensePROInventoryUserCount", LicensePROInventoryUserCount)
        aSerializer.WriteInt32("LicensePROFullUserCount", LicensePROFullUserCount)
        aSerializer.WriteInt32("LicenseENTAccountingUserCount", LicenseENTAccountingUserCount)
        aSerializer.WriteInt32("LicenseENTInventoryUserCount", LicenseENTInventoryUserCount)
        aSerializer.WriteInt32("LicenseENTFullUserCount", LicenseENTFullUserCount)

      Else

        ' Non-strict order starts with the Cover fields sorted by name, then the Licence fields,
        ' then Product, then ServiceProvider, matching ReadComplex line for line.
        aSerializer.WriteDateTime("CoverActivateDate", CoverActivateDate)

        aSerializer.WriteBoolean("CoverDateIsValid", CoverDateIsValid)
        aSerializer.WriteInt32("CoverDaysToExpire", CoverDaysToExpire)
        aSerializer.WriteDateTime("CoverExpiryDate", CoverExpiryDate)
        aSerializer.WriteBoolean("CoverIsSubscribe", CoverIsSubscribe)
        aSerializer.WriteAnsiString("CoverSerialKey", CoverSerialKey)
        aSerializer.WriteInt32("CoverYearVersion", CoverYearVersion)
        ' In name order the ENT counts come as Accounting, Full, Inventory, not the Accounting,
        ' Inventory, Full order used in strict mode.
        aSerializer.WriteInt32("LicenseENTAccountingUserCount", LicenseENTAccountingUserCount)
        aSerializer.WriteInt32("LicenseENTFullUserCount", LicenseENTFullUserCount)
        aSerializer.WriteInt32("LicenseENTInventoryUserCount", LicenseENTInventoryUserCount)
        aSerializer.WriteDateTime("LicenseExpiryDate", LicenseExpiryDate)
        aSerializer.WriteInt32("LicensePROAccountingUserCount", LicensePROAccountingUserCount)
        aSerializer.WriteInt32("LicensePROFullUserCount", LicensePROFullUserCount)
        aSerializer.WriteInt32("LicensePROInventoryUserCount", LicensePROInventoryUserCount)
        aSerializer.WriteInt32("LicenseSTDAccountingUserCount", LicenseSTDAccountingUserCount)
        aSerializer.WriteInt32("LicenseSTDFullUserCount", LicenseSTDFullUserCount)
        aSerializer.WriteInt32("LicenseSTDInventoryUserCount", LicenseSTDInventoryUserCount)
        aSerializer.WriteDateTime("ProductActivationDate", ProductActivationDate)
        aSerializer.WriteBoolean("ProductAllow_Business_Intelligence", ProductAllow_Business_Intelligence)
        aSerializer.WriteBoolean("ProductAllow_Serial_Number", ProductAllow_Serial_Number)
        aSerializer.WriteBoolean("ProductAllow_Stock_Matrix", ProductAllow_Stock_Matrix)
        aSerializer.WriteBoolean("ProductAllow_Subsisiary_Company", ProductAllow_Subsisiary_Company)
        aSerializer.WriteDateTime("ProductBlockFromDate", ProductBlockFromDate)
        aSerializer.WriteUtf8String("ProductBlockMessage", ProductBlockMessage)
        aSerializer.WriteAnsiString("ProductCountryName", ProductCountryName)
        aSerializer.WriteDateTime("ProductExpiryDate", ProductExpiryDate)
        aSerializer.WriteBoolean("ProductIsActive", ProductIsActive)
        aSerializer.WriteBoolean("ProductIsBlock", ProductIsBlock)
        aSerializer.WriteBoolean("ProductIsExpired", ProductIsExpired)
        aSerializer.WriteAnsiString("ProductLicenseType", ProductLicenseType)
        aSerializer.WriteInt32("ProductLicenseUserCount", ProductLicenseUserCount)
        aSerializer.WriteUtf8String("ProductRegisteredToCompanyName", ProductRegisteredToCompanyName)
        aSerializer.WriteUtf8String("ProductRegisteredToCompanyROC", ProductRegisteredToCompanyROC)
        aSerializer.WriteAnsiString("ProductSerialKey", ProductSerialKey)
        aSerializer.WriteUtf8String("ServiceProviderContactPerson", ServiceProviderContactPerson)
        aSerializer.WriteAnsiString("ServiceProviderEmail", ServiceProviderEmail)
        aSerializer.WriteAnsiString("ServiceProviderFax", ServiceProviderFax)
        aSerializer.WriteUtf8String("ServiceProviderName", ServiceProviderName)
        ' Written out of name order, between ServiceProviderName and ServiceProviderTelephone, to
        ' match where ReadComplex reads it.
        aSerializer.WriteAnsiString("ServiceProviderEldeNixWebsite", ServiceProviderEldeNixWebsite)
        aSerializer.WriteAnsiString("ServiceProviderTelephone", ServiceProviderTelephone)
        aSerializer.WriteAnsiString("ServiceProviderWebsite", ServiceProviderWebsite)
      End If

    End Sub

  End Class


  ''' <summary>
  ''' The Remotable attribute on TGalsaroLicenseInfo names this class as its activator. The
  ''' serializer obtains a blank record from it and then fills it through ReadComplex.
  ''' </summary>
  <Activator()>
  <Obfuscation(Exclude:=True, ApplyToMembers:=False)>
  Public Class TGalsaroLicenseInfo_Activator
    Inherits TypeActivator
    ''' <summary>
    ''' Returns a record with every field at its type default (False, Nothing, 0,
    ''' DateTime.MinValue). Setters are not called, so no notifications are raised until ReadComplex
    ''' assigns values.
    ''' </summary>
    Public Overrides Function CreateInstance() As Object
      Return New TGalsaroLicenseInfo()
    End Function
  End Class

  ''' <summary>
  ''' Each shared method here handles one incoming event: it reads the event's parameters from the
  ''' message, then calls the matching IHTTPChatEvents method on each handler. Every handler is cast
  ''' with DirectCast, so a handler that does not implement IHTTPChatEvents throws
  ''' InvalidCastException and stops delivery to the handlers after it.
  ''' </summary>
  <Obfuscation(Exclude:=True)>
  Public Class HTTPChatEvents_EventSinkInvoker
    Inherits EventSinkInvoker
    ''' <summary>
    ''' Reads a TUserInfo from the message and passes the same instance to every handler, so a
    ''' change one handler makes to it is visible to the handlers after it.
    ''' </summary>
    <Obfuscation(Exclude:=True)>
    Public Shared Sub Invoke_OnLogin(ByVal __Handlers As IROEventSinkHandlers, ByVal __Message As IMessage)
      ' Sized for the one complex parameter this event carries; the string and Boolean parameters
      ' of the other events need no disposer.
      Dim __Disposer As New ObjectDisposer(1)
      Try
        ' DirectCast throws InvalidCastException if the object read is not a TUserInfo; the
        ' Finally block still runs.
        Dim aUserInfo As TUserInfo = DirectCast(__Message.Read("aUserInfo", GetType(TUserInfo), StreamingFormat.Default), TUserInfo)
        ' Registering aUserInfo here means the Finally block disposes it after the loop, whether
        ' the handlers finish or one throws, so its lifetime ends when this method returns.
        __Disposer.Add(aUserInfo)
        ' Handlers are called in index order from 0; Count is read again on each pass, so a
        ' handler added to the collection during the loop is also called.
        Dim i As Integer = 0
        While i < __Handlers.Count
          DirectCast(__Handlers(i), IHTTPChatEvents).OnLogin(aUserInfo)
          i += 1
        End While

      Finally
        ' Runs on every exit path, including an exception thrown by a handler or by the DirectCast
        ' above.
        __Disposer.Dispose()
      End Try
    End Sub

    <Obfuscation(Exclude:=True)>
    Public Shared Sub Invoke_OnLogout(ByVal __Handlers As IROEventSinkHandlers, ByVal __Message As IMessage)
      ' The only parameter of this event is read as a wide string under the name "aUserID"; the
      ' name must match the one the sender used.
      Dim aUserID As String = __Message.ReadWideString("aUserID")
      Dim i As Integer = 0
      ' As in Invoke_OnLogin, one handler throwing ends the loop and the remaining handlers are
      ' not called.
      While i < __Handlers.Count
        DirectCast(__Handlers(i), IHTTPChatEvents).OnLogout(aUserID)
        i += 1
      End While
    End Sub

    <Obfuscation(Exclude:=True)>
    Public Shared Sub Invoke_OnSendMessage(ByVal __Handlers As IROEventSinkHandlers, ByVal __Message As IMessage)
      ' The three parameters are read in the order sender ID, message text, private flag; both
      ' strings are wide strings and are passed on unchanged.
      Dim aSenderUserID As String = __Message.ReadWideString("aSenderUserID")
      Dim aMessage As String = __Message.ReadWideString("aMessage")
      Dim aIsPrivateMessage As Boolean = __Message.ReadBoolean("aIsPrivateMessage")
      Dim i As Integer = 0
      ' Each handler gets the same three values; nothing here filters private messages by
      ' recipient, so that decision is left to the handlers.
      While i < __Handlers.Count
        DirectCast(__Handlers(i), IHTTPChatEvents).OnSendMessage(aSenderUserID, aMessage, aIsPrivateMessage)
        i += 1
      End While
    End Sub

  End Class

End Namespace
