<Assembly: TestCollectionOrderer("GALNORA.Tests.WebServiceInCoda", "GALNORA.Tests")>

''' <summary>
''' Under Mono, once System.Web.Services is loaded, ConfigurationManager.AppSettings reads the web
''' configuration and comes back empty; the collection "Web service", whose tests call the proxy,
''' runs last.
''' </summary>
Public Class WebServiceInCoda
    Implements ITestCollectionOrderer
    Public Function OrderTestCollections(ByVal collezioni As IEnumerable(Of Abstractions.ITestCollection)) As IEnumerable(Of Abstractions.ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return collezioni.OrderBy(Function(c) c.DisplayName = "Web service")
    End Function
End Class
