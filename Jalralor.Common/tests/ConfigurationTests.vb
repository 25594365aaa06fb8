Imports System.Configuration
Imports Jalralor.Common.Configuration.Generic
Imports Jalralor.Common.Exceptions
Imports Jalralor.Common.SqlClient.ConnectionString.ProviderBase

''' <summary>
''' Element of the "courses" section. Package reads the "package" attribute and is "" when the
''' attribute is absent.
''' </summary>
Public Class CourseElement
    Inherits GenericConfigurationElementBase
    <ConfigurationProperty("package", DefaultValue:="")>
    Public ReadOnly Property Package As String
        Get
            Return CStr(MyBase.Item("package"))
        End Get
    End Property
End Class

Public Class CourseSection
    Inherits GenericConfigurationSection(Of CourseElement)
End Class

''' <summary>
''' Binds CourseSection to the section name "courses", which the test's configuration file declares.
''' </summary>
Public Class CourseConfiguration
    Inherits GenericConfigurationManager(Of CourseSection, CourseElement)
    Public Overrides ReadOnly Property SectionName As String
        Get
            Return "courses"
        End Get
    End Property
End Class

''' <summary>
''' Uses a section name that no configuration declares, for the missing-section test.
''' </summary>
Public Class AbsentConfiguration
    Inherits GenericConfigurationManager(Of CourseSection, CourseElement)
    Public Overrides ReadOnly Property SectionName As String
        Get
            Return "absentSection"
        End Get
    End Property
End Class

''' <summary>Runs in an application domain whose app.config is the test's file.</summary>
Public Class ConfigProbe
    Inherits MarshalByRefObject

    ''' <summary>
    ''' An empty provider name with hidePassword True makes the test expect the default "direct"
    ''' provider's string with its password masked.
    ''' </summary>
    Public Function DefaultConnectionString() As String
        Return SqlConnectionStringProviderManager.Current.GetConnectionString("", True)
    End Function

    Public Function Courses() As String
        Dim section As CourseSection = New CourseConfiguration().Section
        ' Joins the values into one string that the test compares, for example
        ' "excel|…|False|True|2". Current is the item named by the section's default attribute.
        ' word's enabled="false" gives False. excel has no enabled attribute yet reads True. There
        ' are two items.
        Return String.Join("|", section.Current.Name, section.Current.Package, section.Items("word").Enabled, section.Items("excel").Enabled, section.Items.Count)
    End Function
End Class

Public Class ConfigurationTests

    <Fact>
    Public Sub AppConfig_GivesProvidersAndGenericSections()
        ' Adds the courses declaration and content to the providers configuration by replacing its
        ' closing configSections tag.
        Dim xml As String = SqlClientTests.ProvidersConfig("direct").Replace("</configSections>",
            "<section name=""courses"" type=""CommonTests.CourseSection, Tests.Common"" /></configSections>" &
            "<courses default=""excel""><items><add name=""word"" package=""Office2010"" enabled=""false"" /><add name=""excel"" package=""Office2010"" /></items></courses>")
        Dim file As String = Path.Combine(Path.GetTempPath(), "app-" & Guid.NewGuid().ToString("N") & ".config")
        IO.File.WriteAllText(file, xml)
        ' A new AppDomain is needed because a domain's configuration file is fixed when the domain
        ' is created. ApplicationBase lets the new domain load this test assembly.
        Dim domain = AppDomain.CreateDomain("config", Nothing, New AppDomainSetup With {
            .ApplicationBase = Path.GetDirectoryName(GetType(ConfigProbe).Assembly.Location), .ConfigurationFile = file})
        Try
            ' ConfigProbe derives from MarshalByRefObject, so this is a proxy and its methods run
            ' in the new domain, against that domain's configuration.
            Dim probe = CType(domain.CreateInstanceAndUnwrap(GetType(ConfigProbe).Assembly.FullName, GetType(ConfigProbe).FullName), ConfigProbe)
            Assert.Equal("Data Source=localhost,1;Initial Catalog=Mediaplus;User ID=mplus;Password=********;Connect Timeout=2", probe.DefaultConnectionString())
            Assert.Equal("excel|Office2010|False|True|2", probe.Courses())
        Finally
            ' The domain is unloaded before the file is deleted, so the domain no longer uses the
            ' file.
            AppDomain.Unload(domain)
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub GenericConfiguration_MissingSection_Throws()
        ' Construction alone throws, and the message names the missing section.
        Dim ex = Assert.Throws(Of BaseException)(Function() New AbsentConfiguration())
        Assert.Contains("absentSection", ex.Message)
    End Sub

End Class
