''' <summary>A page handler of the app (here the test assembly, the entry assembly).</summary>
Public Class FactoryTestPage
    Inherits BasePageHandler
End Class

Public Class PageHandlerFactoryTests
    <Fact>
    Public Sub FindsTheAppsHandlerByNameInAnyCase()
        Dim factory As New ElectricSchemeHandlerFactory(Nothing)
        Assert.True(factory.classExistsInAssembly("factorytestpage"))
        Assert.IsType(Of FactoryTestPage)(factory.createInstanceByName("FACTORYTESTPAGE"))
        Assert.False(factory.classExistsInAssembly("nosuchpage"))
    End Sub
End Class
