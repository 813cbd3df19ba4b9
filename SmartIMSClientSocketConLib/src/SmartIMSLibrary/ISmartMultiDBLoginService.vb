' Synchronous multi-database login contract with a connection-string lookup added.
Namespace SmartIMSLibrary
Public Interface ISmartMultiDBLoginService
	Inherits RemObjects.DataAbstract.Server.IMultiDbLoginServiceV5
	Function GetConnectionString(ByVal aConnectionName As System.String) As System.String
End Interface
End Namespace
