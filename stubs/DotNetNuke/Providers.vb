' Stands in for the DotNetNuke host: the provider configuration that it reads from the web.config
' beside the running program, and the creation of the default provider.
Namespace DotNetNuke.Framework.Providers

    Public Class Provider
        Public ReadOnly Property Attributes As New Specialized.NameValueCollection
    End Class

    Public Class ProviderConfiguration
        Public ReadOnly Property Providers As New Hashtable
        Public Property DefaultProvider As String

        ' The configuration/dotnetnuke/{strProvider} section: its default provider, and each provider's attributes
        Public Shared Function GetProviderConfiguration(ByVal strProvider As String) As ProviderConfiguration
            Dim configuration As New ProviderConfiguration
            Dim section As XmlElement = WebConfig().SelectSingleNode("configuration/dotnetnuke/" & strProvider)
            configuration.DefaultProvider = section.GetAttribute("defaultProvider")
            For Each add As XmlElement In section.SelectNodes("providers/add")
                Dim objProvider As New Provider
                For Each attribute As XmlAttribute In add.Attributes
                    objProvider.Attributes.Add(attribute.Name, attribute.Value)
                Next
                configuration.Providers.Add(add.GetAttribute("name"), objProvider)
            Next
            Return configuration
        End Function

        Friend Shared Function WebConfig() As XmlDocument
            Dim document As New XmlDocument
            document.Load(IO.Path.Combine(AppContext.BaseDirectory, "web.config"))
            Return document
        End Function
    End Class

End Namespace

Namespace DotNetNuke.Common.Utilities

    Public Class Config
        ' The connectionStrings entry that the default data provider names
        Public Shared Function GetConnectionString() As String
            Dim configuration As ProviderConfiguration = ProviderConfiguration.GetProviderConfiguration("data")
            Dim name As String = CType(configuration.Providers(configuration.DefaultProvider), Provider).Attributes("connectionStringName")
            Dim entry As XmlElement = ProviderConfiguration.WebConfig().SelectSingleNode("configuration/connectionStrings/add[@name='" & name & "']")
            Return entry.GetAttribute("connectionString")
        End Function
    End Class

End Namespace

Namespace DotNetNuke.Framework

    Public Class Reflection
        ' Creates the default provider of a provider type: the class {ObjectNamespace}.{defaultProvider} of the given assembly
        Public Shared Function CreateObject(ByVal ObjectProviderType As String, ByVal ObjectNamespace As String, ByVal ObjectAssemblyName As String) As Object
            Dim configuration As ProviderConfiguration = ProviderConfiguration.GetProviderConfiguration(ObjectProviderType)
            Return Activator.CreateInstance(Type.GetType(ObjectNamespace & "." & configuration.DefaultProvider & ", " & ObjectAssemblyName, True))
        End Function
    End Class

End Namespace
