Namespace SmartIMSLibrary

    ''' <summary>
    ''' The SmartBELDEMEXService contract: the SmartLicenseService calls under another service name.
    ''' </summary>
    Public Interface ISmartBELDEMEXService
        Inherits ISmartLicenseService
    End Interface

    Public Interface ISmartBELDEMEXService_Async
        Inherits ISmartLicenseService_Async
    End Interface

End Namespace
